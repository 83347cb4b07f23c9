' Generates reminder documents from a set of account rows, either as Word/OpenOffice files or
' through another output type, and can then convert and send the files. The first overload
' forwards to the second with an empty role. Both overloads first offer the call to a custom
' override through CheckInvokeCustomFunction and, if one handles it, copy its ByRef outputs back
' from the parameter list. The second overload runs a fixed sequence: validate, store settings in
' class fields and reset running totals, fetch the rows, optionally increment the reminder
' counter, render, optionally send, and publish the resulting table in dttPubblica.
Imports System.Reflection
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Linq
Imports SytaVan.CLE__WORD
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.VisualBasic
Imports System.Math

Partial Public Class CLE__STWO
	Inherits CLE__WORD

	' --> valute

	Public Overridable Function GeneraFileBncgstsc(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, ByVal nTipoModello As Integer, ByVal bModifWordAfter As Boolean _
											   , ByVal strDtElab As String, ByVal bCalcInt As Boolean, ByVal strDataCalc As String, ByVal bSolosollecito As Boolean, ByVal nSolosollec As Integer _
											   , ByVal bIncrSollec As Boolean, ByVal bApplicaint As Boolean, ByVal dPerc As Decimal, ByVal bProtCostante As Boolean _
											   , ByVal strProtCost As String, ByVal nProtProg As Integer, ByVal StrProt As String, ByVal bSend As Boolean _
											   , ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, ByVal bSendAgente As Boolean _
											   , ByRef strSendErrors As String, ByVal bModaleOutlook As Boolean, ByVal bConvPdf As Boolean) As Boolean
		Try
			Dim oParams As New ArrayList(New Object() {strTipofile, strModello, strFileOut, nTipoModello, bModifWordAfter _
													  , strDtElab, bCalcInt, strDataCalc, bSolosollecito, nSolosollec _
													  , bIncrSollec, bApplicaint, dPerc, bProtCostante, strProtCost _
													  , nProtProg, StrProt, bSend, strSendTipo, strSendOggetto _
													  , bSendRiceviconferma, bSendAgente, strSendErrors, bModaleOutlook, bConvPdf})
			Dim oRetCustom As Object = Nothing
			' When a custom override handles the call, positions 2 and 22 of oParams hold its
			' values for strFileOut and strSendErrors, so they are copied back into the ByRef
			' arguments before its result is returned.
			If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod(), oParams, oRetCustom) = True Then
				strFileOut = NTSCStr(oParams(2))
				strSendErrors = NTSCStr(oParams(22))
				Return CBool(oRetCustom)
			End If
			Return GeneraFileBncgstsc(strTipofile, strModello, strFileOut, nTipoModello, bModifWordAfter, strDtElab, bCalcInt, strDataCalc, bSolosollecito, nSolosollec, bIncrSollec, bApplicaint, dPerc, bProtCostante, strProtCost, nProtProg, StrProt, bSend, strSendTipo, strSendOggetto, bSendRiceviconferma, bSendAgente, strSendErrors, bModaleOutlook, bConvPdf, "")
		Catch ex As Exception
			' GestErrorCallThrow decides whether the error is rethrown as NTSException or raised
			' as a remote event; in the second case the function ends without a Return and yields
			' False.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
			End If
		End Try
	End Function

	Public Overridable Function GeneraFileBncgstsc(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, ByVal nTipoModello As Integer, ByVal bModifWordAfter As Boolean _
											   , ByVal strDtElab As String, ByVal bCalcInt As Boolean, ByVal strDataCalc As String, ByVal bSolosollecito As Boolean, ByVal nSolosollec As Integer _
											   , ByVal bIncrSollec As Boolean, ByVal bApplicaint As Boolean, ByVal dPerc As Decimal, ByVal bProtCostante As Boolean _
											   , ByVal strProtCost As String, ByVal nProtProg As Integer, ByVal StrProt As String, ByVal bSend As Boolean _
											   , ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, ByVal bSendAgente As Boolean _
											   , ByRef strSendErrors As String, ByVal bModaleOutlook As Boolean, ByVal bConvPdf As Boolean, ByVal strRuolo As String) As Boolean
		Dim dttDatiElab As New DataTable
		Dim dttDatiElab2 As New DataTable
		Dim dttTemp As New DataTable
		Dim oSendTmp As Object = Nothing
		Dim strErr As String = ""
		Dim strExt As String = ""
		Dim strFileSpe As String = ""
		' Saved so the user name can be restored after a PEC send temporarily replaces it,
		' including from the Finally block.
		Dim strNomeUtente As String = oApp.User.Nome
		Try
			Dim oParams As New ArrayList(New Object() {strTipofile, strModello, strFileOut, nTipoModello, bModifWordAfter _
													  , strDtElab, bCalcInt, strDataCalc, bSolosollecito, nSolosollec _
													  , bIncrSollec, bApplicaint, dPerc, bProtCostante, strProtCost _
													  , nProtProg, StrProt, bSend, strSendTipo, strSendOggetto _
													  , bSendRiceviconferma, bSendAgente, strSendErrors, bModaleOutlook, bConvPdf, strRuolo})
			Dim oRetCustom As Object = Nothing
			If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod(), oParams, oRetCustom) = True Then
				strFileOut = NTSCStr(oParams(2))
				strSendErrors = NTSCStr(oParams(22))
				Return CBool(oRetCustom)
			End If

			' If the pre-check rejects the parameters, nothing is rendered, counted or sent.
			If TestPreElaboraBncgstsc(strTipofile, strModello, strFileOut, nTipoModello, bModifWordAfter, strDtElab, bCalcInt, strDataCalc _
				, bSolosollecito, nSolosollec, bIncrSollec, bApplicaint, dPerc, bProtCostante, strProtCost, nProtProg, StrProt) = False Then
				Return False
			End If

			' Protocol, interest and date settings are copied into class fields before the data is
			' fetched and the documents are rendered.
			strStswProtCost = strProtCost
			lStswProtProg = nProtProg
			strStswProtStr = StrProt
			bStswProtCostante = bProtCostante
			dStswPercInt = dPerc
			dtStswDataCalc = NTSCDate(strDataCalc)
			dtStswDataElab = NTSCDate(strDtElab)
			bCalcolaInteressi = bCalcInt

			' Counters and running totals are reset on each call so values from an earlier run on
			' the same instance do not carry over.
			lProg = -1
			nDocOld = -1
			dInteressi = 0
			dTotale = 0
			dTotaleInt = 0
			dTotaleIns = 0

			dInteressiVal = 0
			dTotaleVal = 0
			dTotaleIntVal = 0
			dSpeinsoVal = 0
			dTotaleInsVal = 0

			dTotaleRate = 0
			dTotaleRateVal = 0

			If strTipofile = "U" Then 'Word
				strExt = RitornaExtByVers(strModello)
				' Forces the model's extension onto the output name: with RitornaExtByVers
				' returning ".docx", "C:\out\lett" becomes "C:\out\lett.docx", and
				' "C:\out\lett.txt" becomes "C:\out\lett.docx"; a dot only in a folder name, as in
				' "C:\a.b\lett", counts as no extension.
				If strFileOut.LastIndexOf(".") <= strFileOut.LastIndexOf("\") Then
					strFileOut &= strExt
				Else
					strFileOut = strFileOut.Substring(0, strFileOut.LastIndexOf(".")) & strExt
				End If
				' A name with no drive colon and no UNC "\\" is treated as relative and placed
				' under oApp.OfficeDir.
				If strFileOut <> "" And InStr(strFileOut, ":") = 0 And InStr(strFileOut, "\\") = 0 Then strFileOut = oApp.OfficeDir & "\" & strFileOut
			End If

			dttDatiElab = Me.RitornaDatiDaElaborare_Bncgstsc(True, bSolosollecito, nSolosollec)
			If dttDatiElab Is Nothing Then Return False

			If bIncrSollec = True Then
				' The reminder number is passed only when the run is limited to one reminder
				' level; otherwise -1 is passed.
				oCldStwo.BncgstscIncrementaSollecito(strDittaCorrente, strQuery, NTSCInt(IIf(bSolosollecito = True, nSolosollec, -1)))
			End If

			If strTipofile = "U" Then 'Word
				strNomeFileParams = Nothing
				' ".OTT" models, and ".DOTX" models when the DOTX_No_Word setting is nonzero, go
				' through OpenOffice; every other model goes through Word.
				If strModello.Substring(strModello.Length - 4).ToUpper() = ".OTT" Or (strModello.Substring(strModello.Length - 5).ToUpper() = ".DOTX" And
					NTSCInt(Me.oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then
					Me.StampaOpenoffice(dttDatiElab, strModello, strFileOut, "sc_conto", True, True, bModifWordAfter, "sc_conto", dttDatiElab2)
					' When the user is to edit the document before sending, the message asks them
					' to close the editor and this window so the automatic send can start.
					If bModifWordAfter Then
						If bSend Then
							If strModello.Substring(strModello.Length - 5).ToUpper() = ".DOTX" Then
								ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588732870337223, "Chiudere Word e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
							Else
								ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588732855595387, "Chiudere Openoffice/Libreoffice e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
							End If
						End If
					End If
				Else
					If Me.ApreWord() = True Then
						Me.StampaWord(dttDatiElab, strModello, strFileOut, "sc_conto", True, True, bModifWordAfter, "sc_conto", dttDatiElab2)
						' Word stays open only when the user will edit the document; otherwise it
						' is closed right after rendering.
						If bModifWordAfter Then
							If bSend Then
								ThrowRemoteEvent(New NTSEventArgs("MSG_EXCLAMATION", oApp.Tr(Me, 128738053456476246, "Chiudere Microsoft WORD e questa finestra al termine delle modifiche da eseguire su word per far partire l'invio automatico del file")))
							End If
						Else
							ChiudeWord()
						End If
					End If
				End If
			Else
				' Only type "P" passes extra file-name parameters, the model type and the reminder
				' number, to the rendering step.
				If strTipofile <> "P" Then
					strNomeFileParams = Nothing
				Else
					strNomeFileParams = New String() {nTipoModello.ToString(), nSolosollec.ToString(), Nothing, Nothing}
				End If
				If strModello.Substring(strModello.Length - 4).ToUpper() = ".OTT" Or (strModello.Substring(strModello.Length - 5).ToUpper() = ".DOTX" And
					NTSCInt(Me.oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then
					Me.StampaOpenoffice(dttDatiElab, strModello, strFileOut, "sc_conto", False, False, bModifWordAfter, "sc_conto", dttDatiElab2)
				Else
					If Me.ApreWord() = True Then
						Me.StampaWord(dttDatiElab, strModello, strFileOut, "sc_conto", False, False, bModifWordAfter, "sc_conto", dttDatiElab2)
						Me.ChiudeWord()
					End If
				End If
			End If

			If bSend Then
				ThrowRemoteEvent(New NTSEventArgs("SEND_____: Inizio invio documenti", ""))
				' If the send component cannot be loaded, any load error is raised as an event and
				' the method returns False without sending.
				If NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BE__SEND", oSendTmp, strErr, False, "", "") = False Then
					If strErr <> "" Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", strErr))
					End If
					Return False
				End If
				oSend = CType(oSendTmp, CLE__SEND)
				AddHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
				oSend.Init(oApp, Nothing, Nothing, "", False, "", "")
				' These columns carry the document key and recipient data that the send component
				' receives with each file row.
				dttDatiElab2.Columns.Add("xx_tipork")
				dttDatiElab2.Columns.Add("xx_serie")
				dttDatiElab2.Columns.Add("xx_anno")
				dttDatiElab2.Columns.Add("xx_numero")
				dttDatiElab2.Columns.Add("xx_rata")
				dttDatiElab2.Columns.Add("xx_contr")
				dttDatiElab2.Columns.Add("xx_inviaatipo", GetType(System.String))
				dttDatiElab2.Columns.Add("xx_inviaaemail", GetType(System.String))
				Dim oRows() As DataRow
				For nRiga As Integer = 0 To dttDatiElab.Rows.Count - 1
					' dttDatiElab2 is matched to the source rows by its Riga value, which equals
					' the row index in dttDatiElab.
					oRows = dttDatiElab2.Select("Riga = '" & nRiga & "'")
					If oRows.Length <> 0 Then
						oRows(0)("xx_inviaatipo") = strTipoInviaA
						oRows(0)("xx_inviaaemail") = strInviaA
						' Only rows with a nonzero sc_annpar get a document key, with type "@" and
						' the account from sc_conto.
						If NTSCInt(dttDatiElab.Rows(nRiga)("sc_annpar")) <> 0 Then
							oRows(0)("xx_tipork") = "@"
							oRows(0)("xx_serie") = dttDatiElab.Rows(nRiga)("sc_alfpar")
							oRows(0)("xx_anno") = dttDatiElab.Rows(nRiga)("sc_annpar")
							oRows(0)("xx_numero") = dttDatiElab.Rows(nRiga)("sc_numpar")
							oRows(0)("xx_rata") = dttDatiElab.Rows(nRiga)("sc_numrata")
							oRows(0)("xx_contr") = dttDatiElab.Rows(nRiga)("sc_conto")
						End If
					End If
				Next
				' --> converto in pdf i file prima dell'invio
				Dim strExtFile As String
				' Conversion runs only for send types " " and "S"; with " ", only accounts whose
				' own send type is "S" are converted.
				If (strSendTipo = " " Or strSendTipo = "S") And bConvPdf Then
					For Each oRow As DataRow In dttDatiElab2.Rows
						If strSendTipo = " " AndAlso oCldStwo.GetTipoSend(strDittaCorrente, NTSCInt(oRow!conto)) <> "S" Then Continue For
						strFileSpe = NTSCStr(oRow!file).Trim
						' The last four characters, upper-cased, pick the converter: "lett.docx"
						' gives "DOCX" and becomes "lett.PDF", ".DOC" and ".ODT" lose four
						' characters; any other extension keeps the trimmed original name.
						strExtFile = strFileSpe.Substring(strFileSpe.Length - 4).ToUpper
						If strExtFile = ".DOC" Then
							strFileSpe = strFileSpe.Substring(0, strFileSpe.Length - 4) & ".PDF"
							Me.DocToPdf(NTSCStr(oRow!file), strFileSpe)
						ElseIf strExtFile = "DOCX" Then
							strFileSpe = strFileSpe.Substring(0, strFileSpe.Length - 5) & ".PDF"
							Me.DocToPdf(NTSCStr(oRow!file), strFileSpe)
						ElseIf strExtFile = ".ODT" Then
							strFileSpe = strFileSpe.Substring(0, strFileSpe.Length - 4) & ".PDF"
							Me.OdtToPdf(NTSCStr(oRow!file), strFileSpe)
						End If
						oRow!file = strFileSpe
					Next
				End If
				' For a PEC send the user name is replaced by strPec only for the duration of
				' Invia and restored right after.
				If bUsaPec Then oApp.User.Nome = strPec
				oSend.Invia(strDittaCorrente, strSendTipo, dttDatiElab2, strSendOggetto, dttTemp, bSendRiceviconferma, bSendAgente, False, strSendErrors, "<html><body></body></html>", strRuolo, False, False, "", strPrgParent, bModaleOutlook)
				If bUsaPec Then oApp.User.Nome = strNomeUtente
				' The handler is detached so a later call does not attach a second one to the same
				' oSend.
				RemoveHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
			End If

			' When no send took place the key columns are missing, so they are added under the
			' plain names tipork, serie, anno, numero, rata and conto; after a send they keep
			' their xx_ names.
			If dttDatiElab2.Rows.Count > 0 AndAlso (Not dttDatiElab2.Columns.Contains("xx_tipork")) Then
				dttDatiElab2.Columns.Add("xx_tipork").ColumnName = "tipork"
				dttDatiElab2.Columns.Add("xx_serie").ColumnName = "serie"
				dttDatiElab2.Columns.Add("xx_anno").ColumnName = "anno"
				dttDatiElab2.Columns.Add("xx_numero").ColumnName = "numero"
				dttDatiElab2.Columns.Add("xx_rata").ColumnName = "rata"
				dttDatiElab2.Columns.Add("xx_contr").ColumnName = "conto"
			End If
			' The published copy is set before the "PUBBLICA_:" event so listeners can read
			' dttPubblica when it fires.
			dttPubblica = dttDatiElab2.Copy
			ThrowRemoteEvent(New NTSEventArgs("PUBBLICA_:", ""))
			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
			End If
		Finally
			' Repeats the restore so the real user name comes back even when the send throws.
			If bUsaPec Then oApp.User.Nome = strNomeUtente
		End Try
	End Function

End Class
