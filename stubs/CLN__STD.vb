' Sostituto del modulo di funzioni comuni CLN__STD del framework: conversioni, gestione degli errori,
' creazione dei componenti per nome, funzioni personalizzate e stringhe SQL.
Public Module CLN__STD

    ' True: le entity rilanciano gli errori come NTSException; False: li segnalano con RemoteEvent
    Public Property GestErrorCallThrow As Boolean = False

#Region "Conversioni"
    Private Function IsVuoto(ByVal oValore As Object) As Boolean
        ' Nothing, DBNull e stringhe vuote valgono come valore assente
        If oValore Is Nothing OrElse IsDBNull(oValore) Then Return True
        If TypeOf oValore Is String Then Return CStr(oValore).Trim = ""
        Return False
    End Function

    Public Function NTSCStr(ByVal oValore As Object) As String
        If oValore Is Nothing OrElse IsDBNull(oValore) Then Return ""
        Return CStr(oValore)
    End Function

    Public Function NTSCInt(ByVal oValore As Object) As Integer
        If IsVuoto(oValore) Then Return 0
        Return CInt(oValore)
    End Function

    Public Function NTSCDec(ByVal oValore As Object) As Decimal
        If IsVuoto(oValore) Then Return 0D
        Return CDec(oValore)
    End Function

    Public Function NTSCDate(ByVal oValore As Object) As Date
        ' Nessuna data: Date.MinValue (il valore di una Date inizializzata a Nothing)
        If IsVuoto(oValore) Then Return Date.MinValue
        Return CDate(oValore)
    End Function

    Public Function CStrSQL(ByVal strValore As String) As String
        ' La stringa come letterale SQL, con gli apici raddoppiati
        Return "'" & NTSCStr(strValore).Replace("'", "''") & "'"
    End Function
#End Region

#Region "Gestione errori"
    Public Function GestError(ByVal ex As Exception, ByVal oChiamante As Object, Optional ByVal strMessaggio As String = "", Optional ByVal strInfoError As String = "", Optional ByVal strLogFile As String = "", Optional ByVal bLog As Boolean = False) As String
        ' Compone il messaggio con la classe da cui proviene l'errore
        Dim strClasse As String = ""
        If oChiamante IsNot Nothing Then strClasse = oChiamante.GetType.Name
        Dim strErr As String = "Errore in " & strClasse & ": " & ex.Message
        If strMessaggio <> "" Then strErr &= vbCrLf & strMessaggio
        If strInfoError <> "" Then strErr &= vbCrLf & strInfoError

        ' Se richiesto lo scrive nel file di log
        If bLog AndAlso strLogFile <> "" Then
            File.AppendAllText(strLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strErr & vbCrLf & ex.ToString & vbCrLf)
        End If
        Return strErr
    End Function
#End Region

#Region "Componenti"
    Public Function NTSIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strChiamante As String, ByVal strDll As String, ByRef oObj As Object, ByRef strErr As String, Optional ByVal bRemoting As Boolean = False, Optional ByVal strRemoteServer As String = "", Optional ByVal strRemotePort As String = "") As Boolean
        ' Crea la classe "CL" + nome della dll senza la prima lettera (BD__STWO -> CLD__STWO)
        Try
            strErr = ""
            If bRemoting Then
                strErr = "Impossibile creare " & strDll & " in remoto (" & strRemoteServer & ":" & strRemotePort & "): remoting non disponibile"
                Return False
            End If

            Dim strClasse As String = "SytaVan.CL" & strDll.Substring(1)
            Dim tpClasse As Type = TrovaTipo(strClasse)
            If tpClasse Is Nothing Then
                strErr = "Classe " & strClasse & " di " & strDll & " non trovata (chiamante " & strChiamante & ")"
                Return False
            End If

            oObj = Activator.CreateInstance(tpClasse)
            Return True
        Catch ex As Exception
            strErr = "Errore nella creazione di " & strDll & ": " & ex.Message
            Return False
        End Try
    End Function

    Private Function TrovaTipo(ByVal strClasse As String) As Type
        ' Cerca tra gli assembly caricati (BE__STWO e SytaVan.Stubs lo sono sempre)
        For Each oAssembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
            Dim tpClasse As Type = oAssembly.GetType(strClasse)
            If tpClasse IsNot Nothing Then Return tpClasse
        Next
        Return Nothing
    End Function

    Public Function CheckInvokeCustomFunction(ByVal bCustomClass As Boolean, ByVal oChiamante As Object, ByVal oMetodo As Reflection.MethodBase, ByVal alParams As Collections.ArrayList, ByRef oRitorno As Object) As Boolean
        ' Nessuna personalizzazione e' installata: il metodo chiamante esegue sempre il proprio codice
        Return False
    End Function
#End Region

End Module
