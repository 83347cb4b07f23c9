' Builds the data and output files for two batch runs, Bncgstsc and Bnmglsar, on top of the
' inherited Word merge engine. RitornaDatiDaElaborare_Bncgstsc and edConto_Validated read rows and
' check an account code through oCldStwo. GeneraFileBnmglsar is the main path: it validates inputs
' with TestPreElaboraBnmglsar and normalises the output name. It then fetches the rows, merges
' them into an OpenOffice or Word file and builds a one-row table describing that file. If asked,
' it converts and sends the file through CLE__SEND, then keeps a copy of the table in dttPubblica.
' It reads and writes shared fields (nAltezzaGif, dtStswDataElab, strDtElabStwo, oSend,
' dttPubblica), and GetTipoSostituzioneBnmglsar marks ar_gif fields as image substitutions.
Imports System.IO
Imports System.Reflection

Partial Public Class CLE__STWO
    Inherits CLE__WORD

    '=======================================================================================
    'TABELLA ELABORAZIONI
    '=======================================================================================

    ' DATA TABLE PER FILE ELABORATI DA NTSPUBBLICA (SERVE PER TORNARE IL CONTO IN CASO DI SEND)

    '=======================================================================================
    'BNCGSTSC - GENERAZIONE SOLLECITI
    '=======================================================================================
    Public Overridable Function RitornaDatiDaElaborare_Bncgstsc(ByVal bAvvisa As Boolean, ByVal bSolosollecito As Boolean, ByVal nSolosollec As Integer) As DataTable
        Dim dttVariabili As DataTable = Nothing

        Try
            ' IIf returns Object, so NTSCInt converts it back: with bSolosollecito False the
            ' filter is -1, otherwise nSolosollec. A False result from the data layer returns
            ' Nothing at once.
            If (oCldStwo.GetDataBncgstsc(strDittaCorrente, strQuery, strSelectEx, CLN__STD.NTSCInt(IIf(bSolosollecito = True, nSolosollec, -1)), dttVariabili) = False) Then Return Nothing
            ' Callers get Nothing both on failure and on an empty result when bAvvisa is set; with
            ' bAvvisa False an empty table is returned as is.
            If bAvvisa AndAlso dttVariabili.Rows.Count = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053083714006, "Nessun documento da stampare")))
                Return Nothing
            End If

        Catch ex As Exception
            ' Shared error pattern: GestErrorCallThrow decides whether to rethrow wrapped in
            ' NTSException or only raise the message as a remote event and fall through.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me,, oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me,, oApp.InfoError)))
        End Try
        ' Also reached after a handled exception, in which case whatever dttVariabili held
        ' (possibly Nothing) is returned.
        Return dttVariabili
    End Function

    '=======================================================================================
    'BNCGSTSC - GENERAZIONE SOLLECITI
    '=======================================================================================
    Public Overridable Function edConto_Validated(ByVal nCod As Integer, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strErrRit As String = ""
        Dim dtb As New DataTable
        Try
            ' A zero code means no account chosen: the description is cleared and validation
            ' succeeds.
            If CLN__STD.NTSCInt(nCod) <> 0 Then
                ' Looks the code up in ANAGRA; on success strErrRit carries the description and
                ' dtb the found row, both used below.
                If oCldStwo.ValCodiceDb(CLN__STD.NTSCStr(nCod), strDittaCorrente, "ANAGRA", "N", strErrRit, dtb) = False Then
                    strErr = oApp.Tr(Me, 128738053559204766, "Cliente/Fornitore inesistente.")
                    Return False
                End If

                ' Accounts whose an_tipo is "S" are rejected even though they exist.
                If CLN__STD.NTSCStr(dtb.Rows(0).Item("an_tipo")) = "S" Then
                    strErr = oApp.Tr(Me, 128450577769037415, "Il conto non può far parte dei sottoconti.")
                    Return False
                End If

                strDescr = strErrRit
            Else
                strDescr = ""
            End If
            Return True

        Catch ex As Exception
            ' When the error is not rethrown the function ends without a Return, so it yields the
            ' Boolean default False.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me,, oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me,, oApp.InfoError)))
        End Try
    End Function

    Public Overridable Function TestPreElaboraBnmglsar(ByVal strModello As String, ByVal strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String) As Boolean
        Try

            ' The template name is checked trimmed, then for existence on disk, before any output
            ' check.
            If strModello.Trim = "" Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052313723822, "Indicare il nome del modello di word da utilizzare")))
                Return False
            End If
            If File.Exists(strModello) = False Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052635290206, "Modello di word inesistente o directory non raggiungibile")))
                Return False
            End If

            If strFileOut = "" Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052865649806, "Inserire il nome del file da creare")))
                Return False
            End If

            ' Only the folder of the output file must exist; the file itself is created later.
            If Directory.Exists(GetPercorsoDaFile(strFileOut)) = False Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002115786694, "Cartella per il nome del file da creare inesistente")))
                Return False
            End If
            ' Below version 12 the code refuses both a .dotx template and a .docx output.
            If dWordVersion < 12 Then
                ' The length guard keeps Substring from throwing on names shorter than the
                ' extension.
                If strModello.Length >= 5 AndAlso strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011097988878077, "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007")))
                    Return False
                End If
                If strFileOut.Length >= 5 AndAlso strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098010772257, "Impossibile generare file docx se non si ha installato Microsoft Word 2007")))
                    Return False
                End If
            Else
                ' With 12 or above, mismatched pairs are refused: for example template "a.dotx"
                ' with output "out.doc" fails here.
                If strModello.Length >= 5 And strFileOut.Length >= 4 AndAlso (strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc") Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909352452138, "Impossibile impostare un modello dotx e generare file doc")))
                    Return False
                End If
                ' A ".dotx" template ends in "dotx" in its last four characters, not ".dot", so
                ' this test only catches true .dot templates paired with .docx output.
                If strModello.Length >= 4 And strFileOut.Length >= 5 AndAlso (strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx") Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909370579806, "Impossibile impostare un modello dot e generare file docx")))
                    Return False
                End If
            End If
            ' In the catch path without rethrow the function returns the default False.
            Return True
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me,, oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me,, oApp.InfoError)))
        End Try
    End Function

    '=======================================================================================
    'BNMGLSAR - ASSEGNAZIONE ABBONAMENTI
    '=======================================================================================
    Public Overridable Function GeneraFileBnmglsar(ByVal strModello As String, ByRef strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String, _
                                                   ByVal bSend As Boolean, ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, _
                                                   ByVal nOrdinamento As Integer, ByVal bRaggruppa As Boolean, ByVal nTipoRaggruppamento As Integer, ByVal bSaltoPagina As Boolean, ByVal lContoCf As Integer, ByRef strSendErrors As String, _
                                                   ByVal bModaleOutlook As Boolean) As Boolean
        Try
            ' Overload without the PDF flag; it delegates with bConvPdf False.
            Return GeneraFileBnmglsar(strModello, strFileOut, bModifWordAfter, strDtElab, bSend, strSendTipo, strSendOggetto, bSendRiceviconferma, _
                                                   nOrdinamento, bRaggruppa, nTipoRaggruppamento, bSaltoPagina, lContoCf, strSendErrors, bModaleOutlook, False)
        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me,, oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me,, oApp.InfoError)))
        End Try
    End Function

    Public Overridable Function GeneraFileBnmglsar(ByVal strModello As String, ByRef strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String, _
                                                   ByVal bSend As Boolean, ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, _
                                                   ByVal nOrdinamento As Integer, ByVal bRaggruppa As Boolean, ByVal nTipoRaggruppamento As Integer, ByVal bSaltoPagina As Boolean, ByVal lContoCf As Integer, ByRef strSendErrors As String, _
                                                   ByVal bModaleOutlook As Boolean, ByVal bConvPdf As Boolean) As Boolean
        Dim dttVariabili As New DataTable


        Dim dttCurDoc As New DataTable
        Dim dttRitorno As New DataTable
        Dim strExt As String = ""
        Dim oObj As Object = Nothing
        Dim strErrDll As String = ""
        Dim strFileCurrentP As String = ""
        Dim strMittenteCorrente As String = oApp.User.Nome
        Try
            ' Arguments are packed in the same order as the signature so a custom class can
            ' replace the whole method.
            Dim oParams As New ArrayList(New Object() {strModello, strFileOut, bModifWordAfter, strDtElab, bSend, strSendTipo, strSendOggetto, bSendRiceviconferma, _
                                                   nOrdinamento, bRaggruppa, nTipoRaggruppamento, bSaltoPagina, lContoCf, strSendErrors, bModaleOutlook, bConvPdf})
            Dim oRetCustom As Object = Nothing
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, MethodInfo.GetCurrentMethod, oParams, oRetCustom) Then
                ' When the custom function ran, the ByRef values are copied back from index 1
                ' (strFileOut) and 13 (strSendErrors).
                strFileOut = CLN__STD.NTSCStr(oParams(1)) : strSendErrors = CLN__STD.NTSCStr(oParams(13))
                Return CBool(oRetCustom)
            End If
            If TestPreElaboraBnmglsar(strModello, strFileOut, bModifWordAfter, strDtElab) = False Then Return False

            ' Without a specific account (0) nothing is sent, whatever bSend says.
            If lContoCf = 0 Then bSend = False
            ' The setting key is "BS" plus strPrgParent without its first two characters; the
            ' default height is 20.
            nAltezzaGif = CLN__STD.NTSCInt(oCldStwo.GetSettingBus("BS" + strPrgParent.Substring(2), "OPZIONI", ".", "AltezzaGif", "20", " ", "20"))

            ' Date stored in shared fields so the merge routines can read it while substituting.
            dtStswDataElab = CLN__STD.NTSCDate(strDtElab)
            strDtElabStwo = strDtElab
            strExt = RitornaExtByVers(strModello)
            ' If there is no dot after the last backslash the extension is appended, else it
            ' replaces the old one: "C:\out.v2\lettera" gets strExt appended, while
            ' "C:\out\lettera.txt" loses ".txt".
            If strFileOut.LastIndexOf(".") <= strFileOut.LastIndexOf("\") Then
                strFileOut = strFileOut + strExt
            Else
                strFileOut = strFileOut.Substring(0, strFileOut.LastIndexOf(".")) + strExt
            End If
            ' A name with no drive colon and no "\\" is treated as relative and placed under
            ' oApp.OfficeDir.
            If strFileOut <> "" And InStr(strFileOut, ":") = 0 And InStr(strFileOut, "\\") = 0 Then strFileOut = oApp.OfficeDir + "\" + strFileOut

            '----------
            ' SOSTITUZIONE VARIABILI
            '----------
            dttVariabili = RitornaDatiDaElaborare_Bnmglsar(True, nOrdinamento, nTipoRaggruppamento, bRaggruppa)
            ' Nothing covers both a failed read and an empty result (the warning was already
            ' raised).
            If dttVariabili Is Nothing Then Return False

            Dim strRaggruppamento As String = RitornaRaggruppamento_Bnmglsar(strPrgParent, nTipoRaggruppamento)

            ' And binds tighter than Or, so ".ott" always goes to OpenOffice, while ".dotx" goes
            ' there only when DOTX_No_Word is nonzero (its default -1 counts as nonzero).
            If strModello.Substring(strModello.Length - 4).ToUpper = ".OTT" Or strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" And CLN__STD.NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0 Then
                ' PER GENERARE FILE TEMPLATE DI OPENOFFICE
                StampaOpenoffice(dttVariabili, strModello, strFileOut, strRaggruppamento, True, bSaltoPagina, bModifWordAfter, "", dttCurDoc)
                ' When the user edits the file before sending, they are told to close the editor
                ' so the send that follows uses the edited file.
                If bModifWordAfter AndAlso bSend Then
                    If strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588728587442051, "Chiudere Word e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
                    Else
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129410321005468750, "Chiudere Openoffice/Libreoffice e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
                    End If
                End If
            Else
                ' If Word cannot be opened nothing is printed, but the code still continues to
                ' build the send table.
                If ApreWord() Then
                    StampaWord(dttVariabili, strModello, strFileOut, strRaggruppamento, True, bSaltoPagina, bModifWordAfter, "", dttCurDoc)
                    If bModifWordAfter Then
                        If bSend Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("MSG_EXCLAMATION", oApp.Tr(Me, 128738053382674326, "Chiudere Microsoft WORD e questa finestra al termine delle modifiche da eseguire su word per far partire l'invio automatico del file")))
                        End If
                    Else
                        ' Word is closed only when the user will not edit the result.
                        ChiudeWord()
                    End If
                End If
            End If
            ' Whatever the print routine left in dttCurDoc is discarded; the table is rebuilt from
            ' scratch with the columns the send step reads.
            dttCurDoc.Clear() : dttCurDoc.Columns.Clear()
            dttCurDoc.Columns.Add("Conto", GetType(Long))
            dttCurDoc.Columns.Add("File", GetType(String))
            dttCurDoc.Columns.Add("tipork", GetType(String))
            dttCurDoc.Columns.Add("anno", GetType(Integer))
            dttCurDoc.Columns.Add("serie", GetType(String))
            dttCurDoc.Columns.Add("numero", GetType(Integer))
            ' DATI PER LE SEND IN PARALLELO
            dttCurDoc.Columns.Add("xx_inviaatipo", GetType(String))
            dttCurDoc.Columns.Add("xx_inviaaemail", GetType(String))

            ' A single row describes the whole generated file: account and path only, document key
            ' columns stay null.
            dttCurDoc.Rows.Add(dttCurDoc.NewRow)
            dttCurDoc.Rows(dttCurDoc.Rows.Count - 1)("Conto") = lContoCf
            dttCurDoc.Rows(dttCurDoc.Rows.Count - 1)("File") = strFileOut
            ' Recipient type and address come from the shared fields strTipoInviaA and strInviaA.
            For Each drCur As DataRow In dttCurDoc.Rows
                drCur("xx_inviaatipo") = strTipoInviaA
                drCur("xx_inviaaemail") = strInviaA
            Next
            dttCurDoc.AcceptChanges()
            If bSend Then
                ' LANCIO MANUALE DELL'EVENTO PER TRACCIARE I MESSAGGI IN INVIA AL SERVER
                ThrowRemoteEvent(New NTSEventArgs("SEND_____: Inizio invio documenti", ""))

                ' The sender is loaded dynamically; on failure its error is raised and the method
                ' returns False without sending.
                If CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BE__SEND", oObj, strErrDll) = False Then
                    If strErrDll <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strErrDll))
                    Return False
                End If

                oSend = CType(oObj, CLE__SEND)
                ' The handler routes the sender's messages through this entity's events; it is
                ' removed after Invia.
                AddHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
                oSend.Init(oApp)

                ' PDF conversion happens only for send type " " or "S" and when bConvPdf is set.
                If (strSendTipo = " " Or strSendTipo = "S") And bConvPdf Then
                    For Each drgeneric As DataRow In dttCurDoc.Rows
                        ' With type " " the account's own send type decides; only accounts set to
                        ' "S" get a PDF.
                        If strSendTipo = " " AndAlso oCldStwo.GetTipoSend(strDittaCorrente, CLN__STD.NTSCInt(drgeneric("conto"))) <> "S" Then
                            Continue For
                        End If

                        strFileCurrentP = CLN__STD.NTSCStr(drgeneric("file")).Trim
                        ' QUI SE SIAMO IN INVIO AUTOMATICO
                        ' E SE L'ESTENSIONE E' DI WORD LO CONVERTIAMO AL VOLO
                        Dim strExtUpper As String = strFileCurrentP.Substring(strFileCurrentP.Length - 4).ToUpper

                        If strExtUpper = ".DOC" Then
                            strFileCurrentP = strFileCurrentP.Substring(0, strFileCurrentP.Length - 4) + ".PDF"
                            DocToPdf(CLN__STD.NTSCStr(drgeneric("file")), strFileCurrentP)
                        ElseIf strExtUpper = "DOCX" Then
                            strFileCurrentP = strFileCurrentP.Substring(0, strFileCurrentP.Length - 5) + ".PDF"
                            DocToPdf(CLN__STD.NTSCStr(drgeneric("file")), strFileCurrentP)
                        ElseIf strExtUpper = ".ODT" Then
                            strFileCurrentP = strFileCurrentP.Substring(0, strFileCurrentP.Length - 4) + ".PDF"
                            OdtToPdf(CLN__STD.NTSCStr(drgeneric("file")), strFileCurrentP)
                        End If
                        ' The row now points to the PDF; other extensions leave the path
                        ' unchanged.
                        drgeneric("file") = strFileCurrentP
                    Next
                End If
                ' When sending with PEC the user name is swapped for strPec as sender, then
                ' restored after Invia and again in Finally.
                If bUsaPec Then
                    oApp.User.Nome = strPec
                End If

                oSend.Invia(strDittaCorrente, strSendTipo, dttCurDoc, strSendOggetto, dttRitorno, bSendRiceviconferma, False, False, strSendErrors, "<html><body></body></html>", "", False, False, "", strPrgParent, bModaleOutlook)
                If bUsaPec Then
                    oApp.User.Nome = strMittenteCorrente
                End If

                RemoveHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
            End If

            ' A copy keeps the sent-file table for the following publication step, independent of
            ' later changes to dttCurDoc.
            dttPubblica = dttCurDoc.Copy

            ' LANCIO MANUALE DELL'EVENTO PER TRACCIARE I MESSAGGI IN INVIA AL SERVER
            ThrowRemoteEvent(New NTSEventArgs("PUBBLICA_:", ""))

            Return True
        Catch ex As Exception
            ' In the non-rethrow path the function returns the default False.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me,, oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me,, oApp.InfoError)))

        Finally
            ' Restores the original sender name even when an exception interrupted the send.
            If bUsaPec Then
                oApp.User.Nome = strMittenteCorrente
            End If
        End Try
    End Function

    '=======================================================================================
    'BNMGLSAR - ASSEGNAZIONE ABBONAMENTI
    '=======================================================================================
    Public Overridable Function GetTipoSostituzioneBnmglsar(ByVal strTextRange As String) As String
        Try
            ' Any range mentioning ar_gif, in any case, is an image substitution ("I"); everything
            ' else uses the base rules.
            If strTextRange.ToLower.IndexOf("ar_gif") > -1 Then
                Return "I"
            Else
                Return MyBase.GetTipoSostituzione(strTextRange)
            End If
        Catch ex As Exception
            ' Unlike the other methods, errors here are always rethrown to the caller.
            Throw New NTSException(CLN__STD.GestError(ex, Me,, oApp.InfoError))
        End Try
    End Function

End Class
