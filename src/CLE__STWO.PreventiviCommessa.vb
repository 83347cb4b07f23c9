' Produces a merged document from the task rows of one quote for one job, filtered by evasion
' state, release state and task type, and can also print it. The template and output path are
' checked first, and the output file gets the extension that matches the template. A SQL filter
' and ordering are built from the arguments and from instance fields, and oCldStwo loads the rows.
' The rows are merged through either OpenOffice or Word. Errors are rethrown or raised as a remote
' event, depending on CLN__STD.GestErrorCallThrow.
Option Strict Off
Option Explicit On

Partial Public Class CLE__STWO
    Inherits CLE__WORD

    '*******************  DICHIARAZIONE VARIABILI  *********************

	Public Overridable Function GeneraFileBnpmgcom(ByVal strFlevas As String, ByVal strRilasciato As String, ByVal bTipoTask0 As Boolean, ByVal bTipoTask1 As Boolean, ByVal bTipoTask2 As Boolean, ByVal bTipoTask3 As Boolean, ByVal bTipoTask4 As Boolean, ByVal bTipoTask5 As Boolean, ByVal bTipoTask6 As Boolean, ByVal bTipoTask7 As Boolean, ByVal bTipoTask8 As Boolean, ByVal bTipoTask9 As Boolean, ByVal bTipoTask10 As Boolean, ByVal bTipoTask11 As Boolean, ByVal bTipoTask12 As Boolean, ByVal strDot As String, ByVal strDoc As String, ByVal bConsentiModifiche As Boolean, ByVal bStampa As Boolean, ByVal dtDataComp As Date, ByVal bProt As Boolean, ByVal nAnno As Integer, ByVal lNumero As Integer, ByVal strSerie As String) As Boolean
		Dim strExt As String = ""
        Dim strWhere As String = ""
        Dim strOrderBy As String = ""

		Dim dttDati As New DataTable
		Dim dttModel As New DataTable

		Try
			' A failed pre-check ends the run before anything is queried, and dtStowDataElab is
			' left unchanged.
			If TestPreElaboraBnpmgcom("U", strDot, strDoc, bConsentiModifiche, dtDataComp) = False Then
				Return False
			End If

			dtStowDataElab = dtDataComp
			strExt = RitornaExtByVers(strDot)

			' If the last dot comes after the last backslash, the existing extension is replaced,
			' so "C:\out\rep.doc" with ".docx" becomes "C:\out\rep.docx". Otherwise the extension
			' is appended, so "C:\a.b\rep" becomes "C:\a.b\rep.docx".
			If strDoc.LastIndexOf(".") <= strDoc.LastIndexOf("\") Then
				strDoc &= strExt
			Else
				strDoc = strDoc.Substring(0, strDoc.LastIndexOf(".")) & strExt
			End If
			' A path with no drive colon and no UNC double backslash counts as relative and is
			' placed under the Office directory.
			If strDoc <> "" And InStr(strDoc, ":") = 0 And InStr(strDoc, "\\") = 0 Then
				strDoc = oApp.OfficeDir & "\" & strDoc
			End If

            ' The job, quote number, revision and variant come from instance fields, not from the
            ' arguments, so they must be set before the call.
            strWhere = " commess.codditt = " & CLN__STD.CStrSQL(strDittaCorrente) &
            " And co_comme = " & lComm &
                        " And pre_prevnum = " & lPrev &
                        " And pre_prevrev = " & nRev &
                        " And pre_varid = " & nVar

            strWhere &= " And tsk_prevgrup <> 'F'"

            ' Any other value of strFlevas or strRilasciato adds no condition, so both states are
            ' included.
            Select Case strFlevas
				Case "EVASI"
					strWhere &= " And (tsk_flevas = 'Q' Or tsk_flevas = 'S')"
				Case "NON EVASI"
					strWhere &= " And tsk_flevas = 'C'"
                End Select

			Select Case strRilasciato
				Case "RILASCIATO"
					strWhere &= " And tsk_rilasciato = 'S'"
				Case "NON RILASCIATO"
					strWhere &= " And tsk_rilasciato = 'N'"
            End Select

			' Each flag left False excludes one task-type code. The mapping is shifted: bTipoTask0
			' excludes '1', bTipoTask9 excludes 'A' and bTipoTask10 excludes '0'.
			If bTipoTask0 = False Then strWhere &= " And tsk_tipotask <> '1'"
			If bTipoTask1 = False Then strWhere &= " And tsk_tipotask <> '2'"
			If bTipoTask2 = False Then strWhere &= " And tsk_tipotask <> '3'"
			If bTipoTask3 = False Then strWhere &= " And tsk_tipotask <> '4'"
			If bTipoTask4 = False Then strWhere &= " And tsk_tipotask <> '5'"
			If bTipoTask5 = False Then strWhere &= " And tsk_tipotask <> '6'"
			If bTipoTask6 = False Then strWhere &= " And tsk_tipotask <> '7'"
			If bTipoTask7 = False Then strWhere &= " And tsk_tipotask <> '8'"
			If bTipoTask8 = False Then strWhere &= " And tsk_tipotask <> '9'"
			If bTipoTask9 = False Then strWhere &= " And tsk_tipotask <> 'A'"
			If bTipoTask10 = False Then strWhere &= " And tsk_tipotask <> '0'"
            If bTipoTask11 = False Then strWhere &= " And tsk_tipotask <> 'B'"
            If bTipoTask12 = False Then strWhere &= " And tsk_tipotask <> 'C'"

            strWhere &= " And tttasks.instid = " & Me.lInstidTTTasks & " And ttprevent.instid = " & Me.lInstidTTprevent

            ' Sorting by position and uid at each of the four levels keeps child tasks grouped
            ' under their parents.
            strOrderBy = " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1," &
                                    "tsk_posiz2, tsk_uid2," &
                                    "tsk_posiz3, tsk_uid3"

			If oCldStwo.GetDataBnpmgcom(strWhere, strOrderBy, bGestTabcont, nAnno, strSerie, lNumero, dtDataComp, dttDati) = False Then
				Return False
			End If

			' An empty result tells the caller through a remote event and returns False, so no
			' empty document is created.
			If dttDati.Rows.Count = 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491681434656024, "Nessuna riga da stampare per il preventivo selezionato.")))
				Return False
			End If

            ' ".OTT" templates always use OpenOffice. ".DOTX" templates use it only when the
            ' DOTX_No_Word setting is nonzero.
            If strDot.Substring(strDot.Length - 4).ToUpper = ".OTT" Or (strDot.Substring(strDot.Length - 5).ToUpper = ".DOTX" And CLN__STD.NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then
                StampaOpenoffice(dttDati, strDot, strDoc, "co_comme", True, True, bConsentiModifiche, "co_comme", dttModel)
            Else
                ' If Word cannot be opened, nothing is merged, yet the method still returns True.
                If ApreWord() = True Then
                    StampaWord(dttDati, strDot, strDoc, "co_comme", True, True, bConsentiModifiche, "co_comme", dttModel)

                    ' When edits are allowed, Word stays open and the message holds the flow until
                    ' the user has edited and closed it. Otherwise Word is closed before printing.
                    If bConsentiModifiche = True Then
                        If bStampa Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053413477257, "Per poter procedere alla stampa del documento, effettuare le modifiche necessarie, poi chiudere Microsoft WORD e questo messaggio.")))
                        End If
                    Else
                        ChiudeWord()
                    End If

                    If bStampa Then
                        StampaSuStampanteWord(strDoc)
                    End If
                End If
            End If
			Return True

		Catch ex As Exception
			' In the non-throwing branch the function falls through and returns the default False.
			If CLN__STD.GestErrorCallThrow() = True Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				Call ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function

End Class
