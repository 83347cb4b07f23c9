' Produces one task document from a Word or OpenOffice template and can then send it to the
' recipients stored on the document. TestPreElaboraBnpmdota first checks that the template and
' output extensions suit the installed Word version. GeneraFileBnpmdota then fixes the output
' path, reads the document data, fills the template, builds a recipient table from the data rows
' and passes it to a dynamically loaded sender. Both methods read class fields such as strMod,
' strDoc, lComm, lTask, lProgr and the instid fields, so these must be set before
' GeneraFileBnpmdota is called.
Imports System.data
Imports System.data.OleDb
Imports SytaVan.CLN__STD
Imports System

Partial Public Class CLE__STWO
    Inherits CLE__WORD


#Region "Variabili Entity"

#End Region


#Region "Metodi"

    ''' <summary>
    ''' Returns True when the template/output extension pair can be processed, otherwise raises a
    ''' message and returns False. For example, "lettera.dotx" with Word below version 12 is
    ''' refused, and so is "lettera.dot" with output "out.docx" on a newer Word.
    ''' </summary>
    Public Overridable Function TestPreElaboraBnpmdota(ByVal strTipofile As String, ByVal strModello As String, ByVal strFileOut As String, _
                                                        ByVal bModifWordAfter As Boolean, ByVal dtDatElab As Date) As Boolean

        Try

            ' Word below version 12 cannot handle the OpenXML formats, so any .dotx template or
            ' .docx output is rejected here, whatever the other file is.
            If dWordVersion < 12 Then
                ' The length checks keep Substring from throwing when a name is shorter than the
                ' extension being tested.
                If strModello.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098596597960, _
                                                     "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007.")))
                        Return False
                    End If
                End If
                If strFileOut.Length >= 5 Then
                    If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098611298361, _
                                                     "Impossibile generare file docx se non si ha installato Microsoft Word 2007.")))
                        Return False
                    End If
                End If
            Else
                ' On newer Word only mixed pairs are refused: a .dotx template with .doc output,
                ' or a .dot template with .docx output. Matching pairs and any other extensions
                ' pass.
                If strModello.Length >= 5 And strFileOut.Length >= 4 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And _
                       strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909550918862, _
                                                     "Impossibile impostare un modello dotx e generare file doc.")))
                        Return False
                    End If
                End If
                If strModello.Length >= 4 And strFileOut.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And _
                       strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909572328263, _
                                                     "Impossibile impostare un modello dot e generare file docx.")))
                        Return False
                    End If
                End If
            End If

            Return True

        Catch Err As Exception
            ' When the error is not rethrown, the function ends without a Return and so yields the
            ' Boolean default False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Returns True after generation, and after sending if any recipients qualify. Send errors come
    ''' back through strSendErrors.
    ''' </summary>
    Public Overridable Function GeneraFileBnpmdota(ByVal bConsentiModifiche As Boolean, ByVal bStampa As Boolean, ByVal bSegnala As Boolean, _
                                                   ByVal dtDataComp As Date, ByRef strSendErrors As String) As Boolean

        ' Sets the default result to False for the error path that does not rethrow.
        GeneraFileBnpmdota = Nothing

        Dim bTabcont As Boolean
        Dim strExt As String = ""
        Dim strWhere As String = ""
        Dim tbSqlTab As New DataTable
        Dim tbProprieta As New DataTable
        Dim tbSqlDest As New DataTable
        Dim oBE__Mail As Object = Nothing
        Dim strErrMsg As String = ""
        Dim strUserSender As String = oApp.User.Nome
        Try

            ' The template and output name come from the strMod and strDoc fields, not from
            ' parameters.
            If Not TestPreElaboraBnpmdota("U", strMod, strDoc, bConsentiModifiche, dtDataComp) Then
                Return False
            End If
            GetProprietaDot(strMod, tbProprieta)
            ' Records the processing date in the class field before generation starts.
            dtDotaDataElab = dtDataComp

            strExt = RitornaExtByVers(strMod)

            ' If no dot follows the last backslash, the name has no extension and the one derived
            ' from the template is appended. Otherwise the existing extension is replaced. With
            ' extension ".docx", "C:\v1.0\lettera" becomes "C:\v1.0\lettera.docx", and
            ' "lettera.doc" becomes "lettera.docx".
            If strDoc.LastIndexOf(".") <= strDoc.LastIndexOf("\") Then
                strDoc = strDoc & strExt
            Else
                strDoc = strDoc.Substring(0, strDoc.LastIndexOf(".")) & strExt
            End If

            ' A name with no drive colon and no UNC "\\" prefix counts as relative and is placed
            ' under oApp.OfficeDir.
            If strDoc <> "" And InStr(strDoc, ":") = 0 And InStr(strDoc, "\\") = 0 Then
                strDoc = oApp.OfficeDir & "\" & strDoc
            End If

            ' The filter is built by string concatenation. Only the company code is quoted through
            ' CStrSQL; the numeric identifiers are inserted as they are.
            strWhere = " commess.codditt = " & CStrSQL(strDittaCorrente) & " And co_comme = " & lComm & " And tsk_taskid = " & lTask & " And doc_progr = " & lProgr
            strWhere = strWhere & " And tttasks.instid = " & lInstidTTTasks & " And ttprevent.instid = " & lInstidTTprevent & " And ttdocumtas.instid = " & lInstidTTDocumtas

            ' The extra ttcampispw filter is added only when this call reports bTabcont as True.
            If Not oCldStwo.RiempiTTCampispw(strDittaCorrente, lInstidTTValtask, lComm, lTask, lProgr, lInstidTTCampispw, bTabcont) Then Return False
            If bTabcont Then
                strWhere = strWhere & " And ttcampispw.instid = " & lInstidTTCampispw
            End If

            ' The query receives the field bGestTabcont, not the local bTabcont set just above.
            If Not oCldStwo.GetDataBnpmdota(strWhere, bGestTabcont, tbSqlTab) Then Return False

            ' With no data rows there is nothing to merge or send, so the method stops here.
            If tbSqlTab.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491681434656014, _
                                             "Nessuna riga da stampare per il documento selezionato.")))
                Return False
            End If

            ' An .OTT template, or a .DOTX template when the DOTX_No_Word setting converts to a
            ' nonzero number, is merged through OpenOffice. Every other template goes through
            ' Word.
            If strMod.Substring(strMod.Length - 4).ToUpper = ".OTT" _
                Or (strMod.Substring(strMod.Length - 5).ToUpper = ".DOTX" And _
            NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then
                StampaOpenoffice(tbSqlTab, strMod, strDoc, "doc_progr", True, True, bConsentiModifiche, "doc_progr", tbSqlDest)

            Else
                ' If Word cannot be opened nothing is merged, but execution still continues to
                ' build and send the recipient table.
                If ApreWord() Then
                    StampaWord(tbSqlTab, strMod, strDoc, "doc_progr", True, True, bConsentiModifiche, "doc_progr", tbSqlDest)

                    ' When edits are allowed, Word is left open and the user is told to close it
                    ' first. Otherwise Word is closed straight after the merge.
                    If bConsentiModifiche Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053413477247, _
                                                                             "Per poter procedere alla stampa e/o spedizione del documento, " & _
                                                                                     "effettuare le modifiche necessarie, poi chiudere Microsoft WORD e questo messaggio.")))
                    Else
                        ChiudeWord()
                    End If

                    If bStampa Then StampaSuStampanteWord(strDoc)

                End If
            End If

            ' tbSqlDest comes back from the merge call. Its rows are discarded and four columns
            ' are appended. The object arrays below supply four leading values before the new
            ' ones, so the table must already have four columns in that order.
            tbSqlDest.Rows.Clear()
            tbSqlDest.AcceptChanges()

            tbSqlDest.Columns.Add("strEmail", GetType(System.String))
            tbSqlDest.Columns.Add("strFax", GetType(System.String))
            tbSqlDest.Columns.Add("strUsaem", GetType(System.String))
            tbSqlDest.Columns.Add("strDescr", GetType(System.String))
            tbSqlDest.AcceptChanges()

            Dim dr As DataRow
            Dim bRecord As Boolean = False
            ' Each data row has seven recipient slots: three main recipients using the og_*_2 to
            ' _4 fields and four copy recipients using _5 to _8. A slot is skipped when its code
            ' is 0 or its flag is "A". Flag "S" fills the e-mail and leaves the fax empty; any
            ' other flag fills the fax instead.
            For Each dr In tbSqlTab.Rows
                If NTSCInt(dr("doc_coddest1")) <> 0 And NTSCStr(dr("doc_usaem1")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_coddest1")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usaem1")) = "S", NTSCStr(dr("og_email_2")), ""), _
                    IIf(NTSCStr(dr("doc_usaem1")) <> "S", NTSCStr(dr("og_fax_2")), ""), _
                    NTSCStr(dr("doc_usaem1")), "Destinatario 1: " & vbCrLf & NTSCStr(dr("tb_descont_2")) & " " & NTSCStr(dr("tb_descont2_2"))})
                    bRecord = True
                End If

                If NTSCInt(dr("doc_coddest2")) <> 0 And NTSCStr(dr("doc_usaem2")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_coddest2")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usaem2")) = "S", NTSCStr(dr("og_email_3")), ""), _
                    IIf(NTSCStr(dr("doc_usaem2")) <> "S", NTSCStr(dr("og_fax_3")), ""), _
                    NTSCStr(dr("doc_usaem2")), "Destinatario 2: " & vbCrLf & NTSCStr(dr("tb_descont_3")) & " " & NTSCStr(dr("tb_descont2_3"))})
                    bRecord = True
                End If

                If NTSCInt(dr("doc_coddest3")) <> 0 And NTSCStr(dr("doc_usaem3")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_coddest3")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usaem3")) = "S", NTSCStr(dr("og_email_4")), ""), _
                    IIf(NTSCStr(dr("doc_usaem3")) <> "S", NTSCStr(dr("og_fax_4")), ""), _
                    NTSCStr(dr("doc_usaem3")), "Destinatario 3: " & vbCrLf & NTSCStr(dr("tb_descont_4")) & " " & NTSCStr(dr("tb_descont2_4"))})
                    bRecord = True
                End If

                If NTSCInt(dr("doc_codcc1")) <> 0 And NTSCStr(dr("doc_usacc1")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_codcc1")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usacc1")) = "S", NTSCStr(dr("og_email_5")), ""), _
                    IIf(NTSCStr(dr("doc_usacc1")) <> "S", NTSCStr(dr("og_fax_5")), ""), _
                    NTSCStr(dr("doc_usacc1")), "Destinatario per conoscenza 1: " & vbCrLf & NTSCStr(dr("tb_descont_5")) & " " & NTSCStr(dr("tb_descont2_5"))})
                    bRecord = True
                End If

                If NTSCInt(dr("doc_codcc2")) <> 0 And NTSCStr(dr("doc_usacc2")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_codcc2")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usacc2")) = "S", NTSCStr(dr("og_email_6")), ""), _
                    IIf(NTSCStr(dr("doc_usacc2")) <> "S", NTSCStr(dr("og_fax_6")), ""), _
                    NTSCStr(dr("doc_usacc2")), "Destinatario per conoscenza 2: " & vbCrLf & NTSCStr(dr("tb_descont_6")) & " " & NTSCStr(dr("tb_descont2_6"))})
                    bRecord = True
                End If

                If NTSCInt(dr("doc_codcc3")) <> 0 And NTSCStr(dr("doc_usacc3")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_codcc3")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usacc3")) = "S", NTSCStr(dr("og_email_7")), ""), _
                    IIf(NTSCStr(dr("doc_usacc3")) <> "S", NTSCStr(dr("og_fax_7")), ""), _
                    NTSCStr(dr("doc_usacc3")), "Destinatario per conoscenza 3: " & vbCrLf & NTSCStr(dr("tb_descont_7")) & " " & NTSCStr(dr("tb_descont2_7"))})
                    bRecord = True
                End If

                If NTSCInt(dr("doc_codcc4")) <> 0 And NTSCStr(dr("doc_usacc4")) <> "A" Then
                    tbSqlDest.Rows.Add(New Object() {NTSCInt(dr("doc_codcc4")), strDoc, 0, 0, _
                    IIf(NTSCStr(dr("doc_usacc4")) = "S", NTSCStr(dr("og_email_8")), ""), _
                    IIf(NTSCStr(dr("doc_usacc4")) <> "S", NTSCStr(dr("og_fax_8")), ""), _
                    NTSCStr(dr("doc_usacc4")), "Destinatario per conoscenza 4: " & vbCrLf & NTSCStr(dr("tb_descont_8")) & " " & NTSCStr(dr("tb_descont2_8"))})
                    bRecord = True
                End If

            Next

            ' The sender is loaded only when at least one slot produced a row.
            If bRecord Then
                tbSqlDest.AcceptChanges()

                ThrowRemoteEvent(New NTSEventArgs("SEND_____: Inizio invio documenti", "")) 'msg di debug
                ' The sending component is created at runtime from the BE__STWO library. If this
                ' fails, its error text is raised and the method returns False.
                If Not NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", _
                                      "BE__SEND", oBE__Mail, strErrMsg, , , ) Then
                    If strErrMsg <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strErrMsg))
                    Return False
                End If
                oSend = CType(oBE__Mail, CLE__SEND)

                ' Events from the sender are passed on through this entity while Invia runs, then
                ' unhooked afterwards.
                AddHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity

                oSend.Init(oApp)

                ' With bUsaPec set, the current user name is temporarily replaced by strPec so the
                ' send goes out under that identity.
                If bUsaPec Then oApp.User.Nome = strPec

                ' The subject is taken from doc_oggetto of the first data row only, and the body
                ' is an empty HTML page.
                oSend.Invia(strDittaCorrente, " ", _
                            tbSqlDest, NTSCStr(tbSqlTab.Rows(0)("doc_oggetto")), tbProprieta, False, False, False, _
                            strSendErrors, "<html><body></body></html>", , , , , strPrgParent)

                ' The user name is restored here after a normal send. The Finally block restores
                ' it again if an exception occurs.
                If bUsaPec Then oApp.User.Nome = strUserSender

                RemoveHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
            End If

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        Finally
            If bUsaPec Then oApp.User.Nome = strUserSender
        End Try
    End Function

#End Region

End Class
