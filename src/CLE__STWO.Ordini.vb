' Generates documents by merging data rows into a Word or OpenOffice/LibreOffice template, then
' optionally converts them to PDF and sends them. GeneraFileBnorconf checks the request,
' normalises the output path and loads the source rows. It then picks grouping and account columns
' from strPrgParent and lets StampaOpenoffice or StampaWord fill dttDatiElabComplessivo with one
' row per produced file, each pointing back to a source row through Riga. Document keys and
' recipient data are then copied into that table, which goes to the send component when requested
' and is published through dttPubblica. GetTipoSostituzioneBnorconf classifies a template field by
' its text.
Option Strict Off
Imports Microsoft.Office.Interop.Word

Partial Public Class CLE__STWO
    Inherits CLE__WORD

    ''' <summary>
    ''' Returns False when the pre-check fails, when no data is loaded or when the send component
    ''' cannot be created, and True once the result is published. When an exception is reported
    ''' through an event instead of rethrown, the function ends without a Return and so yields
    ''' False.
    ''' </summary>
    Public Overridable Function GeneraFileBnorconf(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String, ByVal bSend As Boolean, ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, ByVal bSendAgente As Boolean, ByRef strSendErrors As String, ByVal bModaleOutlook As Boolean, ByVal bConvPdf As Boolean) As Boolean

        Dim dttDatiDaElaborare As New DataTable
        Dim dttDatiElabComplessivo As New DataTable
        Dim n As Integer = 0
        Dim dttSend As New DataTable
        Dim strFiltroRigheElaborare As String = ""
        Dim strTipoFileDaProdurre As String = ""
        Dim bOrgOk As Boolean = False
        Dim oSendObj As Object = Nothing
        Dim strErr As String = ""
        Dim strColContoDocx As String = ""
        Dim NomeFileTmp As String = ""
        ' Saved so the user name can be restored after it is temporarily replaced by the PEC
        ' sender during sending, including from the Finally block.
        Dim strUserName As String = oApp.User.Nome

        Try
            Dim vRet As Object = Nothing
            ' The array follows the parameter order, so the ByRef values at positions 2 and 10 can
            ' be read back when a custom class handles the call.
            Dim Args As New ArrayList(New Object() {strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab, bSend, strSendTipo, strSendOggetto, bSendRiceviconferma, bSendAgente, strSendErrors, bModaleOutlook, bConvPdf})
            ' When a custom implementation handles the call, its result replaces the entire
            ' standard path below.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), Args, vRet) Then
                strFileOut = CLN__STD.NTSCStr(Args(2))
                strSendErrors = CLN__STD.NTSCStr(Args(10))
                Return CBool(vRet)
            End If


            If Not TestPreElaboraBnorconf(strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab) Then
                Return False
            End If

            ' The setting section is "BS" plus strPrgParent without its first two characters, so
            ' "BNORCONF" reads section "BSORCONF"; 20 is used when the setting is missing.
            nAltezzaGif = CLN__STD.NTSCInt(oCldStwo.GetSettingBus("BS" & strPrgParent.Substring(2), "OPZIONI", ".", "AltezzaGif", "20", " ", "20"))

            Me.dtStowDataElab = CLN__STD.NTSCDate(strDtElab)

            strTipoFileDaProdurre = RitornaExtByVers(strModello)

            ' For "U" the extension always comes from the template. "C:\out\conf.txt" becomes
            ' "C:\out\conf" plus that extension, while "C:\dir.v\conf" has its last dot before the
            ' last backslash, so the extension is appended. With no dot and no backslash, both
            ' indexes are -1 and the extension is also appended.
            If strTipofile = "U" Then
                If strFileOut.LastIndexOf(".") <= strFileOut.LastIndexOf("\") Then
                    strFileOut = strFileOut & strTipoFileDaProdurre
                Else
                    strFileOut = strFileOut.Substring(0, strFileOut.LastIndexOf(".")) & strTipoFileDaProdurre
                End If
            End If

            ' A non-empty name with no drive colon and no leading UNC "\\" is treated as relative
            ' and placed under oApp.OfficeDir.
            If Not strFileOut = "" And InStr(strFileOut, ":", CompareMethod.Binary) = 0 And InStr(strFileOut, "\\", CompareMethod.Binary) = 0 Then
                strFileOut = oApp.OfficeDir & "\" & strFileOut
            End If

            dttDatiDaElaborare = RitornaDatiDaElaborare_Bnorconf(True)

            If dttDatiDaElaborare Is Nothing Then
                Return False
            End If

            Dim bModStd As Boolean

            ' Only type "U" is printed as a standard template.
            If strTipofile = "U" Then
                bModStd = True
            Else
                bModStd = False
            End If

            ' The pipe-separated columns decide which source rows end up in the same document. The
            ' program-specific checks below run after this default, so a later match overrides it.
            ' strColContoDocx names the account column passed to the printing step.
            If bckCliForn Then
                strFiltroRigheElaborare = "td_conto|td_serie"
            Else
                strFiltroRigheElaborare = "td_serie|td_numord"
            End If

            If strPrgParent = "BNORSCHO" Then
                strFiltroRigheElaborare = "td_conto|mo_codart"
            End If

            If strPrgParent = "BNCSGSCO" Then
                strFiltroRigheElaborare = "nnc_numcontr"
                strColContoDocx = "nnc_conto"
            Else
                strColContoDocx = "td_conto"
            End If
            Dim TableCont As Integer
            If strPrgParent = "BNPABOLL" Then
                strFiltroRigheElaborare = "codditt|tm_conto|tm_tipork|tm_anno|tm_serie|tm_numdoc"
                strColContoDocx = "tm_conto"
            End If

            If strPrgParent = "BNPASTSS" Then
                strFiltroRigheElaborare = "an_conto"
                strColContoDocx = "an_conto"
            End If

            If strPrgParent = "BNCVGESC" Then
                strFiltroRigheElaborare = "codditt|cv_idprev"
                strColContoDocx = "cv_codlead"
            End If

            ' The OpenOffice path runs for .OTT templates, and also for .DOTX unless the
            ' DOTX_No_Word setting is 0. Its default is -1, so a .DOTX normally goes through this
            ' branch rather than Word.
            If strModello.Substring(strModello.Length - 4).ToUpper = ".OTT" Or (strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" And CLN__STD.NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then

                StampaOpenoffice(dttDatiDaElaborare, strModello, strFileOut, strFiltroRigheElaborare, bModStd, True, bModifWordAfter, strColContoDocx, dttDatiElabComplessivo)

                ' Each output row gets its account from the source row at index Riga. The source
                ' column depends on the calling program: td_conto, td_codlead or tm_conto.
                If strPrgParent = "BNORGSOR" Then
                    If Not dttDatiElabComplessivo Is Nothing And Not dttDatiDaElaborare Is Nothing Then
                        If dttDatiDaElaborare.Rows.Count > 0 Then
                            For TableCont = 0 To (dttDatiElabComplessivo.Rows.Count - 1)
                                dttDatiElabComplessivo.Rows(TableCont)("Conto") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("td_conto")
                            Next
                        End If
                    End If
                Else
                    If strPrgParent = "BNCRGSOF" Then
                        If Not dttDatiElabComplessivo Is Nothing And Not dttDatiDaElaborare Is Nothing Then
                            ' For BNCRGSOF this flag is later passed to GetTipoSend and to
                            ' oSend.Invia, so that accounts are resolved as leads.
                            bOrgOk = True
                            If dttDatiDaElaborare.Rows.Count > 0 Then
                                For TableCont = 0 To (dttDatiElabComplessivo.Rows.Count - 1)
                                    ' Riga is the index of the document's first source row. The loop after the
                                    ' printing step uses it to find the output row for each source record.
                                    dttDatiElabComplessivo.Rows(TableCont)("Conto") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("td_codlead")
                                Next
                            End If
                        End If
                    Else
                        If strPrgParent = "BNPABOLL" Then
                            If Not dttDatiElabComplessivo Is Nothing And Not dttDatiDaElaborare Is Nothing Then
                                If dttDatiDaElaborare.Rows.Count > 0 Then
                                    For TableCont = 0 To (dttDatiElabComplessivo.Rows.Count - 1)
                                        dttDatiElabComplessivo.Rows(TableCont)("Conto") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("tm_conto")
                                    Next
                                End If
                            End If
                        End If

                    End If
                End If
                ' When the user edits the file after creation and sending is on, the message asks
                ' them to close the editor and this window first. The text names Word only for
                ' .DOTX templates.
                If bModifWordAfter Then
                    If bSend Then
                        If strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588732081897276, "Chiudere Word e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
                        Else
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588732067171371, "Chiudere Openoffice/Libreoffice e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
                        End If
                    End If
                End If
                '*** PARTE RELATIVA A WORD
            Else


                ' If Word cannot be opened, nothing is printed and execution continues with an
                ' empty result table.
                If ApreWord() Then

                    StampaWord(dttDatiDaElaborare, strModello, strFileOut, strFiltroRigheElaborare, bModStd, True, bModifWordAfter, strColContoDocx, dttDatiElabComplessivo)

                    If strPrgParent = "BNORGSOR" Then
                        If Not dttDatiElabComplessivo Is Nothing And Not dttDatiDaElaborare Is Nothing Then
                            If dttDatiDaElaborare.Rows.Count > 0 Then
                                For TableCont = 0 To (dttDatiElabComplessivo.Rows.Count - 1)
                                    dttDatiElabComplessivo.Rows(TableCont)("Conto") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("td_conto")
                                    ' With bDaReferente the organisation code is copied as well,
                                    ' so sending can address a contact within the account.
                                    If bDaReferente Then
                                        dttDatiElabComplessivo.Rows(TableCont)("Organig") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("td_organig")
                                    End If
                                Next
                            End If
                        End If
                    Else
                        If strPrgParent = "BNCRGSOF" Then
                            If Not dttDatiElabComplessivo Is Nothing And Not dttDatiDaElaborare Is Nothing Then
                                bOrgOk = True
                                If dttDatiDaElaborare.Rows.Count > 0 Then
                                    For TableCont = 0 To (dttDatiElabComplessivo.Rows.Count - 1)
                                        dttDatiElabComplessivo.Rows(TableCont)("Conto") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("td_codlead")
                                        If bDaReferente Then
                                            dttDatiElabComplessivo.Rows(TableCont)("Organig") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("td_organig")
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            If strPrgParent = "BNPABOLL" Then
                                If Not dttDatiElabComplessivo Is Nothing And Not dttDatiDaElaborare Is Nothing Then
                                    If dttDatiDaElaborare.Rows.Count > 0 Then
                                        For TableCont = 0 To (dttDatiElabComplessivo.Rows.Count - 1)
                                            dttDatiElabComplessivo.Rows(TableCont)("Conto") = dttDatiDaElaborare.Rows(CLN__STD.NTSCInt(dttDatiElabComplessivo.Rows(TableCont)("Riga")))("tm_conto")
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Word stays open when the user is going to edit the document, and is closed
                    ' otherwise.
                    If bModifWordAfter Then
                        If bSend Then
                            ThrowRemoteEvent(New NTSEventArgs("MSG_EXCLAMATION", oApp.Tr(Me, 128738053413477246, "Chiudere Microsoft WORD e questa finestra al termine delle modifiche da eseguire su word per far partire l'invio automatico del file")))
                        End If
                    Else
                        ChiudeWord()
                    End If

                End If

            End If
            ' These columns are added after printing and filled per source row below. Columns
            ' added without a type default to String.
            dttDatiElabComplessivo.Columns.Add("xx_tipork")
            dttDatiElabComplessivo.Columns.Add("xx_serie")
            dttDatiElabComplessivo.Columns.Add("xx_anno")
            dttDatiElabComplessivo.Columns.Add("xx_numero")
            dttDatiElabComplessivo.Columns.Add("xx_contr")

            dttDatiElabComplessivo.Columns.Add("xx_inviaatipo", GetType(String))
            dttDatiElabComplessivo.Columns.Add("xx_inviaaemail", GetType(String))
            If strPrgParent = "BNCRGSOF" Then

                dttDatiElabComplessivo.Columns.Add("xx_vers")

            End If
            ' Only the first output row whose Riga equals n receives the keys. Source rows merged
            ' into another document's output row have no matching row and are skipped. Riga is
            ' compared as text in the filter.
            For n = 0 To dttDatiDaElaborare.Rows.Count - 1
                Dim drr() As DataRow = dttDatiElabComplessivo.Select("Riga = '" & n & "'")
                If drr.Length <> 0 Then
                    drr(0)("xx_inviaatipo") = strTipoInviaA
                    drr(0)("xx_inviaaemail") = strInviaA
                    ' BNPASTSS rows get only the recipient fields and BNCVGESC rows leave the keys
                    ' empty. BNCSGSCO marks the type with "§" and stores the contract number.
                    If Not strPrgParent = "BNPASTSS" Then
                        Select Case strPrgParent
                            Case "BNPABOLL"
                                drr(0)("xx_tipork") = dttDatiDaElaborare.Rows(n)("tm_tipork")
                                drr(0)("xx_serie") = dttDatiDaElaborare.Rows(n)("tm_serie")
                                drr(0)("xx_anno") = dttDatiDaElaborare.Rows(n)("tm_anno")
                                drr(0)("xx_numero") = dttDatiDaElaborare.Rows(n)("tm_numdoc")
                            Case "BNCSGSCO"
                                drr(0)("xx_tipork") = "§"
                                drr(0)("xx_numero") = dttDatiDaElaborare.Rows(n)("nnc_numcontr")
                            Case "BNCVGESC"

                            Case Else
                                drr(0)("xx_tipork") = dttDatiDaElaborare.Rows(n)("td_tipork")
                                drr(0)("xx_serie") = dttDatiDaElaborare.Rows(n)("td_serie")
                                drr(0)("xx_anno") = dttDatiDaElaborare.Rows(n)("td_anno")
                                drr(0)("xx_numero") = dttDatiDaElaborare.Rows(n)("td_numord")
                        End Select
                        If strPrgParent = "BNCRGSOF" Then
                            drr(0)("xx_vers") = dttDatiDaElaborare.Rows(n)("td_vers")
                        End If
                    End If
                End If
            Next


            If bSend Then
                ThrowRemoteEvent(New NTSEventArgs("SEND_____: Inizio invio documenti", ""))

                ' The send component is loaded at run time. If that fails, the documents already
                ' produced are kept, any error text is raised as an event, and the function
                ' returns False.
                If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BE__SEND", oSendObj, strErr, False, "", "") Then
                    If strErr <> "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", strErr))
                    End If
                    Return False
                End If

                Me.oSend = DirectCast(oSendObj, CLE__SEND)

                ' The handler is attached before Init so that messages from the send component
                ' reach this object's listeners. It is removed again after Invia.
                AddHandler Me.oSend.RemoteEvent, AddressOf GestisciEventiEntity
                Me.oSend.Init(oApp, Nothing, Nothing, "", False, "", "")

                If (strSendTipo = " " Or strSendTipo = "S") And bConvPdf Then 'dato che l'invio PEC e semi-automatico, se il file non sarà necessariamente un .PDF, lo rende tale prima della chiamata
                    For Each dr As DataRow In dttDatiElabComplessivo.Rows
                        ' With " " the send type is decided per recipient (a lead for BNCRGSOF). Only
                        ' recipients whose type is "S" get a PDF, and the others keep their original file.
                        If strSendTipo = " " Then
                            If oCldStwo.GetTipoSend(strDittaCorrente, CLN__STD.NTSCInt(dr.Item("conto")), bOrgOk) = "S" Then
                            Else
                                Continue For
                            End If
                        End If
                        NomeFileTmp = CLN__STD.NTSCStr(dr.Item("file")).Trim
                        ' The switch uses the last four characters, so "DOCX" without the dot
                        ' matches ".docx". For example, "C:\a\x.docx" becomes "C:\a\x.PDF". Any
                        ' other extension keeps its name, but the trimmed name is still written
                        ' back into the row.
                        Select Case NomeFileTmp.Substring(NomeFileTmp.Length - 4).ToUpper
                            Case ".DOC"
                                NomeFileTmp = NomeFileTmp.Substring(0, NomeFileTmp.Length - 4) + ".PDF"
                                DocToPdf(CLN__STD.NTSCStr(dr.Item("file")), NomeFileTmp)
                            Case "DOCX"
                                NomeFileTmp = NomeFileTmp.Substring(0, NomeFileTmp.Length - 5) + ".PDF"
                                DocToPdf(CLN__STD.NTSCStr(dr.Item("file")), NomeFileTmp)
                            Case ".ODT"
                                NomeFileTmp = NomeFileTmp.Substring(0, NomeFileTmp.Length - 4) + ".PDF"
                                OdtToPdf(CLN__STD.NTSCStr(dr.Item("file")), NomeFileTmp)
                        End Select
                        dr.Item("file") = NomeFileTmp
                    Next
                End If

                ' With PEC the sender name is swapped in only for the duration of Invia. The
                ' Finally block restores it again if Invia throws.
                If bUsaPec Then oApp.User.Nome = strPec
                ' dttSend is passed empty, and any send errors come back through strSendErrors.
                oSend.Invia(strDittaCorrente, strSendTipo, dttDatiElabComplessivo, strSendOggetto, dttSend, bSendRiceviconferma, bSendAgente, bOrgOk, strSendErrors, "<html><body></body></html>", "", False, False, "", strPrgParent, bModaleOutlook)
                If bUsaPec Then oApp.User.Nome = strUserName

                RemoveHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity

            End If

            ' The published copy drops the xx_ prefix from the key columns, while xx_contr and the
            ' recipient columns keep theirs. The "PUBBLICA_:" event that follows tells listeners
            ' the table is ready.
            Me.dttPubblica = dttDatiElabComplessivo.Copy

            Me.dttPubblica.Columns("xx_tipork").ColumnName = "tipork"
            Me.dttPubblica.Columns("xx_serie").ColumnName = "serie"
            Me.dttPubblica.Columns("xx_anno").ColumnName = "anno"
            Me.dttPubblica.Columns("xx_numero").ColumnName = "numero"

            If Me.dttPubblica.Columns.Contains("xx_vers") Then

                Me.dttPubblica.Columns("xx_vers").ColumnName = "td_vers"

            End If

            ThrowRemoteEvent(New NTSEventArgs("PUBBLICA_:", ""))

            Return True

        Catch ex As Exception

            ' GestErrorCallThrow decides whether the error is rethrown to the caller or only
            ' reported through an event.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        Finally

            If bUsaPec Then oApp.User.Nome = strUserName

        End Try

    End Function

    ''' <summary>
    ''' Matching is case-insensitive and by substring, and image fields are checked first. "ar_gif"
    ''' yields "I", and the path-file fields yield "D". A name such as "td_pathfile10" also matches
    ''' "td_pathfile1". Every other field is classified by the base class.
    ''' </summary>
    Public Overridable Function GetTipoSostituzioneBnorconf(ByVal strTextRange As String) As String

        Try
            If strTextRange.ToLower.IndexOf("ar_gif") > -1 Then
                Return "I"
            End If

            If strTextRange.ToLower.IndexOf("mo_pathfile") > -1 Or strTextRange.ToLower.IndexOf("td_pathfile1") > -1 Or strTextRange.ToLower.IndexOf("td_pathfile2") > -1 Or strTextRange.ToLower.IndexOf("td_pathfilefin") > -1 Then
                Return "D"
            End If

            Return MyBase.GetTipoSostituzione(strTextRange)

        Catch ex As Exception

            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))

        End Try

    End Function

End Class
