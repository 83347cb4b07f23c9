' Within the non-CLIENTBP build, these members extend CLE__WORD with letter generation: a Word or
' OpenOffice model is merged with customer or lead rows, and the resulting files can be sent and
' recorded as CRM data. TestPreElaboraBncrstam checks the model, the output target and
' Word-version compatibility, and returns False after raising a remote event with the message. The
' full GeneraFileBn__lsel overload first lets a custom class take over the call, then stores the
' run options in instance fields, validates and normalizes the output path, and loads the source
' rows. It prints through StampaOpenoffice or StampaWord, then generates opportunities and CRM
' activities, and can convert files to PDF and send them through a dynamically loaded CLE__SEND.
' The shorter overloads only forward with bConvPdf set to False, and every method either rethrows
' errors as NTSException or reports them as remote events, depending on
' CLN__STD.GestErrorCallThrow.
#If Not CLIENTBP Then
Partial Public Class CLE__STWO
  Inherits CLE__WORD

  '*******************************************************************
  Public Overridable Function TestPreElaboraBncrstam(strTipofile As String, _
                                                  strModello As String, _
                                                  strFileOut As String, _
                                                  bModifWordAfter As Boolean, _
                                                  strDtElab As String) As Boolean

    ' Each failed check raises a remote event with a translated message and returns False at once,
    ' so only the first problem found is reported to the caller.
    Try

      ' A model name of only blanks is rejected; a Nothing model makes Trim throw a
      ' NullReferenceException, which the Catch block handles.
      If strModello.Trim = "" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128849651488400098, "Indicare il nome del modello di word da utilizzare")))
        Return False
      End If

      ' The model must be an existing file reachable from this process, not just a non-empty name.
      If Not System.IO.File.Exists(strModello) Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128849651517812278, "Modello di word inesistente o directory non raggiungibile")))
        Return False
      End If


      ' In single-file mode ("U") strFileOut is a file name, so it cannot be empty; in mass mode
      ' ("M") it is a folder and is checked below.
      If strTipofile = "U" And strFileOut = "" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128849651547693178, "Inserire il nome del file da creare")))
        Return False
      End If

      ' For "M" the whole strFileOut must be an existing folder; for "U" only the folder part that
      ' GetPercorsoDaFile extracts from it must exist; other modes skip the folder check.
      If strTipofile = "M" Then
        If Not System.IO.Directory.Exists(strFileOut) Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002703446705, "Cartella per il nome del file da creare inesistente")))
          Return False
        End If
      Else
        If strTipofile = "U" Then
          If Not System.IO.Directory.Exists(GetPercorsoDaFile(strFileOut)) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002721884323, "Cartella per il nome del file da creare inesistente")))
            Return False
          End If
        End If
      End If

      'metto questo controllo ora per verificare di avere indicato una cartella per la variabile strFileOut
      'nel caso in cui si deve generare un file massivo
      If strTipofile = "M" And Right(strFileOut, 1) <> "\" Then
        ' Example: "C:\Lettere" can pass the existence check above but is rejected here, while
        ' "C:\Lettere\" passes both, because in mass mode the path must end with a backslash.
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050003876266711, "Inserire la cartella per il nome del file da creare")))
        Return False
      End If


      ' Word versions below 12 (before Word 2007) cannot use .dotx models or produce .docx files;
      ' version 12 and later instead forbid mixing the old and new formats.
      If dWordVersion < 12 Then
        ' The length guards keep Substring from getting a negative start index on names shorter
        ' than the extension being tested.
        If strModello.Length >= 5 Then
          If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098475554421, "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007")))
            Return False
          End If
        End If
        ' In mass mode strFileOut ends with a backslash, so this extension test and the ones below
        ' never match it.
        If strFileOut.Length >= 5 Then
          If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098491975056, "Impossibile generare file docx se non si ha installato Microsoft Word 2007")))
            Return False
          End If
        End If
      Else
        ' Example: model "m.dotx" with output "out.doc" is rejected here; "m.dotx" is not caught
        ' by the ".dot" test below, because its last four characters are "dotx".
        If strModello.Length >= 5 And strFileOut.Length >= 4 Then
          If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909477939357, "Impossibile impostare un modello dotx e generare file doc")))
            Return False
          End If
        End If

        ' Example: model "m.dot" with output "out.docx" is rejected, because the old model format
        ' cannot produce the new file format.
        If strModello.Length >= 4 And strFileOut.Length >= 5 Then
          If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909494973114, "Impossibile impostare un modello dot e generare file docx")))
            Return False
          End If
        End If

      End If

      ' Reached only when every check above has passed.
      Return True

    Catch ex As Exception
      ' When GestErrorCallThrow is False the error is only reported as an event, and the function
      ' ends without a Return, so it yields the Boolean default False.
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      End If
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

  '*******************************************************************
  Public Overloads Overridable Function GeneraFileBn__lsel(strTipofile As String, _
                                                strModello As String, _
                                                ByRef strFileOut As String, _
                                                bModifWordAfter As Boolean, _
                                                strDtElab As String, _
                                                bSend As Boolean, _
                                                strSendTipo As String, _
                                                strSendOggetto As String, _
                                                bSendRiceviconferma As Boolean, _
                                                bSendAgente As Boolean, _
                                                ByRef strSendErrors As String, _
                                                bStawGeneraOpportun As Boolean, _
                                                bStawGeneraCract As Boolean, _
                                                strElseTipocl As String, _
                                                bStawckRuolodest As Boolean, _
                                                bStawckDestconruolo As Boolean, _
                                                strStawOp_Oggetto As String, _
                                                strStawOp_Codart As String, _
                                                strStawOp_Opinc As String, _
                                                nStawOp_Codperv As Integer, _
                                                nStawOp_Codtopp As Integer, _
                                                nStawOp_Codcamp As Integer, _
                                                strStawCa_Oggetto As String, _
                                                nStawCa_Codtaco As Integer, _
                                                strStawCa_Dataperv As String, _
                                                dStawCa_Oraprev As Decimal, _
                                                strStawCa_Opincpr As String, _
                                                lModuliDittaDitt As Integer, _
                                                lModuliExtDittaDitt As Integer, _
                                                bStawScriviCract As Boolean, _
                                                strStawCodruolo As String, _
                                                bModaleOutlook As Boolean, _
                                                lModuliSupDittaDitt As Integer) As Boolean
    Try
      ' Forwards every argument unchanged and adds bConvPdf = False, so callers of this overload
      ' never get the PDF conversion before sending; the ByRef strFileOut and strSendErrors
      ' receive whatever the full overload writes.
      Return GeneraFileBn__lsel(strTipofile, _
                                                strModello, _
                                                strFileOut, _
                                                bModifWordAfter, _
                                                strDtElab, _
                                                bSend, _
                                                strSendTipo, _
                                                strSendOggetto, _
                                                bSendRiceviconferma, _
                                                bSendAgente, _
                                                strSendErrors, _
                                                bStawGeneraOpportun, _
                                                bStawGeneraCract, _
                                                strElseTipocl, _
                                                bStawckRuolodest, _
                                                bStawckDestconruolo, _
                                                strStawOp_Oggetto, _
                                                strStawOp_Codart, _
                                                strStawOp_Opinc, _
                                                nStawOp_Codperv, _
                                                nStawOp_Codtopp, _
                                                nStawOp_Codcamp, _
                                                strStawCa_Oggetto, _
                                                nStawCa_Codtaco, _
                                                strStawCa_Dataperv, _
                                                dStawCa_Oraprev, _
                                                strStawCa_Opincpr, _
                                                lModuliDittaDitt, _
                                                lModuliExtDittaDitt, _
                                                bStawScriviCract, _
                                                strStawCodruolo, _
                                                bModaleOutlook, _
                                                lModuliSupDittaDitt, False)

    Catch ex As Exception
      ' Same error policy as the other methods: rethrow as NTSException, or raise an event and
      ' return False.
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      End If
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  '*******************************************************************
  Public Overloads Overridable Function GeneraFileBn__lsel(strTipofile As String, _
                                                strModello As String, _
                                                ByRef strFileOut As String, _
                                                bModifWordAfter As Boolean, _
                                                strDtElab As String, _
                                                bSend As Boolean, _
                                                strSendTipo As String, _
                                                strSendOggetto As String, _
                                                bSendRiceviconferma As Boolean, _
                                                bSendAgente As Boolean, _
                                                ByRef strSendErrors As String, _
                                                bStawGeneraOpportun As Boolean, _
                                                bStawGeneraCract As Boolean, _
                                                strElseTipocl As String, _
                                                bStawckRuolodest As Boolean, _
                                                bStawckDestconruolo As Boolean, _
                                                strStawOp_Oggetto As String, _
                                                strStawOp_Codart As String, _
                                                strStawOp_Opinc As String, _
                                                nStawOp_Codperv As Integer, _
                                                nStawOp_Codtopp As Integer, _
                                                nStawOp_Codcamp As Integer, _
                                                strStawCa_Oggetto As String, _
                                                nStawCa_Codtaco As Integer, _
                                                strStawCa_Dataperv As String, _
                                                dStawCa_Oraprev As Decimal, _
                                                strStawCa_Opincpr As String, _
                                                lModuliDittaDitt As Integer, _
                                                lModuliExtDittaDitt As Integer, _
                                                bStawScriviCract As Boolean, _
                                                strStawCodruolo As String, _
                                                bModaleOutlook As Boolean, _
                                                lModuliSupDittaDitt As Integer, _
                                                ByVal bConvPdf As Boolean) As Boolean

    ' dtbDx starts empty here and is handed to the print routine; after printing, its rows are
    ' read for the "file" and "conto" columns, so the print step fills it.
    Dim dtbSorgente As New DataTable
    Dim bAnnoSerie As Boolean
    Dim bSegType As Boolean


    Dim dtbDatiDot As New DataTable
    Dim dtbDx As New DataTable
    Dim strWhere As String
    Dim oSendTmp As Object = Nothing
    Dim strErr As String = ""
    Dim strCampoOrderBy As String
    Dim strExtDot As String = ""

    ' The user name is saved before anything can switch it to the PEC sender, so both the normal
    ' path and the Finally block can restore it.
    Dim strBkpUser As String = oApp.User.Nome
    Dim strFiledapubbl As String = ""

    Try
      Dim prmls As ArrayList
      Dim ret As Object = Nothing

      ' The order of this list must match the parameter order, because indexes 2 (strFileOut) and
      ' 10 (strSendErrors) are read back when a custom implementation handles the call.
      prmls = New ArrayList(New Object() {strTipofile,
                                       strModello,
                                       strFileOut,
                                       bModifWordAfter,
                                       strDtElab,
                                       bSend,
                                       strSendTipo,
                                       strSendOggetto,
                                       bSendRiceviconferma,
                                       bSendAgente,
                                       strSendErrors,
                                       bStawGeneraOpportun,
                                       bStawGeneraCract,
                                       strElseTipocl,
                                       bStawckRuolodest,
                                       bStawckDestconruolo,
                                       strStawOp_Oggetto,
                                       strStawOp_Codart,
                                       strStawOp_Opinc,
                                       nStawOp_Codperv,
                                       nStawOp_Codtopp,
                                       nStawOp_Codcamp,
                                       strStawCa_Oggetto,
                                       nStawCa_Codtaco,
                                       strStawCa_Dataperv,
                                       dStawCa_Oraprev,
                                       strStawCa_Opincpr,
                                       lModuliDittaDitt,
                                       lModuliExtDittaDitt,
                                       bStawScriviCract,
                                       strStawCodruolo,
                                       bModaleOutlook,
                                       lModuliSupDittaDitt,
                                       bConvPdf})

      ' If a custom class handles this method, its results for the two ByRef parameters are copied
      ' back from prmls, and its return value replaces the whole standard flow below.
      If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, prmls, ret) Then
        strFileOut = CLN__STD.NTSCStr(prmls(2))
        strSendErrors = CLN__STD.NTSCStr(prmls(10))
        Return CBool(ret)
      End If

      ' With the NoPageBreak setting at its default of "0", bSaltoPagina is True, and any non-zero
      ' setting makes it False. The value is passed unchanged to both StampaOpenoffice and
      ' StampaWord.
      Dim bSaltoPagina As Boolean = Not CBool(oCldStwo.GetSettingBus("BS--LSEL", "OPZIONI", ".", "NoPageBreak", "0", " ", "0"))

      ' The run's options are copied into instance fields, where they remain after this call
      ' returns.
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

      ' Validation runs before any file, Word instance or data is touched, so a False return here
      ' leaves nothing half-done.
      If Not TestPreElaboraBn__lsel(strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab) Then
        Return False
      End If

      ' dtbDatiDot is filled with the model's properties here and is used only later, as an
      ' argument to oSend.Invia.
      GetProprietaDot(strModello, dtbDatiDot)
      dtStswDataElab = CLN__STD.NTSCDate(strDtElab)

      'estensione del modello da elaborare
      strExtDot = RitornaExtByVers(strModello)
      ' Only a single-file target gets its extension forced to match the model; a mass-mode folder
      ' is left as it is.
      If strTipofile = "U" Then
        ' Example: "C:\v1.2\lettera" has its last dot before its last backslash, so the extension
        ' from RitornaExtByVers is appended; "C:\out\lettera.txt" has ".txt" replaced by that
        ' extension.
        If strFileOut.LastIndexOf(".") <= strFileOut.LastIndexOf("\") Then
          strFileOut = strFileOut + strExtDot
        Else
          strFileOut = strFileOut.Substring(0, strFileOut.LastIndexOf(".")) + strExtDot
        End If
      End If

      ' A path with no drive colon and no "\\" UNC prefix counts as relative and is placed under
      ' oApp.OfficeDir; for example "lettera.doc" becomes OfficeDir & "\lettera.doc".
      If strFileOut <> "" And InStr(strFileOut, ":") = 0 And InStr(strFileOut, "\\") = 0 Then
        strFileOut = oApp.OfficeDir + "\" + strFileOut
      End If

      'valuto se inviare in cc al ruolo del destinatario
      dtbSorgente = RitornaDatiDaElaborare_Bn__lsel(True, bStawckRuolodest, bStawckDestconruolo, strStawCodruolo)
      ' With no source table there is nothing to merge, so the run stops before printing, CRM
      ' writes or sending.
      If dtbSorgente Is Nothing Then
        Return False
      End If

      ' "C" selects customers, keyed and ordered by an_conto, with bSegType False; any other value
      ' selects leads by le_codlead with bSegType True, and the flag is later passed to
      ' GetTipoSend and Invia.
      If strElseTipocl = "C" Then
        bSegType = False
        strWhere = "an_conto"
        strCampoOrderBy = "an_conto"
      Else
        bSegType = True
        strWhere = "le_codlead"
        strCampoOrderBy = "le_codlead"
      End If

      ' bAnnoSerie is True only for the single-file mode and is passed through to the print
      ' routine.
      If strTipofile = "U" Then ' file unico
        bAnnoSerie = True
      Else
        bAnnoSerie = False
      End If

      ' In VB, And binds tighter than Or, so a .ott model always takes the OpenOffice route, a
      ' .dotx model takes it only when the DOTX_No_Word setting is non-zero (its default -1
      ' qualifies), and every other model goes to Word.
      If strModello.Substring(strModello.Length - 4).ToUpper = ".OTT" Or strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" And CLN__STD.NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0 Then
        StampaOpenoffice(dtbSorgente, strModello, strFileOut, strWhere, bAnnoSerie, bSaltoPagina, bModifWordAfter, strCampoOrderBy, dtbDx)
        If bModifWordAfter Then
          If bSend Then
            ' The reminder names Word for a .dotx model and OpenOffice/LibreOffice for a .ott
            ' model, since either may have been used to print on this route.
            If strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" Then
              ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588731378157295, "Chiudere Word e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
            Else
              ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130588731362306242, "Chiudere Openoffice/Libreoffice e questa finestra al termine delle modifiche da eseguire su documento appena creato per far partire l'invio automatico del file")))
            End If
          End If
        End If
      Else
        ' If ApreWord returns False, nothing is printed, but the CRM generation, sending and
        ' publication steps below still run.
        If ApreWord() Then
          StampaWord(dtbSorgente, strModello, strFileOut, strWhere, bAnnoSerie, bSaltoPagina, bModifWordAfter, strCampoOrderBy, dtbDx)
          If bModifWordAfter Then
            If bSend Then
              ' The reminder goes out only when the document is left open for editing and sending
              ' was requested, so the user knows the send waits for Word to close.
              ThrowRemoteEvent(New NTSEventArgs("MSG_EXCLAMATION", oApp.Tr(Me, 128738053271189646, "Chiudere Microsoft WORD e questa finestra al termine delle modifiche da eseguire su word per far partire l'invio automatico del file")))
            End If
          Else
            ' Word is closed right away only when the user will not edit the result; otherwise it
            ' is left open for the user.
            ChiudeWord()
          End If
        End If
      End If


      'genera opportunit e crm attivit
      GeneraOpportunCract(bStawGeneraOpportun, _
                          bStawGeneraCract, _
                          strElseTipocl, _
                          bStawckRuolodest, _
                          bStawckDestconruolo, _
                          strStawOp_Oggetto, _
                          strStawOp_Codart, _
                          strStawOp_Opinc, _
                          nStawOp_Codperv, _
                          nStawOp_Codtopp, _
                          nStawOp_Codcamp, _
                          strStawCa_Oggetto, _
                          nStawCa_Codtaco, _
                          strStawCa_Dataperv, _
                          dStawCa_Oraprev, _
                          strStawCa_Opincpr, _
                          lModuliDittaDitt, _
                          lModuliExtDittaDitt, _
                          dtbSorgente)

      ' Like the GeneraOpportunCract call above, this runs on the same dtbSorgente whether or not
      ' a document was printed.
      ScriviCract(dtbSorgente, strStawCa_Opincpr)

      'dovr pubblicarle dopo l'invio
      dttPubblica = dtbDx.Copy

      'aggiunge campi necessari alla pubblicazione sul crm
      dttPubblica.Columns.Add("tipork", GetType(String))
      ' The publication columns are added only to the copy in dttPubblica; the copy was taken
      ' before the PDF renaming and the xx_ columns below, so those later changes to dtbDx do not
      ' appear in it.
      dttPubblica.Columns.Add("anno", GetType(Integer))
      dttPubblica.Columns.Add("serie", GetType(String))
      dttPubblica.Columns.Add("numero", GetType(Integer))

      ' Everything from here on runs only when sending was requested; publication is still
      ' signalled afterwards in either case.
      If bSend Then
        ' The "SEND_____:" prefix marks this event as a send-progress notice rather than an error
        ' text.
        ThrowRemoteEvent(New NTSEventArgs("SEND_____: Inizio invio documenti", ""))
        ' The sender is created at run time from the BE__STWO and BE__SEND libraries; on failure,
        ' any error text is shown and the method returns False after the documents have already
        ' been generated.
        If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BE__SEND", oSendTmp, strErr, False, "", "") Then
          If strErr <> "" Then
            ThrowRemoteEvent(New NTSEventArgs("", strErr))
          End If
          Return False
        End If
        oSend = CType(oSendTmp, CLE__SEND)
        ' oSend's remote events are routed through GestisciEventiEntity only for the length of the
        ' Invia call; the handler is removed again right after it.
        AddHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity

        oSend.Init(oApp, Nothing, Nothing, "", False, "", "")
        ' Conversion happens only for send types " " and "S" with bConvPdf set; with " ", each row
        ' is converted only if GetTipoSend returns "S" for that row's conto, while "S" converts
        ' every row.
        If (strSendTipo = " " Or strSendTipo = "S") And bConvPdf Then
          For Each drCnv As DataRow In dtbDx.Rows
            If strSendTipo = " " Then
              If oCldStwo.GetTipoSend(strDittaCorrente, CLN__STD.NTSCInt(drCnv("conto")), bSegType) <> "S" Then
                Continue For
              End If
            End If
            strFiledapubbl = CLN__STD.NTSCStr(drCnv("file")).Trim
            Dim strExtFile As String

            ' Example: "C:\x\a.docx" has "DOCX" as its last four characters, so five are removed
            ' and the name becomes "C:\x\a.PDF"; "a.doc" and "a.odt" lose four.
            strExtFile = strFiledapubbl.Substring(strFiledapubbl.Length - 4).ToUpper
            If strExtFile = ".DOC" Then
              'Lo trasformo in pdf per poter registrare file pdf nella versione pubblicata
              strFiledapubbl = strFiledapubbl.Substring(0, strFiledapubbl.Length - 4) & ".PDF"
              DocToPdf(CLN__STD.NTSCStr(drCnv("file")), strFiledapubbl)
            ElseIf strExtFile = "DOCX" Then
              'Lo trasformo in pdf per poter registrare file pdf nella versione pubblicata
              strFiledapubbl = strFiledapubbl.Substring(0, strFiledapubbl.Length - 5) & ".PDF"
              DocToPdf(CLN__STD.NTSCStr(drCnv("file")), strFiledapubbl)
            ElseIf strExtFile = ".ODT" Then
              'Lo trasformo in pdf per poter registrare file pdf nella versione pubblicata
              strFiledapubbl = strFiledapubbl.Substring(0, strFiledapubbl.Length - 4) & ".PDF"
              OdtToPdf(CLN__STD.NTSCStr(drCnv("file")), strFiledapubbl)
            End If
            ' The row now points at the PDF for sending; if the extension matched none of the
            ' cases, it keeps its trimmed original name.
            drCnv("file") = strFiledapubbl
          Next
        End If

        ' With PEC enabled, the user name is temporarily set to strPec for the send; it is
        ' restored after Invia and again in Finally, in case Invia throws.
        If bUsaPec Then
          oApp.User.Nome = strPec
        End If

        'Metto i due nuovi campi per parametrizzare l'invio
        dtbDx.Columns.Add("xx_inviaatipo", GetType(String))
        dtbDx.Columns.Add("xx_inviaaemail", GetType(String))

        For Each dr As DataRow In dtbDx.Rows
          dr("xx_inviaatipo") = strTipoInviaA
          dr("xx_inviaaemail") = strInviaA
        Next


        ' Invia receives the file rows (PDF names included), the model properties and the
        ' customer-or-lead flag computed above.
        oSend.Invia(strDittaCorrente, strSendTipo, dtbDx, strSendOggetto, dtbDatiDot, bSendRiceviconferma, bSendAgente, bSegType, strSendErrors, "<html><body></body></html>", strStawCodruolo, False, False, "", strPrgParent, bModaleOutlook)
        RemoveHandler oSend.RemoteEvent, AddressOf GestisciEventiEntity
        If bUsaPec Then
          oApp.User.Nome = strBkpUser
        End If

      End If

      ' The "PUBBLICA_:" event is raised after every successful run, whether or not anything was
      ' sent.
      ThrowRemoteEvent(New NTSEventArgs("PUBBLICA_:", ""))

      Return True

    Catch ex As Exception
      ' Errors are rethrown or reported as in the other methods; either way the Finally block
      ' still restores the user name.
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      End If
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    Finally
      ' This restore covers exits caused by exceptions as well as normal completion.
      If bUsaPec Then
        oApp.User.Nome = strBkpUser
      End If
    End Try
  End Function


  '*******************************************************************
  Public Overridable Function GeneraFileBncrstam(strTipofile As String, _
                                                  strModello As String, _
                                                  ByRef strFileOut As String, _
                                                  bModifWordAfter As Boolean, _
                                                  strDtElab As String, _
                                                  bSend As Boolean, _
                                                  strSendTipo As String, _
                                                  strSendOggetto As String, _
                                                  bSendRiceviconferma As Boolean, _
                                                  bSendAgente As Boolean, _
                                                  ByRef strSendErrors As String, _
                                                  bStawGeneraOpportun As Boolean, _
                                                  bStawGeneraCract As Boolean, _
                                                  strElseTipocl As String, _
                                                  bStawckRuolodest As Boolean, _
                                                  bStawckDestconruolo As Boolean, _
                                                  strStawOp_Oggetto As String, _
                                                  strStawOp_Codart As String, _
                                                  strStawOp_Opinc As String, _
                                                  nStawOp_Codperv As Integer, _
                                                  nStawOp_Codtopp As Integer, _
                                                  nStawOp_Codcamp As Integer, _
                                                  strStawCa_Oggetto As String, _
                                                  nStawCa_Codtaco As Integer, _
                                                  strStawCa_Dataperv As String, _
                                                  dStawCa_Oraprev As Decimal, _
                                                  strStawCa_Opincpr As String, _
                                                  lModuliDittaDitt As Integer, _
                                                  lModuliExtDittaDitt As Integer, _
                                                  bStawScriviCract As Boolean, _
                                                  strStawCodruolo As String, _
                                                  bModaleOutlook As Boolean, _
                                                  lModuliSupDittaDitt As Integer) As Boolean
    Try

      ' Forwards all arguments unchanged and adds bConvPdf = False, the same way the short
      ' GeneraFileBn__lsel overload does.
      Return GeneraFileBncrstam(strTipofile, _
                                                  strModello, _
                                                  strFileOut, _
                                                  bModifWordAfter, _
                                                  strDtElab, _
                                                  bSend, _
                                                  strSendTipo, _
                                                  strSendOggetto, _
                                                  bSendRiceviconferma, _
                                                  bSendAgente, _
                                                  strSendErrors, _
                                                  bStawGeneraOpportun, _
                                                  bStawGeneraCract, _
                                                  strElseTipocl, _
                                                  bStawckRuolodest, _
                                                  bStawckDestconruolo, _
                                                  strStawOp_Oggetto, _
                                                  strStawOp_Codart, _
                                                  strStawOp_Opinc, _
                                                  nStawOp_Codperv, _
                                                  nStawOp_Codtopp, _
                                                  nStawOp_Codcamp, _
                                                  strStawCa_Oggetto, _
                                                  nStawCa_Codtaco, _
                                                  strStawCa_Dataperv, _
                                                  dStawCa_Oraprev, _
                                                  strStawCa_Opincpr, _
                                                  lModuliDittaDitt, _
                                                  lModuliExtDittaDitt, _
                                                  bStawScriviCract, _
                                                  strStawCodruolo, _
                                                  bModaleOutlook, _
                                                  lModuliSupDittaDitt, False)
    Catch ex As Exception
      ' Any exception from the forwarded call is rethrown as NTSException or reported as an event,
      ' in which case the result is False.
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      End If
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

End Class
#End If
