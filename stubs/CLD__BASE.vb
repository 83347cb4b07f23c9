' Sostituto della classe base CLD__BASE del framework: l'accesso al database della ditta (qui un file
' SQLite aperto con Mono.Data.Sqlite) e le funzioni di framework ValCodiceDb, GetSettingBus, LegNuma,
' AggNuma e TrovaNdec. E' la base di CLD__STWO (src/) e di CLDLBMENU.
Public Class CLD__BASE

    Public oApp As CLE__APP                                     ' Oggetto applicazione passato a Init
    Private dbConn As Mono.Data.Sqlite.SqliteConnection         ' Connessione al database della ditta

#Region "Accesso al database"
    Public Overridable Function Init(ByRef App As CLE__APP) As Boolean
        Try
            oApp = App
            ' Apre il file SQLite indicato dall'applicazione
            dbConn = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & PercorsoLocale(oApp.DbFile) & ";Version=3")
            dbConn.Open()
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", App.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function ApriTabella(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As DataTable
        ' SELECT con i valori di oParam legati a @p0, @p1, ... nell'ordine
        Dim dttRis As New DataTable
        Using dbCmd As New Mono.Data.Sqlite.SqliteCommand(strSQL, dbConn)
            AggiungiParametri(dbCmd, oParam)
            Using dbAda As New Mono.Data.Sqlite.SqliteDataAdapter(dbCmd)
                dbAda.Fill(dttRis)
            End Using
        End Using
        Return dttRis
    End Function

    Public Overridable Function ApriTabellaPar(ByVal strSQL As String, ByVal dicParam As IDictionary(Of String, Object)) As DataTable
        ' SELECT con parametri per nome (chiavi con o senza la @ iniziale)
        Dim dttRis As New DataTable
        Using dbCmd As New Mono.Data.Sqlite.SqliteCommand(strSQL, dbConn)
            AggiungiParametri(dbCmd, dicParam)
            Using dbAda As New Mono.Data.Sqlite.SqliteDataAdapter(dbCmd)
                dbAda.Fill(dttRis)
            End Using
        End Using
        Return dttRis
    End Function

    Public Overridable Function Esegui(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As Integer
        ' INSERT/UPDATE/DELETE: ritorna il numero di righe interessate
        Using dbCmd As New Mono.Data.Sqlite.SqliteCommand(strSQL, dbConn)
            AggiungiParametri(dbCmd, oParam)
            Return dbCmd.ExecuteNonQuery()
        End Using
    End Function

    Private Sub AggiungiParametri(ByVal dbCmd As Mono.Data.Sqlite.SqliteCommand, ByVal oParam() As Object)
        ' Un solo argomento Nothing arriva come vettore Nothing: vale come un parametro nullo
        If oParam Is Nothing Then oParam = New Object() {Nothing}
        For i As Integer = 0 To oParam.Length - 1
            AggiungiParametro(dbCmd, "@p" & i, oParam(i))
        Next
    End Sub

    Private Sub AggiungiParametri(ByVal dbCmd As Mono.Data.Sqlite.SqliteCommand, ByVal dicParam As IDictionary(Of String, Object))
        If dicParam Is Nothing Then Return
        For Each kvParam As KeyValuePair(Of String, Object) In dicParam
            AggiungiParametro(dbCmd, IIf(kvParam.Key.StartsWith("@"), kvParam.Key, "@" & kvParam.Key).ToString, kvParam.Value)
        Next
    End Sub

    Private Sub AggiungiParametro(ByVal dbCmd As Mono.Data.Sqlite.SqliteCommand, ByVal strNome As String, ByVal oValore As Object)
        ' Nothing diventa NULL; le date vanno nel formato testo del database ('yyyy-MM-dd HH:mm:ss')
        If oValore Is Nothing Then
            oValore = DBNull.Value
        ElseIf TypeOf oValore Is Date Then
            oValore = CDate(oValore).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If
        dbCmd.Parameters.AddWithValue(strNome, oValore)
    End Sub

    Friend Shared Function PercorsoLocale(ByVal strPercorso As String) As String
        ' Il codice passa percorsi Windows ("\\tmp\stwo\ditta.db"): MONO_IOMAP li traduce solo per System.IO,
        ' non per la libreria nativa di SQLite ne' per SmtpClient; su Linux/Mono vanno scritti con "/"
        If Path.DirectorySeparatorChar = "\"c OrElse strPercorso.IndexOf("\"c) < 0 Then Return strPercorso
        strPercorso = strPercorso.Replace("\"c, "/"c)
        If strPercorso.StartsWith("//") Then strPercorso = strPercorso.Substring(1)
        Return strPercorso
    End Function
#End Region

#Region "Funzioni di framework"
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipo As String, ByRef strDescr As String, ByRef dtt As DataTable, _
                                            Optional ByVal strPar1 As String = "", Optional ByVal strPar2 As String = "", Optional ByVal strPar3 As String = "") As Boolean
        ' strPar1..3: i chiamanti passano sempre "", in questo sostituto non cambiano la ricerca
        Dim strNomeTab As String = ""
        Dim strCampoCod As String = ""
        Dim strCampoDes As String = ""
        Dim oCodice As Object
        Dim dttRis As DataTable
        Try
            ' Tabella, campo codice e campo descrizione
            Select Case strTabella.ToUpper
                Case "ANAGRA"
                    strNomeTab = "anagra" : strCampoCod = "an_conto" : strCampoDes = "an_descr1"
                Case "ARTICO"
                    strNomeTab = "artico" : strCampoCod = "ar_codart" : strCampoDes = "ar_descr"
                Case "TABANAZ"
                    strNomeTab = "tabanaz" : strCampoCod = "codditt" : strCampoDes = "tb_azrags"
                Case Else
                    ' Tabelle codici TABxxxx: tb_codxxxx e tb_desxxxx
                    If Not strTabella.ToUpper Like "TAB[A-Z][A-Z][A-Z][A-Z]" Then
                        Throw New NTSException(oApp.Tr(Me, 639013771408852267, "ValCodiceDb: tabella '" & strTabella & "' non gestita"))
                    End If
                    strNomeTab = strTabella.ToLower
                    strCampoCod = "tb_cod" & strNomeTab.Substring(3)
                    strCampoDes = "tb_des" & strNomeTab.Substring(3)
            End Select

            ' Codice numerico ("N") o alfanumerico ("S")
            If strTipo = "N" Then
                oCodice = CLN__STD.NTSCInt(strCodice)
            Else
                oCodice = strCodice
            End If

            ' Le tabelle sono della ditta (TABANAZ e' quella delle ditte: il codice e' la ditta)
            If strNomeTab = "tabanaz" Then
                dttRis = ApriTabella("SELECT * FROM tabanaz WHERE codditt = @p0", oCodice)
            Else
                dttRis = ApriTabella("SELECT * FROM " & strNomeTab & " WHERE codditt = @p0 AND " & strCampoCod & " = @p1", strDitta, oCodice)
            End If

            dtt = dttRis
            If dttRis.Rows.Count = 0 Then
                strDescr = ""
                Return False
            End If
            strDescr = CLN__STD.NTSCStr(dttRis.Rows(0)(strCampoDes))
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function GetSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, ByVal strChiave As String, _
                                              ByVal strDefault As String, ByVal strTipo As String, ByVal strDefault2 As String) As String
        ' strTipo e strDefault2: i chiamanti passano " " e lo stesso default, qui non cambiano la lettura
        Dim dttSet As DataTable
        Try
            dttSet = ApriTabella("SELECT sb_valore FROM settbus WHERE UPPER(sb_prog) = UPPER(@p0) AND UPPER(sb_sezione) = UPPER(@p1)" & _
                                 " AND UPPER(sb_sottosez) = UPPER(@p2) AND UPPER(sb_chiave) = UPPER(@p3)", strProg, strSezione, strSottosez, strChiave)
            If dttSet.Rows.Count = 0 OrElse IsDBNull(dttSet.Rows(0)("sb_valore")) Then Return strDefault
            Return CLN__STD.NTSCStr(dttSet.Rows(0)("sb_valore"))

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal bPar As Boolean) As Integer
        ' Prossimo numero libero della numerazione (bPar: passato sempre True, qui senza effetto)
        Try
            Return LeggiUltimoNumero(strDitta, strTipo, strSerie, nAnno) + 1

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, ByVal lNum As Integer, _
                                        ByVal bPar1 As Boolean, ByVal bPar2 As Boolean, ByRef strMsg As String, ByVal oPar As Object) As Integer
        ' Registra lNum come preso e ritorna il numero preso; se nel frattempo lNum e' stato preso,
        ' prende il prossimo libero (bPar1, bPar2, oPar: passati sempre True, True, Nothing, qui senza effetto)
        Dim lUltimo As Integer
        Try
            strMsg = ""
            lUltimo = LeggiUltimoNumero(strDitta, strTipo, strSerie, nAnno)
            If lNum <= lUltimo Then
                strMsg = oApp.Tr(Me, 639013771408852268, "Il numero " & lNum & " e' gia' stato utilizzato: assegnato il numero " & (lUltimo + 1))
                lNum = lUltimo + 1
            End If

            If Esegui("UPDATE tabnuma SET tb_numprog = @p4 WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numcodl = @p3", _
                      strDitta, strTipo, strSerie, nAnno, lNum) = 0 Then
                Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, @p1, @p2, @p3, @p4)", _
                       strDitta, strTipo, strSerie, nAnno, lNum)
            End If
            Return lNum

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Private Function LeggiUltimoNumero(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        ' Ultimo numero preso della numerazione, 0 se la numerazione non e' ancora registrata
        Dim dttNuma As DataTable = ApriTabella("SELECT tb_numprog FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numcodl = @p3", _
                                               strDitta, strTipo, strSerie, nAnno)
        If dttNuma.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dttNuma.Rows(0)("tb_numprog"))
    End Function

    Public Overridable Function TrovaNdec(ByVal nCodvalu As Integer) As Integer
        ' Decimali della valuta: per la valuta della ditta (0) quelli del formato degli importi,
        ' per le altre quelli della tabella valute
        Dim dttValu As DataTable
        Try
            If nCodvalu = 0 Then
                ' Le cifre "0" o "#" dopo il punto decimale del formato (prima sezione), es. "#,##0.00" -> 2
                Dim strFormato As String = CLN__STD.NTSCStr(oApp.FormatImporti).Split(";"c)(0)
                Dim nDec As Integer = 0
                If strFormato.IndexOf("."c) >= 0 Then
                    For Each cCar As Char In strFormato.Substring(strFormato.IndexOf("."c) + 1)
                        If cCar = "0"c Or cCar = "#"c Then nDec += 1
                    Next
                End If
                Return nDec
            End If

            dttValu = ApriTabella("SELECT tb_ndec FROM tabvalu WHERE tb_codvalu = @p0", nCodvalu)
            If dttValu.Rows.Count = 0 Then
                Throw New NTSException(oApp.Tr(Me, 639013771408852269, "Valuta " & nCodvalu & " inesistente"))
            End If
            Return CLN__STD.NTSCInt(dttValu.Rows(0)("tb_ndec"))

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
