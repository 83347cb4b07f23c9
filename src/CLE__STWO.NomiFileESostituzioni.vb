' Builds the output file name for Word documents generated from data rows, and routes field, image
' and document-block substitutions to the right handler for the current document kind. The kind is
' held in strTipork, and every method here branches on it. SetNomeFileDoc runs per row. It builds
' the name and, for most kinds, records the file as an attachment of the matching business record
' through CLELBMENU.ScriviAllole. The substitution overrides send the "O"-family order kinds to
' the Bnorconf handlers and leave unlisted kinds to CLE__WORD.
Imports SytaVan.CLN__STD
Imports Microsoft.Office.Interop.Word

Partial Public Class CLE__STWO
	Inherits CLE__WORD

	''' <summary>
	''' Returns the file path for row nRow; for kinds "S" and "O" it rebuilds the name, and for
	''' every other kind the default name comes back unchanged, though most kinds still write an
	''' attachment record pointing at it. strNomeFile and strDrive are class-level fields
	''' overwritten here.
	''' </summary>
	Public Overrides Function SetNomeFileDoc(ByVal strFileDocDefault As String, ByRef dttTable As DataTable, ByVal nRow As Integer, ByVal bUnicofile As Boolean, ByVal strModello As String, ByRef strParams() As String) As String
		Dim i, nPosPunto, nContoCli, nLead, codnumord As Integer
		Dim codserie As String
		Dim strReturn As String
		Dim strDrive, strExt, strCampi() As String
		Dim strPathWord As String
		Dim bGestNumeroDoc As Boolean
		' Di default il nome del file è uguale al nome generico del doc
		strReturn = strFileDocDefault
		i = 0
		strDrive = ""
		strCampi = Nothing
		' Office directory is the base folder only when no default file name is given.
		strPathWord = oApp.OfficeDir

		Try
			' Modificato il 10/04/2003, in caso di path vuoto ... esce con errore di path not found
			If strFileDocDefault.Trim <> "" Then
				' Reduces the default path to its containing folder, e.g. "C:\Doc\lettera.doc"
				' becomes "C:\Doc"; a trailing backslash is dropped first, so "C:\Doc\" yields
				' "C:".
				strPathWord = strFileDocDefault.Trim
				If Right(strPathWord, 1) = "\" Then
					strPathWord = strPathWord.Substring(0, strPathWord.Length - 1)
				End If

				Do While Right(strPathWord, 1) <> "\"
					strPathWord = strPathWord.Substring(0, strPathWord.Length - 1)
				Loop

				strPathWord = strPathWord.Substring(0, strPathWord.Length - 1)
			End If

			Select Case strTipork
				Case "S"
					' Kind "S" changes the name only for one-file-per-row output; with bUnicofile
					' the default name is returned unchanged.
					If Not bUnicofile Then
						If Not strParams Is Nothing Then
							' Name is rebuilt from the template only when parameters were passed;
							' otherwise the default name goes on to receive just the date and
							' company suffix.
							strExt = RitornaExt(strModello)
							SeparatePathAndFileName(strModello, strDrive, strNomeFile)
							' Strips the extension by trimming back to the last dot and then
							' removing the dot itself.
							Do While Right(strNomeFile, 1) <> "."
								strNomeFile = strNomeFile.Substring(0, strNomeFile.Length - 1)
							Loop
							strNomeFile = strNomeFile.Substring(0, strNomeFile.Length - 1)
							strReturn = strPathWord + "\" + strNomeFile + "_"
							' strCampiKey is a "|"-separated list of column names whose values
							' from dttWord (not dttTable) are appended in order, e.g. template
							' "lettera.doc" with keys "an_conto|an_descr1" holding 123 and "ROSSI"
							' gives "C:\Doc\lettera_123ROSSI" plus the template extension.
							strCampi = strCampiKey.Split("|"c)
							For i = 0 To strCampi.Length - 1
								strReturn += dttWord.Rows(nRow).Item(strCampi(i)).ToString
							Next
							strReturn += strExt
						End If
						' Inserts "_" plus today's date as yyyyMMdd plus the current company code
						' before the last dot, or appends it when there is no dot after position
						' 0.
						i = strReturn.LastIndexOf("."c)
						If i > 0 Then
							strReturn = Left(strReturn, i) + "_" + DateTime.Now.ToString("yyyyMMdd") + strDittaCorrente + Right(strReturn, Len(strReturn) - i)
						Else
							strReturn = strReturn + "_" + DateTime.Now.ToString("yyyyMMdd") + strDittaCorrente
						End If

						' A name that is neither drive-qualified nor a UNC path is made relative
						' to the base folder.
						If strReturn <> "" And InStr(strReturn, ":") = 0 And InStr(strReturn, "\\") = 0 Then
							strReturn = strPathWord & "\" & strReturn
						End If
					End If
				Case "C"
					' Account and lead are resolved in opposite directions depending on
					' strElseTipocl: for "C" the account is read from the row and the lead looked
					' up from it; otherwise the lead is read and the account derived from it.
					If strElseTipocl = "C" Then
						nContoCli = NTSCInt(dttTable.Rows(nRow).Item("an_conto"))
					Else
						nContoCli = CercaContoDaLead(NTSCInt(dttTable.Rows(nRow).Item("le_codlead")))
					End If
					If strElseTipocl <> "C" Then
						nLead = NTSCInt(dttTable.Rows(nRow).Item("le_codlead"))
					Else
						nLead = oCldStwo.CercaLeadDaConto(strDittaCorrente, "C", NTSCInt(dttTable.Rows(nRow).Item("an_conto")), 0, lModuliDittaDittStwo, lModuliExtDittaDittStwo, lModuliSupDittaDittStwo)
					End If

					' Attachment is recorded under "BS--LSEL" with entity type "C" or "R"; the
					' file name itself is not altered for this kind.
					CType(oCleComm, CLELBMENU).ScriviAllole(strDittaCorrente, "BS--LSEL", NTSCStr(IIf(strElseTipocl = "C", "C", "R")), "F", "", 0, "", 0, 0, nContoCli, 0, "", 0, 0, "", "", False, strReturn, nLead, 0, 0, 0)
				Case "M"
					' Kind "M" always starts from the lead, whatever strElseTipocl says.
					nContoCli = CercaContoDaLead(NTSCInt(dttTable.Rows(nRow).Item("le_codlead")))
					nLead = NTSCInt(dttTable.Rows(nRow).Item("le_codlead"))
					CType(oCleComm, CLELBMENU).ScriviAllole(strDittaCorrente, "BSCRSTAM", NTSCStr(IIf(strElseTipocl = "C", "C", "R")), "F", "", 0, "", 0, 0, nContoCli, 0, "", 0, 0, "", "", False, strReturn, nLead, 0, 0, 0)
				Case "O"
					' Verifica se abilitata la numerazione sequenziale dei documenti
					bGestNumeroDoc = CBool(oCldStwo.GetSettingBus("BSORCONF", "OPZIONI", ".", "NomeDocWordNumero", "0", " ", "0"))
					nContoCli = NTSCInt(dttTable.Rows(nRow).Item("td_conto"))
					codserie = NTSCStr(dttTable.Rows(nRow).Item("td_serie"))
					codnumord = NTSCInt(dttTable.Rows(nRow).Item("td_numord"))
					strExt = RitornaExt(strModello)

					' No name is computed for a single combined file; the default name is kept.
					If bUnicofile Then
					Else
						' calcola nome file
						SeparatePathAndFileName(strReturn, strDrive, strNomeFile)
						If bGestNumeroDoc Then
							' Sequential naming, e.g. order 123 with series "A": folder\000000123A
							' followed by the template extension; a blank series " " adds nothing.
							strReturn = strDrive & "\" & Format(codnumord, "000000000") & NTSCStr(IIf(codserie = " ", "", codserie)) & strExt
						Else
							' Without sequential naming, year, two-digit month and day, the
							' company code, the order number and series (only when bckCliForn is
							' False) and the account padded to 7 digits are inserted before the
							' extension.
							nPosPunto = strNomeFile.LastIndexOf("."c)
							If nPosPunto > 0 Then
								strNomeFile = Left(strNomeFile, nPosPunto) & Year(Now) & Right("00" & Month(Now), 2) & Right("00" & Day(Now), 2) & oApp.Ditta & NTSCStr(IIf(bckCliForn = False, codnumord & codserie, "")) & Format(nContoCli, "0000000") & Right(strNomeFile, Len(strNomeFile) - nPosPunto)

							Else
								strNomeFile = Year(Now) & Right("00" & Month(Now), 2) & Right("00" & Day(Now), 2) & oApp.Ditta & NTSCStr(IIf(bckCliForn = False, codnumord & codserie, "")) & Format(nContoCli, "0000000")
							End If
							strReturn = strDrive & "\" & strNomeFile

						End If
					End If
					' A single combined file is linked to an order only when the caller is
					' "BNORGSOR"; the link is stored under "BSORGSOR" for that caller and under
					' "BSORCONF" for any other.
					If bUnicofile AndAlso strPrgParent <> "BNORGSOR" Then

					Else
						CType(oCleComm, CLELBMENU).ScriviAllole(strDittaCorrente, NTSCStr(IIf(strPrgParent = "BNORGSOR", "BSORGSOR", "BSORCONF")), "O", "F", NTSCStr(dttTable.Rows(nRow).Item("td_tipork")), NTSCInt(dttTable.Rows(nRow).Item("td_anno")), NTSCStr(dttTable.Rows(nRow).Item("td_serie")), NTSCInt(dttTable.Rows(nRow).Item("td_numord")), 0, NTSCInt(dttTable.Rows(nRow).Item("td_conto")), 0, "", 0, 0, "", "", True, strReturn, 0, 0, 0, 0)
					End If
				' These kinds keep the default name and only register it against the order
				' identified by the td_ columns.
				Case "R", "Q", "#", "$", "H", "V", "X", "Y"
					CType(oCleComm, CLELBMENU).ScriviAllole(strDittaCorrente, "BSORGSOR", "O", "F", NTSCStr(dttTable.Rows(nRow).Item("td_tipork")), NTSCInt(dttTable.Rows(nRow).Item("td_anno")), NTSCStr(dttTable.Rows(nRow).Item("td_serie")), NTSCInt(dttTable.Rows(nRow).Item("td_numord")), 0, NTSCInt(dttTable.Rows(nRow).Item("td_conto")), 0, "", 0, 0, "", "", True, strReturn, 0, 0, 0, 0)
				Case "G"
					' Kind "G" also saves the path through strQueryWordTestoffPath before linking
					' it with version, lead, opportunity and td_codchia values.
					oCldStwo.UpdateTestoffPath(strQueryWordTestoffPath, strReturn)
					CType(oCleComm, CLELBMENU).ScriviAllole(strDittaCorrente, "BSCRGSOF", "!", "F", "!", NTSCInt(dttTable.Rows(nRow).Item("td_anno")), NTSCStr(dttTable.Rows(nRow).Item("td_serie")), NTSCInt(dttTable.Rows(nRow).Item("td_numord")), NTSCInt(dttTable.Rows(nRow).Item("td_vers")), NTSCInt(dttTable.Rows(nRow).Item("td_conto")), 0, "", 0, 0, "", "", True, strReturn, NTSCInt(dttTable.Rows(nRow).Item("td_codlead")), NTSCInt(dttTable.Rows(nRow).Item("td_codoppo")), NTSCInt(dttTable.Rows(nRow).Item("td_codchia")), 0)
				Case "1"
					' Kind "1" reads its keys from the tm_ columns, with tm_numdoc in place of an
					' order number.
					CType(oCleComm, CLELBMENU).ScriviAllole(strDittaCorrente, "BSPABOLL", "M", "F", NTSCStr(dttTable.Rows(nRow).Item("tm_tipork")), NTSCInt(dttTable.Rows(nRow).Item("tm_anno")), NTSCStr(dttTable.Rows(nRow).Item("tm_serie")), NTSCInt(dttTable.Rows(nRow).Item("tm_numdoc")), 0, NTSCInt(dttTable.Rows(nRow).Item("tm_conto")), 0, "", 0, 0, "", "", True, strReturn, 0, 0, 0, 0)
			End Select
			Return strReturn
		Catch ex As Exception
			' GestErrorCallThrow selects between rethrowing and reporting through a remote event;
			' in the latter case the caller gets the unmodified default name.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
				Return strFileDocDefault
			End If
		End Try

	End Function


	''' <summary>
	''' Picks the substitution-type handler: "A" goes to the Bnmglsar variant, the order kinds plus
	''' "L", "G" and "W" go to Bnorconf, and every other kind falls back to the base class.
	''' </summary>
	Public Overrides Function GetTipoSostituzione(ByVal strTextRange As String) As String
		Try
			If strTipork = "A" Then
				Return GetTipoSostituzioneBnmglsar(strTextRange)
			ElseIf strTipork = "O" Or strTipork = "R" Or strTipork = "H" Or strTipork = "X" Or strTipork = "Y" Or strTipork = "Q" Or strTipork = "#" Or strTipork = "V" Or strTipork = "$" Then
				Return GetTipoSostituzioneBnorconf(strTextRange)
			ElseIf strTipork = "L" Then
				Return GetTipoSostituzioneBnorconf(strTextRange)
			ElseIf strTipork = "G" Then
				Return GetTipoSostituzioneBnorconf(strTextRange)
			ElseIf strTipork = "W" Then
				Return GetTipoSostituzioneBnorconf(strTextRange)
			End If
			Return MyBase.GetTipoSostituzione(strTextRange)
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		End Try
	End Function

	''' <summary>
	''' Fills strValore for strCampo from dtr using the handler for the current kind; note "L" is
	''' grouped with "C" here, unlike in GetTipoSostituzione. Kinds with no branch, including "S"
	''' handled elsewhere, use the base implementation.
	''' </summary>
	Public Overrides Function SostituisciCampo(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
		Try
			If strTipork = "S" Then
				Return SostituisciCampoBncgstsc(dtr, strCampo, strValore)
			ElseIf strTipork = "A" Then
				Return SostituisciCampoBnmglsar(dtr, strCampo, strValore)
			ElseIf strTipork = "C" Or strTipork = "L" Then
				Return SostituisciCampoBn__lsel(dtr, strCampo, strValore)
			ElseIf strTipork = "M" Then
				Return SostituisciCampoBncrstam(dtr, strCampo, strValore)
			ElseIf strTipork = "G" Then
				Return SostituisciCampoBnorconf(dtr, strCampo, strValore)
			ElseIf strTipork = "1" Then
				Return SostituisciCampoBnpaboll(dtr, strCampo, strValore)
			ElseIf strTipork = "2" Then
				Return SostituisciCampoBnpastss(dtr, strCampo, strValore)
			ElseIf strTipork = "3" Then
				Return SostituisciCampoBnpmgcom(dtr, strCampo, strValore)
			ElseIf strTipork = "4" Then
				Return SostituisciCampoBnpmdota(dtr, strCampo, strValore)
			ElseIf strTipork = "@" Then
				Return SostituisciCampoBncvgesc(dtr, strCampo, strValore)
			ElseIf strTipork = "O" Or strTipork = "R" Or strTipork = "H" Or strTipork = "X" Or strTipork = "Y" Or strTipork = "Q" Or strTipork = "#" Or strTipork = "V" Or strTipork = "$" Or strTipork = "W" Then
				Return SostituisciCampoBnorconf(dtr, strCampo, strValore)
			End If
			Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		End Try
	End Function

	''' <summary>
	''' Image substitution between the two bookmarks follows the same kind grouping as
	''' GetTipoSostituzione.
	''' </summary>
	Public Overrides Function SostituisciCampoIMG(ByRef dtr As DataRow, ByRef MyRange As Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
		Try
			If strTipork = "A" Then
				Return SostituisciCampoIMGBnmglsar(dtr, MyRange, strBook1, strBook2)
			ElseIf strTipork = "O" Or strTipork = "R" Or strTipork = "H" Or strTipork = "X" Or strTipork = "Y" Or strTipork = "Q" Or strTipork = "#" Or strTipork = "V" Or strTipork = "$" Then
				Return SostituisciCampoIMGBnorconf(dtr, MyRange, strBook1, strBook2)
			ElseIf strTipork = "L" Or strTipork = "G" Or strTipork = "W" Then
				Return SostituisciCampoIMGBnorconf(dtr, MyRange, strBook1, strBook2)
			End If
			Return MyBase.SostituisciCampoIMG(dtr, MyRange, strBook1, strBook2)
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		End Try
	End Function

	''' <summary>
	''' Only kind "G" has its own document-block substitution; all others use the base class.
	''' </summary>
	Public Overrides Function SostituisciCampoDOC(ByRef dtr As DataRow, ByRef MyRange As Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
		Try
			If strTipork = "G" Then
				Return SostituisciCampoDOCBnorconf(dtr, MyRange, strBook1, strBook2)
			End If
			Return MyBase.SostituisciCampoDOC(dtr, MyRange, strBook1, strBook2)
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		End Try

	End Function


	''' <summary>
	''' Returns the image value for OpenOffice output using the same grouping as
	''' SostituisciCampoIMG; each branch overwrites the initial " ".
	''' </summary>
	Public Overrides Function StampaOpenoffice_SostituisciCampoIMG(ByRef dtr As DataRow, ByVal strCampo As String, ByVal strDocDir As String) As String
		Dim strreturn As String = " "
		Try
			If strTipork = "A" Then
				strreturn = StampaOpenoffice_SostituisciCampoIMGBnmglsar(dtr, strCampo, strDocDir)
			ElseIf strTipork = "O" Or strTipork = "R" Or strTipork = "H" Or strTipork = "X" Or strTipork = "Y" Or strTipork = "Q" Or strTipork = "#" Or strTipork = "V" Or strTipork = "$" Then
				strreturn = StampaOpenoffice_SostituisciCampoIMGBnorconf(dtr, strCampo, strDocDir)
			ElseIf strTipork = "L" Or strTipork = "G" Or strTipork = "W" Then
				strreturn = StampaOpenoffice_SostituisciCampoIMGBnorconf(dtr, strCampo, strDocDir)
			Else
				strreturn = MyBase.StampaOpenoffice_SostituisciCampoIMG(dtr, strCampo, strDocDir)
			End If
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
		End Try
		Return strreturn
	End Function


End Class
