' Sostituto del motore di stampa unione del framework (CLE__WORD), che pilota Microsoft Word e
' OpenOffice/LibreOffice, del renderer PDF e della stampante: nessuno di questi programmi gira qui.
' È un piccolo motore funzionante su modelli di testo semplice (UTF-8, qualunque estensione):
' - le righe "#NOME=valore" in testa al modello sono le sue proprietà e non vengono scritte;
' - {campo} è un campo di unione;
' - una riga con il solo {RIGHE} apre, e una con il solo {/RIGHE} chiude, la parte scritta una volta
'   per ogni riga dati del documento; il resto è scritto una volta per documento, con i dati della
'   sua ultima riga.
' I documenti prodotti sono file di testo; DocToPdf e OdtToPdf ne fanno un PDF di una pagina con il
' loro testo; StampaSuStampanteWord li copia nella cartella della stampante (oApp.PrinterDir).
Public Class CLE__WORD
    Inherits CLE__BASE

    Public dttWord As DataTable                         ' Dati dell'ultima stampa unione
    Public strCampiKey As String = ""                   ' Colonne chiave dei documenti, separate da "|"
    Public NumeroDocumento As Integer = 0               ' Documento in corso, contato da 0
    Public strNomeFileParams() As String = Nothing      ' Parametri passati a SetNomeFileDot e SetNomeFileDoc
    Public dWordVersion As Decimal = 16                 ' Versione del Word sostituto

    ' Una parte del corpo del modello: scritta una volta per documento o, fra {RIGHE} e {/RIGHE},
    ' una volta per riga dati
    Private Class ParteModello
        Public bRighe As Boolean = False
        Public lstModello As New List(Of String)        ' Righe del modello
        Public lstTesto As New List(Of String)          ' Righe scritte, campi sostituiti
    End Class

