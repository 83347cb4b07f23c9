' Sostituto dell'entity di invio CLE__SEND del framework (BE__SEND): Init, dsWmai e Invia.
' Le e-mail sono messaggi System.Net.Mail veri che SmtpClient deposita nella cartella di prelievo
' oApp.MailPickupDir (oppure, con bModaleOutlook, righe della tabella "EMAILS" di dsWmai da mostrare
' al chiamante); il fax (un apparecchio: semplice sostituto) copia il file in oApp.FaxDir sotto il numero.
Public Class CLE__SEND
    Inherits CLE__BASE

    Public dsWmai As DataSet                        ' E-mail preparate per il client di posta (tabella "EMAILS")
    Private oCldSend As CLDLBMENU                   ' Accesso al database della ditta (destinatari e operatori)

    Public Overloads Overridable Function Init(ByRef App As CLE__APP, Optional ByRef oScript As INT__SCRIPT = Nothing, Optional ByRef oCleComm As Object = Nothing, _
                                               Optional ByVal strNomeEntity As String = "", Optional ByVal bRemoting As Boolean = False, _
                                               Optional ByVal strRemoteServer As String = "", Optional ByVal strRemotePort As String = "") As Boolean
        ' oCleComm e strNomeEntity: i chiamanti passano Nothing e "", qui non servono
        Try
            MyBase.Init(App, oScript, bRemoting, strRemoteServer, strRemotePort)

            dsWmai = New DataSet
            With dsWmai.Tables.Add("EMAILS").Columns
                .Add("Conto", GetType(Integer))
                .Add("Mittente", GetType(String))
                .Add("Destinatario", GetType(String))
                .Add("Oggetto", GetType(String))
                .Add("Testo", GetType(String))
                .Add("Allegato", GetType(String))
                .Add("Conferma", GetType(Boolean))
            End With

            oCldSend = New CLDLBMENU
            Return oCldSend.Init(oApp)

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", App.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", App.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    Public Overridable Function Invia(ByVal strDitta As String, ByVal strSendTipo As String, ByVal dttDoc As DataTable, ByVal strOggetto As String, ByVal dttProp As DataTable, _
                                      ByVal bConferma As Boolean, ByVal bAgente As Boolean, ByVal bLead As Boolean, ByRef strErrors As String, ByVal strBody As String, _
                                      Optional ByVal strRuolo As String = "", Optional ByVal bPar1 As Boolean = False, Optional ByVal bPar2 As Boolean = False, _
                                      Optional ByVal strPar As String = "", Optional ByVal strPrg As String = "", Optional ByVal bModaleOutlook As Boolean = False) As Boolean
        ' Invia il file di ogni riga di dttDoc (Conto, File e, se ci sono, xx_inviaaemail oppure strEmail, strFax, strUsaem).
        ' strSendTipo: "S" e-mail, " " il tipo del destinatario (an_usaem / le_usaem), altro fax.
        ' bLead: Conto e' il codice di un lead. Le righe senza indirizzo o senza file aggiungono una riga a strErrors.
        ' dttProp, bAgente, strRuolo, bPar1, bPar2, strPar, strPrg: in questo sostituto non cambiano l'invio.
        Dim bOk As Boolean = True
        Dim strMittente As String = ""
        Try
            dsWmai.Tables("EMAILS").Clear()

            For Each dtrDoc As DataRow In dttDoc.Rows
                Dim lConto As Integer = CLN__STD.NTSCInt(ValoreColonna(dtrDoc, "Conto"))
                Dim strFile As String = CLN__STD.NTSCStr(ValoreColonna(dtrDoc, "File")).Trim
                Dim strDestin As String = CLN__STD.NTSCStr(ValoreColonna(dtrDoc, "strDescr")).Replace(vbCrLf, "")
                If strDestin = "" Then strDestin = CStr(IIf(bLead, "Lead ", "Conto ")) & lConto
                Dim dttDest As DataTable = Nothing
                Dim strTipoInvio As String = strSendTipo
                Dim strIndirizzo As String

                Try
                    ' Tipo di invio: con " " quello del destinatario
                    If strTipoInvio = " " Then
                        If dttDoc.Columns.Contains("strUsaem") Then
                            strTipoInvio = CLN__STD.NTSCStr(dtrDoc("strUsaem"))
                        Else
                            dttDest = LeggiDestinatario(strDitta, lConto, bLead)
                            If dttDest.Rows.Count > 0 Then strTipoInvio = CLN__STD.NTSCStr(dttDest.Rows(0)("usaem"))
                        End If
                    End If

                    ' Indirizzo: quello della riga, altrimenti (se la riga non porta strEmail/strFax) quello del destinatario
                    If strTipoInvio = "S" Then
                        strIndirizzo = CLN__STD.NTSCStr(ValoreColonna(dtrDoc, "xx_inviaaemail")).Trim
                        If strIndirizzo = "" Then strIndirizzo = CLN__STD.NTSCStr(ValoreColonna(dtrDoc, "strEmail")).Trim
                        If strIndirizzo = "" AndAlso Not dttDoc.Columns.Contains("strEmail") Then
                            If dttDest Is Nothing Then dttDest = LeggiDestinatario(strDitta, lConto, bLead)
                            If dttDest.Rows.Count > 0 Then strIndirizzo = CLN__STD.NTSCStr(dttDest.Rows(0)("email")).Trim
                        End If
                    Else
                        strIndirizzo = CLN__STD.NTSCStr(ValoreColonna(dtrDoc, "strFax")).Trim
                        If strIndirizzo = "" AndAlso Not dttDoc.Columns.Contains("strFax") Then
                            If dttDest Is Nothing Then dttDest = LeggiDestinatario(strDitta, lConto, bLead)
                            If dttDest.Rows.Count > 0 Then strIndirizzo = CLN__STD.NTSCStr(dttDest.Rows(0)("fax")).Trim
                        End If
                    End If

                    If strIndirizzo = "" Then
                        AggiungiErrore(strErrors, strDestin & ": " & CStr(IIf(strTipoInvio = "S", _
                                       oApp.Tr(Me, 639013771408852262, "indirizzo e-mail mancante"), _
                                       oApp.Tr(Me, 639013771408852263, "numero di fax mancante"))))
                        bOk = False
                        Continue For
                    End If
                    If strFile = "" OrElse Not File.Exists(strFile) Then
                        AggiungiErrore(strErrors, strDestin & ": " & oApp.Tr(Me, 639013771408852264, "file da inviare '" & strFile & "' inesistente"))
                        bOk = False
                        Continue For
                    End If

                    If strTipoInvio = "S" Then
                        ' Mittente: l'utente se e' un indirizzo, altrimenti l'e-mail del suo operatore
                        If strMittente = "" Then strMittente = TrovaMittente(strDitta)
                        If strMittente = "" Then
                            AggiungiErrore(strErrors, strDestin & ": " & oApp.Tr(Me, 639013771408852265, "indirizzo e-mail del mittente '" & oApp.User.Nome & "' mancante"))
                            bOk = False
                            Continue For
                        End If
                        If bModaleOutlook Then
                            dsWmai.Tables("EMAILS").Rows.Add(lConto, strMittente, strIndirizzo, strOggetto, strBody, strFile, bConferma)
                        Else
                            InviaEmail(strMittente, strIndirizzo, strOggetto, strBody, strFile, bConferma)
                        End If
                    Else
                        InviaFax(strIndirizzo, strFile)
                    End If

                Catch ex As Exception
                    ' Un invio non riuscito non ferma gli altri: va tra gli errori
                    AggiungiErrore(strErrors, strDestin & ": " & ex.Message)
                    bOk = False
                End Try
            Next

            ' Le e-mail preparate vengono mostrate dal chiamante (CLE__STWO le tiene in dttWmai)
            If bModaleOutlook AndAlso dsWmai.Tables("EMAILS").Rows.Count > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("APRIWMAI_:", oApp.Tr(Me, 639013771408852266, "E-mail da inviare: " & dsWmai.Tables("EMAILS").Rows.Count)))
            End If
            Return bOk

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    Private Function ValoreColonna(ByVal dtrDoc As DataRow, ByVal strColonna As String) As Object
        ' Il valore della colonna, Nothing se la tabella non la ha
        If Not dtrDoc.Table.Columns.Contains(strColonna) Then Return Nothing
        Return dtrDoc(strColonna)
    End Function

    Private Sub AggiungiErrore(ByRef strErrors As String, ByVal strErrore As String)
        strErrors = CLN__STD.NTSCStr(strErrors) & strErrore & vbCrLf
    End Sub

    Private Function LeggiDestinatario(ByVal strDitta As String, ByVal lConto As Integer, ByVal bLead As Boolean) As DataTable
        ' E-mail, fax e tipo di invio del cliente/fornitore (anagra) o del lead (leads)
        If bLead Then
            Return oCldSend.ApriTabella("SELECT le_email AS email, le_faxtlx AS fax, le_usaem AS usaem FROM leads WHERE codditt = @p0 AND le_codlead = @p1", strDitta, lConto)
        Else
            Return oCldSend.ApriTabella("SELECT an_email AS email, an_faxtlx AS fax, an_usaem AS usaem FROM anagra WHERE codditt = @p0 AND an_conto = @p1", strDitta, lConto)
        End If
    End Function

    Private Function TrovaMittente(ByVal strDitta As String) As String
        ' oApp.User.Nome se e' un indirizzo e-mail (ad esempio la PEC), altrimenti l'e-mail dell'operatore
        Dim strUtente As String = CLN__STD.NTSCStr(oApp.User.Nome).Trim
        Try
            Return New Net.Mail.MailAddress(strUtente).Address
        Catch ex As FormatException
            Dim dttOper As DataTable = oCldSend.ApriTabella("SELECT opemail FROM operat WHERE codditt = @p0 AND opnome = @p1", strDitta, strUtente)
            If dttOper.Rows.Count = 0 Then Return ""
            Return CLN__STD.NTSCStr(dttOper.Rows(0)("opemail")).Trim
        End Try
    End Function

    Private Sub InviaEmail(ByVal strMittente As String, ByVal strDestinatario As String, ByVal strOggetto As String, ByVal strBody As String, _
                           ByVal strFile As String, ByVal bConferma As Boolean)
        ' Il messaggio va nella cartella di prelievo: un file .eml per messaggio
        Using oMsg As New Net.Mail.MailMessage
            oMsg.From = New Net.Mail.MailAddress(strMittente)
            oMsg.To.Add(strDestinatario)
            oMsg.Subject = strOggetto
            oMsg.Body = strBody
            oMsg.IsBodyHtml = strBody.TrimStart.StartsWith("<html", StringComparison.OrdinalIgnoreCase)
            Dim oAllegato As New Net.Mail.Attachment(strFile)
            oAllegato.Name = NomeFile(strFile)
            oMsg.Attachments.Add(oAllegato)
            ' Richiesta di conferma di lettura
            If bConferma Then oMsg.Headers.Add("Disposition-Notification-To", strMittente)

            Using oSmtp As New Net.Mail.SmtpClient
                oSmtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                oSmtp.PickupDirectoryLocation = CLD__BASE.PercorsoLocale(oApp.MailPickupDir)
                oSmtp.Send(oMsg)
            End Using
        End Using
    End Sub

    Private Sub InviaFax(ByVal strNumero As String, ByVal strFile As String)
        ' Il fax e' un apparecchio: il file viene copiato nella cartella dei fax, sotto la cartella del numero
        Dim strCartella As String = Path.Combine(CLD__BASE.PercorsoLocale(oApp.FaxDir), strNumero)
        Directory.CreateDirectory(strCartella)
        File.Copy(strFile, Path.Combine(strCartella, NomeFile(strFile)), True)
    End Sub

    Private Function NomeFile(ByVal strFile As String) As String
        ' Il nome del file senza cartella, con separatori Windows o Unix
        Return strFile.Substring(Math.Max(strFile.LastIndexOf("\"c), strFile.LastIndexOf("/"c)) + 1)
    End Function

End Class
