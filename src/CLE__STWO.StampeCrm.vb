' Produces documents from a template for the rows returned by RitornaDatiDaElaborare_Bncrstam,
' then creates opportunities and contacts, optionally sends the generated files, and raises an
' event to publish them. GeneraFileBncrstam first offers the call to a custom hook, passing every
' argument in one list. If the hook does not handle it, the method stores several options on the
' instance and fixes the output path. It then chooses OpenOffice or Word output and collects the
' produced files in a table. That table drives the PDF conversion and the send. When bUsaPec is
' set, oApp.User.Nome is replaced by strPec for the send and restored afterwards.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Reflection
Imports System.IO
Imports Microsoft.Office.Interop
Imports SytaVan.CLD__BASE
Partial Public Class CLE__STWO
	Inherits SytaVan.CLE__WORD


    '--strTipofile: Tipo di file da generare (U= Unione, B=Busta, E=Etichetta)
    '--strModello: Nome del file modello
    '--strFileOut: Nome del file generato
    '--bModifWordAfter: Word aperto perchè documento modificabile manualmente
    '--strDtElab: Data elaborazione
    Public Overridable Function GeneraFileBncrstam(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String, ByVal bSend As Boolean, ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, ByVal bSendAgente As Boolean, ByRef strSendErrors As String, ByVal bStawGeneraOpportun As Boolean, ByVal bStawGeneraCract As Boolean, ByVal strElseTipocl As String, ByVal bStawckRuolodest As Boolean, ByVal bStawckDestconruolo As Boolean, ByVal strStawOp_Oggetto As String, ByVal strStawOp_Codart As String, ByVal strStawOp_Opinc As String, ByVal nStawOp_Codperv As Integer, ByVal nStawOp_Codtopp As Integer, ByVal nStawOp_Codcamp As Integer, ByVal strStawCa_Oggetto As String, ByVal nStawCa_Codtaco As Integer, ByVal strStawCa_Dataperv As String, ByVal dStawCa_Oraprev As Decimal, ByVal strStawCa_Opincpr As String, ByVal lModuliDittaDitt As Integer, ByVal lModuliExtDittaDitt As Integer, ByVal bStawScriviCract As Boolean, ByVal strStawCodruolo As String, ByVal bModaleOutlook As Boolean, ByVal lModuliSupDittaDitt As Integer, ByVal bConvPdf As Boolean) As Boolean


        ' Each of the three variables gets its own new table; dttDati is later replaced by the
        ' data query, and dttFileGenerati is handed to the print routine and then read as the list
        ' of generated files.
        Dim dttCampi, dttFileGenerati, dttDati As New Data.DataTable
        Dim oRetCustom As Object = Nothing
        ' Saved so the user name can be put back after the send has swapped in strPec.
        Dim strUtente As String = oApp.User.Nome
        Try


            '*** codice del filtro per personalizzazione Sub classi.

            Dim oParams As Collections.ArrayList = New Collections.ArrayList( _
            New Object() {strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab, bSend, strSendTipo, strSendOggetto, bSendRiceviconferma, bSendAgente, strSendErrors, bStawGeneraOpportun, bStawGeneraCract, strElseTipocl, bStawckRuolodest, bStawckDestconruolo, _
            strStawOp_Oggetto, strStawOp_Codart, strStawOp_Opinc, nStawOp_Codperv, nStawOp_Codtopp, nStawOp_Codcamp, strStawCa_Oggetto, nStawCa_Codtaco, _
            strStawCa_Dataperv, dStawCa_Oraprev, strStawCa_Opincpr, lModuliDittaDitt, lModuliExtDittaDitt, bStawScriviCract, strStawCodruolo, bModaleOutlook, lModuliSupDittaDitt, bConvPdf})


            ' When the custom hook handles the call, its result is returned as is. Indexes 2 and
            ' 10 of oParams are strFileOut and strSendErrors, so any change to the array's order
            ' must keep those indexes in step.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), oParams, oRetCustom) Then
                strFileOut = NTSCStr(oParams(2))
                strSendErrors = NTSCStr(oParams(10))
                Return CBool(oRetCustom)
            End If

            ' These values are stored on the instance so methods called later in this run can read
            ' them without further arguments.
            bStawGeneraOpportunStwo = bStawGeneraOpportun
            bStawGeneraCractStwo = bStawGeneraCract
            lModuliDittaDittStwo = lModuliDittaDitt
            lModuliExtDittaDittStwo = lModuliExtDittaDitt
            lModuliSupDittaDittStwo = lModuliSupDittaDitt
            bStawckRuolodestStwo = bStawckRuolodest
            bStawckDestconruoloStwo = bStawckDestconruolo
            bStawScriviCractStwo = bStawScriviCract
            strSendTipoStwo = strSendTipo
            strDtElabStwo = strDtElab
            Me.strElseTipocl = strElseTipocl

            '*** Esegue Test Pre-Elaborazione
            If Me.TestPreElaboraBncrstam(strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab) = False Then
                ' A failed pre-check ends the run before any template, data or file is touched.
                GeneraFileBncrstam = False : Exit Function
            End If


            '*** Recupera le proprieta del documento
            Me.GetProprietaDot(strModello, dttCampi)

            ' The processing date is converted once into a date field kept on the instance.
            dtStswDataElab = NTSCDate(strDtElab)

            '*** Recupera Estensione di default del modello
            Dim strExt As String = RitornaExtByVers(strModello)

            '*** Se tipo file = "U" aggiunge estensione a Fileout se non gia forzato
            If strTipofile = "U" Then
                ' If the last dot does not come after the last backslash, the name has no
                ' extension, so the template's default is appended; otherwise the existing
                ' extension is replaced. Example with strExt '.docx': 'C:\a.b\doc' becomes
                ' 'C:\a.b\doc.docx', and 'C:\a.b\doc.txt' becomes 'C:\a.b\doc.docx'.
                If strFileOut.LastIndexOf(".") <= strFileOut.LastIndexOf("\") Then
                    strFileOut = strFileOut & strExt
                Else
                    strFileOut = strFileOut.Substring(0, strFileOut.LastIndexOf(".")) & strExt
                End If
            End If


            '*** Aggiunge alla destinazione la directory definita in Office
            If strFileOut <> "" And InStr(strFileOut, ":") = 0 And InStr(strFileOut, "\\") = 0 Then
                strFileOut = oApp.OfficeDir & "\" & strFileOut
            End If


            dttDati = RitornaDatiDaElaborare_Bncrstam(True, bStawckRuolodest, bStawckDestconruolo, strStawCodruolo)

            ' If the data query returns Nothing, the run ends with False before any document is
            ' produced.
            If dttDati Is Nothing Then Return False


            ' Fixed values passed to both print routines; bSolotesta is also passed to the send
            ' call.
            Dim bSolotesta As Boolean = True

            Dim strModw_Prgmodw As String = "le_codlead"

            Dim strModw_Prgmodwpadre As String = "le_codlead"

            '*** Genera unione
            Dim bUnione As Boolean
            If strTipofile = "U" Then
                bUnione = True
            Else
                bUnione = False
            End If

            ' OpenOffice output is used for an .OTT template, or for a .DOTX template when the
            ' DOTX_No_Word option read through GetSettingBus is non-zero. Any other template goes
            ' through Word only if ApreWord succeeds; otherwise nothing is printed and the run
            ' continues.
            If strModello.Substring(strModello.Length - 4).ToUpper = ".OTT" Or (strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" And CLN__STD.NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then
                StampaOpenoffice(dttDati, strModello, strFileOut, strModw_Prgmodw, bUnione, bSolotesta, bModifWordAfter, strModw_Prgmodwpadre, dttFileGenerati)
                If bModifWordAfter Then
                    If bSend Then
                        ' The message is chosen by the template's extension, so a .DOTX handled on
                        ' this branch tells the user to close Word.
                        If strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588731613034624, "Chiudere Word e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
                        Else
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588731599621749, "Chiudere Openoffice/Libreoffice e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
                        End If
                    End If
                End If
            ElseIf ApreWord() Then
                StampaWord(dttDati, strModello, strFileOut, strModw_Prgmodw, bUnione, bSolotesta, bModifWordAfter, strModw_Prgmodwpadre, dttFileGenerati)
                If bModifWordAfter Then
                    If bSend Then
                        ThrowRemoteEvent(New NTSEventArgs("MSG_EXCLAMATION", oApp.Tr(Me, 128849738339273982, "Chiudere Microsoft WORD e questa finestra al termine delle modifiche da eseguire su word per far partire l'invio automatico del file")))
                    End If
                Else
                    ' Word is closed only when no manual editing follows; while the user is still
                    ' editing, it stays open.
                    ChiudeWord()
                End If
            End If

            '***Creazione degli Opportunità e Contatti
            GeneraOpportunCract(bStawGeneraOpportun, bStawGeneraCract, strElseTipocl, bStawckRuolodest, bStawckDestconruolo, strStawOp_Oggetto, strStawOp_Codart, strStawOp_Opinc, nStawOp_Codperv, nStawOp_Codtopp, nStawOp_Codcamp, strStawCa_Oggetto, nStawCa_Codtaco, strStawCa_Dataperv, dStawCa_Oraprev, strStawCa_Opincpr, lModuliDittaDitt, lModuliExtDittaDitt, dttDati)

            '*** Scrittura dei Contatti se indicato oppure se il documento sia unico si e stato creato lo stesso in Openoffice
            ScriviCract(dttDati, strStawCa_Opincpr)

            ' Sending starts only after the documents, opportunities and contacts have been
            ' produced. A failure here therefore returns False without undoing that work.
            If bSend Then

                '****Invia Email e Fax
                ThrowRemoteEvent(New NTSEventArgs("SEND_____: Inizio invio documenti", ""))


                '****Aggiunge informazioni sugli allegati da inviare
                Dim oSendTmp As Object = Nothing
                Dim strErr As String = ""
                ' The send component is loaded at run time by name; if loading fails, any error
                ' text is raised as an event.
                If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BE__SEND", oSendTmp, strErr, False, "", "") Then
                    If strErr <> "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", strErr))
                    End If
                    Return False
                End If

                oSend = DirectCast(oSendTmp, CLE__SEND)


                ' For the length of the send, events raised by the send component are passed on
                ' through GestisciEventiEntity.
                AddHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
                oSend.Init(oApp, Nothing, Nothing, "", False, "", "")

                ' Conversion happens only for these send types with bConvPdf set. With type " ",
                ' each lead's own send type decides, and only leads of type "S" are
                ' converted.
                If (strSendTipo = " " Or strSendTipo = "S") And bConvPdf Then 'Se invio multiplo controlla l'estenzione per sapere se il file è stato convertito in pdf
                    ' Under send type ' ', each row's account is checked, and rows whose own send
                    ' type is not 'S' are skipped unconverted.
                    For Each oDtrConto As Data.DataRow In dttFileGenerati.Rows
                        If strSendTipo = " " Then
                            If oCldStwo.GetTipoSend(strDittaCorrente, NTSCInt(oDtrConto("conto")), True) <> "S" Then
                                Continue For
                            End If
                        End If
                        Dim strFilePdf As String = NTSCStr(oDtrConto("file")).Trim
                        Dim strExtFile As String

                        ' The last four characters pick the converter: '.DOC', '.ODT', or 'DOCX',
                        ' which is the tail of '.docx', so five characters are dropped there.
                        ' Example: 'C:\out\lead.docx' gives 'DOCX' and becomes 'C:\out\lead.PDF'.
                        strExtFile = strFilePdf.Substring(strFilePdf.Length - 4).ToUpper
                        If strExtFile = ".DOC" Then
                            strFilePdf = strFilePdf.Substring(0, strFilePdf.Length - 4) & ".PDF"
                            DocToPdf(NTSCStr(oDtrConto("file")), strFilePdf)
                        ElseIf strExtFile = "DOCX" Then
                            strFilePdf = strFilePdf.Substring(0, strFilePdf.Length - 5) & ".PDF"
                            DocToPdf(NTSCStr(oDtrConto("file")), strFilePdf)
                        ElseIf strExtFile = ".ODT" Then
                            strFilePdf = strFilePdf.Substring(0, strFilePdf.Length - 4) & ".PDF"
                            OdtToPdf(NTSCStr(oDtrConto("file")), strFilePdf)
                        End If
                        ' The PDF name replaces the row's file so the converted document is what
                        ' gets attached. For any other extension, the trimmed original name is
                        ' written back.
                        oDtrConto("file") = strFilePdf
                    Next
                End If

                If bUsaPec Then oApp.User.Nome = strPec
                ' Every generated file gets the same recipient type and address, taken from
                ' strTipoInviaA and strInviaA, in these added columns.
                dttFileGenerati.Columns.Add("xx_inviaatipo", GetType(String))
                dttFileGenerati.Columns.Add("xx_inviaaemail", GetType(String))
                For Each odtr As Data.DataRow In dttFileGenerati.Rows
                    odtr("xx_inviaatipo") = strTipoInviaA
                    odtr("xx_inviaaemail") = strInviaA
                Next
                ' The generated file table, the template fields and the options are handed to the
                ' send component, together with strSendErrors, which the caller receives by
                ' reference.
                oSend.Invia(strDittaCorrente, strSendTipo, dttFileGenerati, strSendOggetto, dttCampi, bSendRiceviconferma, bSendAgente, bSolotesta, strSendErrors, "<html><body></body></html>", "", False, False, "", strPrgParent, bModaleOutlook)
                If bUsaPec Then oApp.User.Nome = strUtente
                RemoveHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
            End If

            ' A copy is stored before the PUBBLICA_ event is raised, so the final file list, with
            ' PDF names and any send columns, is already in place.
            dttPubblica = dttFileGenerati.Copy


            ThrowRemoteEvent(New NTSEventArgs("PUBBLICA_:", ""))


            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as NTSException or only
            ' raised as an event. In the second case Exit Try leaves the block with no Return, so
            ' the function yields False, the default Boolean.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Exit Try
            End If
        Finally
            ' Restores the user name on every way out of the Try, including an error thrown during
            ' Invia.
            If bUsaPec Then oApp.User.Nome = strUtente
        End Try
    End Function

End Class