#Region "Word e OpenOffice"

    Public Overridable Function ApreWord() As Boolean
        ' Il Word sostituto è sempre disponibile
        Return True
    End Function

    Public Overridable Sub ChiudeWord()
        ' Il Word sostituto non ha nulla da chiudere
    End Sub

    Public Overridable Function StampaWord(ByVal dttTable As DataTable, ByVal strModello As String, ByVal strFileOut As String, ByVal strCampiChiave As String, _
                                           ByVal bUnicoFile As Boolean, ByVal bSaltoPagina As Boolean, ByVal bModifWordAfter As Boolean, ByVal strColConto As String, _
                                           ByRef dttOut As DataTable) As Boolean
        Try
            ' bModifWordAfter lascerebbe il documento aperto per le modifiche dell'utente: qui non c'è nulla da aprire
            Return StampaUnione(dttTable, strModello, strFileOut, strCampiChiave, bUnicoFile, bSaltoPagina, strColConto, dttOut, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    Public Overridable Function StampaOpenoffice(ByVal dttTable As DataTable, ByVal strModello As String, ByVal strFileOut As String, ByVal strCampiChiave As String, _
                                                 ByVal bUnicoFile As Boolean, ByVal bSaltoPagina As Boolean, ByVal bModifWordAfter As Boolean, ByVal strColConto As String, _
                                                 ByRef dttOut As DataTable) As Boolean
        Try
            Return StampaUnione(dttTable, strModello, strFileOut, strCampiChiave, bUnicoFile, bSaltoPagina, strColConto, dttOut, True)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    ' La stampa unione comune a Word e OpenOffice: un documento per ogni gruppo di righe consecutive
    ' con gli stessi valori delle colonne chiave
    Private Function StampaUnione(ByVal dttTable As DataTable, ByVal strModello As String, ByVal strFileOut As String, ByVal strCampiChiave As String, _
                                  ByVal bUnicoFile As Boolean, ByVal bSaltoPagina As Boolean, ByVal strColConto As String, _
                                  ByRef dttOut As DataTable, ByVal bOpenoffice As Boolean) As Boolean
        Dim lstChiavi As New List(Of String)
        Dim nPrima, nUltima, nRiga, nDoc As Integer
        Dim strChiave, strDot, strFileDefault, strFileDoc, strDocDir, strNl, strTestoDoc As String
        Dim dttProp As DataTable = Nothing
        Dim lstCorpo As List(Of String) = Nothing
        Dim lstParti As List(Of ParteModello)
        Dim oParte As ParteModello
        Dim lstRigheDoc As List(Of String)
        Dim dtr As DataRow
        Dim sbUnico As New System.Text.StringBuilder
        Dim strNlUnico As String = vbCrLf
        Dim bUnicoScritto As Boolean = False

        dttWord = dttTable
        strCampiKey = strCampiChiave
        ' Un file unico in una cartella: il nome del modello con l'estensione del documento
        If bUnicoFile AndAlso Right(strFileOut, 1) = "\" Then strFileOut &= NomeSenzaEstensione(strModello) & RitornaExt(strModello)
        For Each strChiave In strCampiChiave.Split("|"c)
            If strChiave.Trim <> "" Then lstChiavi.Add(strChiave.Trim)
        Next

        ' Conto, File, Riga, Organig in quest'ordine: c'è chi vi aggiunge righe per posizione
        dttOut = New DataTable
        dttOut.Columns.Add("Conto", If(dttTable.Columns.Contains(strColConto), dttTable.Columns(strColConto).DataType, GetType(Object)))
        dttOut.Columns.Add("File", GetType(String))
        dttOut.Columns.Add("Riga", GetType(Integer))
        dttOut.Columns.Add("Organig", GetType(Integer))

        nPrima = 0
        nDoc = 0
        Do While nPrima < dttTable.Rows.Count
            ' Righe del documento: fin dove cambiano i valori delle colonne chiave
            strChiave = ValoreChiave(dttTable.Rows(nPrima), lstChiavi)
            nUltima = nPrima
            Do While nUltima + 1 < dttTable.Rows.Count AndAlso ValoreChiave(dttTable.Rows(nUltima + 1), lstChiavi) = strChiave
                nUltima += 1
            Loop
            NumeroDocumento = nDoc

            strDot = SetNomeFileDot(strModello, dttTable, nPrima, strNomeFileParams)
            If strDot <> "" Then
                strNl = LeggiModello(strDot, dttProp, lstCorpo)

                ' Nome di default: strFileOut, o se è una cartella il nome del modello con l'estensione del documento
                If bUnicoFile OrElse Right(strFileOut, 1) <> "\" Then
                    strFileDefault = strFileOut
                Else
                    strFileDefault = strFileOut & NomeSenzaEstensione(strDot) & IIf(lstChiavi.Count > 0, "_" & strChiave.Replace("|", ""), "").ToString & RitornaExt(strDot)
                End If
                strDocDir = GetPercorsoDaFile(strFileDefault)

                ' Divide il corpo del modello nelle parti per documento e per riga
                lstParti = New List(Of ParteModello)
                oParte = New ParteModello
                lstParti.Add(oParte)
                For Each strRiga As String In lstCorpo
                    If strRiga.Trim = "{RIGHE}" Then
                        oParte = New ParteModello With {.bRighe = True}
                        lstParti.Add(oParte)
                    ElseIf strRiga.Trim = "{/RIGHE}" Then
                        oParte = New ParteModello
                        lstParti.Add(oParte)
                    Else
                        oParte.lstModello.Add(strRiga)
                    End If
                Next

                ' Ogni riga letta: prima StampaWordAfterReadRow, poi le parti per riga
                For nRiga = nPrima To nUltima
                    StampaWordAfterReadRow(dttTable, nRiga)
                    dtr = dttTable.Rows(nRiga)
                    For Each oParte In lstParti
                        If oParte.bRighe Then
                            For Each strRiga As String In oParte.lstModello
                                oParte.lstTesto.Add(RiempiRiga(strRiga, dtr, bOpenoffice, strDocDir))
                            Next
                        End If
                    Next
                Next

                ' Il resto del modello con i dati dell'ultima riga, quando i totali sono ormai definitivi
                dtr = dttTable.Rows(nUltima)
                lstRigheDoc = New List(Of String)
                For Each oParte In lstParti
                    If Not oParte.bRighe Then
                        For Each strRiga As String In oParte.lstModello
                            oParte.lstTesto.Add(RiempiRiga(strRiga, dtr, bOpenoffice, strDocDir))
                        Next
                    End If
                    lstRigheDoc.AddRange(oParte.lstTesto)
                Next
                strTestoDoc = String.Join(strNl, lstRigheDoc)

                If bUnicoFile Then
                    ' Tutti i documenti nello stesso file; SetNomeFileDoc registra comunque il documento
                    If bUnicoScritto Then sbUnico.Append(IIf(bSaltoPagina, strNl & Chr(12) & strNl, strNl))
                    sbUnico.Append(strTestoDoc)
                    strNlUnico = strNl
                    bUnicoScritto = True
                    SetNomeFileDoc(strFileDefault, dttTable, nPrima, bUnicoFile, strModello, strNomeFileParams)
                    strFileDoc = strFileOut
                Else
                    strFileDoc = SetNomeFileDoc(strFileDefault, dttTable, nPrima, bUnicoFile, strModello, strNomeFileParams)
                    File.WriteAllText(strFileDoc, strTestoDoc & strNl, New System.Text.UTF8Encoding(False))
                End If

                dttOut.Rows.Add(If(dttTable.Columns.Contains(strColConto), dttTable.Rows(nPrima)(strColConto), DBNull.Value), strFileDoc, nPrima, 0)
            End If

            nDoc += 1
            nPrima = nUltima + 1
        Loop

        If bUnicoScritto Then
            File.WriteAllText(strFileOut, sbUnico.ToString & strNlUnico, New System.Text.UTF8Encoding(False))
        End If
        Return True
    End Function

    ' I valori delle colonne chiave della riga, separati da "|"
    Private Function ValoreChiave(ByVal dtr As DataRow, ByVal lstChiavi As List(Of String)) As String
        Dim lstValori As New List(Of String)
        For Each strColonna As String In lstChiavi
            lstValori.Add(dtr(strColonna).ToString)
        Next
        Return String.Join("|", lstValori)
    End Function

    ' Sostituisce i campi {...} di una riga del modello
    Private Function RiempiRiga(ByVal strRiga As String, ByVal dtr As DataRow, ByVal bOpenoffice As Boolean, ByVal strDocDir As String) As String
        Dim sbRiga As New System.Text.StringBuilder
        Dim nPos As Integer = 0
        For Each mtCampo As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(strRiga, "\{([^{}]+)\}")
            sbRiga.Append(strRiga.Substring(nPos, mtCampo.Index - nPos))
            sbRiga.Append(ValoreCampo(mtCampo.Groups(1).Value, dtr, bOpenoffice, strDocDir))
            nPos = mtCampo.Index + mtCampo.Length
        Next
        sbRiga.Append(strRiga.Substring(nPos))
        Return sbRiga.ToString
    End Function

    ' Il testo che prende il posto del campo (strCampo senza le graffe)
    Private Function ValoreCampo(ByVal strCampo As String, ByVal dtr As DataRow, ByVal bOpenoffice As Boolean, ByVal strDocDir As String) As String
        Dim strValore As String = ""
        Dim strParti() As String = strCampo.Split(";"c)
        Dim MyRange As Global.Microsoft.Office.Interop.Word.Range

        If bOpenoffice Then
            ' Campi immagine di OpenOffice: {nome;IMG;altezza;larghezza} o {@nome@...}
            If strCampo.StartsWith("@") OrElse (strParti.Length > 1 AndAlso strParti(1).Trim.ToUpper = "IMG") Then
                Return StampaOpenoffice_SostituisciCampoIMG(dtr, "{" & strCampo & "}", strDocDir)
            End If
        Else
            Select Case GetTipoSostituzione(strCampo)
                Case "I"
                    MyRange = New Global.Microsoft.Office.Interop.Word.Range
                    SostituisciCampoIMG(dtr, MyRange, strCampo, "")
                    Return MyRange.Text
                Case "D"
                    MyRange = New Global.Microsoft.Office.Interop.Word.Range
                    SostituisciCampoDOC(dtr, MyRange, strCampo, "")
                    Return MyRange.Text
            End Select
        End If
        SostituisciCampo(dtr, strCampo, strValore)
        Return strValore
    End Function

#End Region

#Region "Sostituzione dei campi (overridable)"

    ' Il valore della colonna della riga con il nome del campo; False dove la riga non ha quella colonna
    Public Overridable Function SostituisciCampo(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            If Not dtr.Table.Columns.Contains(strCampo) Then
                strValore = oApp.Tr(Me, 134012000000000001, "[campo '" & strCampo & "' sconosciuto]")
                Return False
            End If
            If TypeOf dtr(strCampo) Is Date Then
                strValore = CDate(dtr(strCampo)).ToShortDateString
            Else
                strValore = NTSCStr(dtr(strCampo))
            End If
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' Tipo di sostituzione del campo: "I" immagine, "D" documento, ogni altro testo
    Public Overridable Function GetTipoSostituzione(ByVal strTextRange As String) As String
        Return "T"
    End Function

    ' Aggiunge al range l'immagine il cui percorso è nella colonna strBook1 della riga
    Public Overridable Function SostituisciCampoIMG(ByRef dtr As DataRow, ByRef MyRange As Global.Microsoft.Office.Interop.Word.Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
        Dim strFile As String
        Try
            strFile = NTSCStr(dtr(strBook1)).Trim
            If strFile <> "" Then MyRange.InlineShapes.AddPicture(strFile)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' Inserisce nel range il file il cui percorso è nella colonna strBook1 della riga
    Public Overridable Function SostituisciCampoDOC(ByRef dtr As DataRow, ByRef MyRange As Global.Microsoft.Office.Interop.Word.Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
        Dim strFile As String
        Try
            strFile = NTSCStr(dtr(strBook1)).Trim
            If strFile <> "" Then MyRange.InsertFile(strFile)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' Il testo dell'immagine di un campo OpenOffice "{nome;IMG;altezza;larghezza}" o "{@nome@;...}":
    ' il percorso è nella colonna nome, le misure (se indicate) vengono dal campo
    Public Overridable Function StampaOpenoffice_SostituisciCampoIMG(ByRef dtr As DataRow, ByVal strCampo As String, ByVal strDocDir As String) As String
        Dim strParti() As String
        Dim lstMisure As New List(Of String)
        Dim strFile As String
        Dim MyRange As Global.Microsoft.Office.Interop.Word.Range
        Dim oShape As Global.Microsoft.Office.Interop.Word.InlineShape
        Try
            strParti = strCampo.Substring(1).Replace("}", "").Split(";"c)
            For i As Integer = 1 To strParti.Length - 1
                If strParti(i).Trim.ToUpper <> "IMG" Then lstMisure.Add(strParti(i).Trim)
            Next
            strFile = NTSCStr(dtr(strParti(0).Trim.Trim("@"c))).Trim
            If strFile = "" Then Return ""

            MyRange = New Global.Microsoft.Office.Interop.Word.Range
            oShape = MyRange.InlineShapes.AddPicture(strFile)
            If lstMisure.Count > 0 Then oShape.Height = CSng(Val(lstMisure(0)))
            If lstMisure.Count > 1 Then oShape.Width = CSng(Val(lstMisure(1)))
            Return MyRange.Text
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ' Chiamata per ogni riga letta, prima che venga scritta
    Public Overridable Sub StampaWordAfterReadRow(ByRef dttTable As DataTable, ByVal nRow As Integer)
        ' Il motore non fa nulla qui: è il punto in cui le entity che lo ereditano aggiornano la riga e i totali
    End Sub

    ' Il modello del documento che inizia alla riga nRow ("" salta il documento)
    Public Overridable Function SetNomeFileDot(ByVal strFileDotDefault As String, ByRef dttTable As DataTable, ByVal nRow As Integer, ByRef strParams() As String) As String
        Return strFileDotDefault
    End Function

    ' Il nome del file del documento che inizia alla riga nRow
    Public Overridable Function SetNomeFileDoc(ByVal strFileDocDefault As String, ByRef dttTable As DataTable, ByVal nRow As Integer, ByVal bUnicofile As Boolean, ByVal strModello As String, ByRef strParams() As String) As String
        Return strFileDocDefault
    End Function

#End Region

#Region "Modelli, estensioni e percorsi"

    ' Le proprietà del modello (righe "#NOME=valore" in testa), colonne Codice e valore
    Public Overridable Sub GetProprietaDot(ByVal strModello As String, ByRef dttProprieta As DataTable)
        Dim lstCorpo As List(Of String) = Nothing
        Try
            LeggiModello(strModello, dttProprieta, lstCorpo)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ' Legge il modello: proprietà in dttProprieta, corpo in lstCorpo; restituisce il suo fine riga
    Private Function LeggiModello(ByVal strModello As String, ByRef dttProprieta As DataTable, ByRef lstCorpo As List(Of String)) As String
        Dim strTesto As String = File.ReadAllText(strModello, System.Text.Encoding.UTF8)
        Dim strRighe() As String = System.Text.RegularExpressions.Regex.Split(strTesto, "\r\n|\n")
        Dim mtProp As System.Text.RegularExpressions.Match
        Dim nRighe As Integer = strRighe.Length
        Dim i As Integer = 0

        ' L'ultimo a capo del file non apre una riga vuota
        If nRighe > 0 AndAlso strRighe(nRighe - 1) = "" Then nRighe -= 1

        dttProprieta = New DataTable
        dttProprieta.Columns.Add("Codice", GetType(String))
        dttProprieta.Columns.Add("valore", GetType(String))
        Do While i < nRighe
            mtProp = System.Text.RegularExpressions.Regex.Match(strRighe(i), "^#([^=]*)=(.*)$")
            If Not mtProp.Success Then Exit Do
            dttProprieta.Rows.Add(mtProp.Groups(1).Value, mtProp.Groups(2).Value)
            i += 1
        Loop

        lstCorpo = New List(Of String)
        For i = i To nRighe - 1
            lstCorpo.Add(strRighe(i))
        Next
        Return If(strTesto.Contains(vbCrLf), vbCrLf, vbLf)
    End Function

    ' L'estensione del documento prodotto dal modello: .dot -> .doc, .dotx -> .docx, .ott -> .odt
    Public Overridable Function RitornaExt(ByVal strModello As String) As String
        Dim strExt As String = Estensione(strModello)
        Select Case strExt.ToLower
            Case ".dot"
                Return ".doc"
            Case ".dotx"
                Return ".docx"
            Case ".ott"
                Return ".odt"
        End Select
        Return strExt
    End Function

    ' Come RitornaExt, ma un .dotx dà .doc prima della versione 12 di Word
    Public Overridable Function RitornaExtByVers(ByVal strModello As String) As String
        If Estensione(strModello).ToLower = ".dotx" AndAlso dWordVersion < 12 Then Return ".doc"
        Return RitornaExt(strModello)
    End Function

    ' La cartella del file, fino all'ultimo "\" o "/"; la cartella corrente se il nome non ne ha
    Public Overridable Function GetPercorsoDaFile(ByVal strFile As String) As String
        Dim nPos As Integer = Math.Max(strFile.LastIndexOf("\"c), strFile.LastIndexOf("/"c))
        If nPos < 0 Then Return CurDir()
        Return strFile.Substring(0, nPos)
    End Function

    ' L'estensione (con il punto) del nome del file, "" se non ne ha
    Private Function Estensione(ByVal strFile As String) As String
        Dim strNome As String = NomeFile(strFile)
        Dim nPos As Integer = strNome.LastIndexOf("."c)
        If nPos < 0 Then Return ""
        Return strNome.Substring(nPos)
    End Function

    ' Il nome del file senza la cartella
    Private Function NomeFile(ByVal strFile As String) As String
        Return strFile.Substring(Math.Max(strFile.LastIndexOf("\"c), strFile.LastIndexOf("/"c)) + 1)
    End Function

    ' Il nome del file senza la cartella e senza l'estensione
    Private Function NomeSenzaEstensione(ByVal strFile As String) As String
        Dim strNome As String = NomeFile(strFile)
        Return strNome.Substring(0, strNome.Length - Estensione(strNome).Length)
    End Function

#End Region

#Region "PDF e stampante"

    ' Scrive in strFilePdf un PDF di una pagina con il testo del documento Word strFileDoc
    Public Overridable Function DocToPdf(ByVal strFileDoc As String, ByVal strFilePdf As String) As Boolean
        Try
            ScriviPdf(strFileDoc, strFilePdf)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    ' Scrive in strFilePdf un PDF di una pagina con il testo del documento OpenOffice strFileOdt
    Public Overridable Function OdtToPdf(ByVal strFileOdt As String, ByVal strFilePdf As String) As Boolean
        Return DocToPdf(strFileOdt, strFilePdf)
    End Function

    ' Il renderer: una pagina A4, Helvetica, il corpo ridotto quanto serve perché il testo ci stia
    Private Sub ScriviPdf(ByVal strFileDoc As String, ByVal strFilePdf As String)
        Dim strTesto As String = File.ReadAllText(strFileDoc, System.Text.Encoding.UTF8).Replace(Chr(12), "").Replace(vbTab, "    ")
        Dim strRighe() As String = System.Text.RegularExpressions.Regex.Split(strTesto.TrimEnd(ChrW(13), ChrW(10)), "\r\n|\n|\r")
        Dim nLungMax As Integer = 1
        Dim dCorpo As Double
        Dim sbStream As New System.Text.StringBuilder
        Dim sbPdf As New System.Text.StringBuilder
        Dim lstOffset As New List(Of Integer)
        Dim strOggetti() As String
        Dim nXref As Integer
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        For Each strRiga As String In strRighe
            nLungMax = Math.Max(nLungMax, strRiga.Length)
        Next
        dCorpo = Math.Min(10, Math.Min(770 / (strRighe.Length * 1.2), 515 / (nLungMax * 0.6)))

        sbStream.Append("BT /F1 " & dCorpo.ToString("0.###", ci) & " Tf " & (dCorpo * 1.2).ToString("0.###", ci) & " TL 40 " & (806 - dCorpo).ToString("0.###", ci) & " Td" & vbLf)
        For i As Integer = 0 To strRighe.Length - 1
            If i > 0 Then sbStream.Append("T* ")
            sbStream.Append("(" & TestoPdf(strRighe(i)) & ") Tj" & vbLf)
        Next
        sbStream.Append("ET")

        strOggetti = New String() {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & sbStream.Length & " >>" & vbLf & "stream" & vbLf & sbStream.ToString & vbLf & "endstream"}

        ' Il file è tutto ASCII: la posizione di ogni oggetto è la lunghezza del testo che lo precede
        sbPdf.Append("%PDF-1.4" & vbLf)
        For i As Integer = 0 To strOggetti.Length - 1
            lstOffset.Add(sbPdf.Length)
            sbPdf.Append((i + 1) & " 0 obj" & vbLf & strOggetti(i) & vbLf & "endobj" & vbLf)
        Next
        nXref = sbPdf.Length
        sbPdf.Append("xref" & vbLf & "0 " & (strOggetti.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each nOffset As Integer In lstOffset
            sbPdf.Append(nOffset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        sbPdf.Append("trailer" & vbLf & "<< /Size " & (strOggetti.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & nXref & vbLf & "%%EOF" & vbLf)

        File.WriteAllBytes(strFilePdf, System.Text.Encoding.ASCII.GetBytes(sbPdf.ToString))
    End Sub

    ' Una riga di testo come stringa PDF: caratteri speciali con "\", accentate in ottale (WinAnsi)
    Private Function TestoPdf(ByVal strRiga As String) As String
        Dim sbRiga As New System.Text.StringBuilder
        Dim nCodice As Integer
        For Each c As Char In strRiga
            nCodice = AscW(c)
            If c = "\"c OrElse c = "("c OrElse c = ")"c Then
                sbRiga.Append("\" & c)
            ElseIf nCodice >= 32 AndAlso nCodice < 127 Then
                sbRiga.Append(c)
            ElseIf nCodice >= 160 AndAlso nCodice <= 255 Then
                sbRiga.Append("\" & Convert.ToString(nCodice, 8))
            ElseIf c = "€"c Then
                sbRiga.Append("\200")
            ElseIf nCodice >= 32 Then
                sbRiga.Append("?")
            End If
        Next
        Return sbRiga.ToString
    End Function

    ' La stampante: copia il documento nella cartella della stampante indicata da oApp.PrinterDir
    Public Overridable Function StampaSuStampanteWord(ByVal strDoc As String) As Boolean
        Dim strCartella As String = oApp.PrinterDir
        Try
            If Right(strCartella, 1) <> "\" AndAlso Right(strCartella, 1) <> "/" Then strCartella &= "\"
            File.Copy(strDoc, strCartella & NomeFile(strDoc), True)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

#End Region

End Class
