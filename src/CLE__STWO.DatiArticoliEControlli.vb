' Prepares and checks CRM document printing: it fills in image placeholders before the base class
' replaces them, loads the rows to print, validates codes typed in edit fields against lookup
' tables, and checks a Word template and output path before an elaboration. Loading takes a sort
' column and a grouping column from the two mapping methods. It passes them, with the strQuery and
' strSelectEx fields, to oCldStwo.GetDataBnmglsar. The validators share one contract: a zero or
' empty code is accepted with an empty description, a known code returns its description through
' strDescr, and an unknown one sets strErr and returns False. Most methods pass failures to
' GestError, then throw an NTSException when GestErrorCallThrow is true or otherwise raise the
' message as a remote event.
Imports System.io
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports System.Data


Partial Public Class CLE__STWO
    Inherits CLE__WORD

#Region " Stampe Open Office o Word nel CRM "


    ''' <summary>
    ''' Adds a default size to a bare image placeholder before the base-class substitution does the
    ''' actual replacement.
    ''' </summary>
    Public Overridable Function StampaOpenoffice_SostituisciCampoIMGBnmglsar(ByRef dtr As DataRow, ByVal strCampo As String, ByVal strDocDir As String) As String
        Dim strValore As String = " "
        Dim parametro() As String = Nothing

        Try
            ' The first character is dropped and every "}" removed, so only the inside of the
            ' braces is split; for example "{@ar_foto@}" gives "@ar_foto@", which is a single
            ' part.
            Dim parametroImg As String = strCampo.Substring(1).Replace("}", "")

            parametro = parametroImg.Split(";"c)

            ' Any field that already holds a ";" is passed on unchanged, whatever options it
            ' carries; only a field with no options gets the default size appended.
            If parametro.Length > 1 Then
                '3° versione campi immagine: {IMG;altezza][;larghezza]} 
                'Ho scritto le misure, uso quelle, idipendentemente dalla gestione dell'altezza con il parametro
            Else
                '1° versione: {@nomecampo@}
                '2° versione: {@nomecampo@;altezza}
                strCampo = strCampo.Replace("}", "") & ";IMG;" & nAltezzaGif.ToString & ";" & nAltezzaGif.ToString & "}"
            End If
            ' A bare field reaches the base class with nAltezzaGif as both sizes: with nAltezzaGif
            ' = 60, "{@ar_foto@}" becomes "{@ar_foto@;IMG;60;60}".
            strValore = MyBase.StampaOpenoffice_SostituisciCampoIMG(dtr, strCampo, strDocDir)
        Catch ex As Exception
            ' Unlike the other methods here, errors are always rethrown and never raised as an
            ' event.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
        Return strValore
    End Function

    ''' <summary>
    ''' Returns Nothing when the data-layer call fails, or when bAvvisa is set and no row is found;
    ''' with bAvvisa False an empty table is returned as it is.
    ''' </summary>
    Public Overridable Function RitornaDatiDaElaborare_Bnmglsar(ByVal bAvvisa As Boolean, ByVal nOrdinamento As Int32, ByVal nTipoRaggruppamento As Int32, ByVal bRaggruppa As Boolean) As DataTable
        Dim dtRetElab As DataTable = Nothing
        Dim strOrdinamento As String
        Dim strRaggruppamento As String

        Try
            ' Both column names come from the numeric options; for example, with strPrgParent
            ' "BNMGSTLI", nOrdinamento 2 and nTipoRaggruppamento 1 give "ar_descr" and
            ' "ar_sotgru".
            strOrdinamento = Me.RitornaOrdinamento_Bnmglsar(strPrgParent, nOrdinamento)
            strRaggruppamento = Me.RitornaRaggruppamento_Bnmglsar(strPrgParent, nTipoRaggruppamento)

            ' strQuery and strSelectEx are class fields set outside this method; a grouping option
            ' of 0 reaches this call as an empty string.
            If Not oCldStwo.GetDataBnmglsar(strDittaCorrente, strQuery, strSelectEx, strOrdinamento, strRaggruppamento, bRaggruppa, dtRetElab) Then
                Return Nothing
            End If

            ' The warning goes back as a remote event, and returning Nothing lets the caller tell
            ' this case apart from a table it should print.
            If bAvvisa AndAlso dtRetElab.Rows.Count = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053128745686, "Nessun documento da stampare")))
                Return Nothing
            End If

        Catch ex As Exception
            ' When GestErrorCallThrow is false the error is only raised as an event, and the
            ' method goes on to return whatever dtRetElab holds, possibly Nothing.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        Return dtRetElab
    End Function
    ''' <summary>
    ''' Maps the sort option to a column: options 0 and 1, and any unknown value, sort by ar_codart,
    ''' and option 2 sorts by ar_descr.
    ''' </summary>
    Public Overridable Function RitornaOrdinamento_Bnmglsar(ByVal strPrgParten As String, ByVal nOrdinamento As Int32) As String
        Try
            ' The branch is chosen on the strPrgParent field; only option 3 differs between the
            ' branches, giving sta_progr for "BNMGSTLI" and lsa_riga otherwise.
            If strPrgParent = "BNMGSTLI" Then
                Select Case nOrdinamento
                    Case 0
                        Return "ar_codart"
                    Case 1
                        Return "ar_codart"
                    Case 2
                        Return "ar_descr"
                    Case 3
                        Return "sta_progr"
                    Case Else
                        Return "ar_codart"
                End Select
            Else
                Select Case nOrdinamento
                    Case 0
                        Return "ar_codart"
                    Case 1
                        Return "ar_codart"
                    Case 2
                        Return "ar_descr"
                    Case 3
                        Return "lsa_riga"
                    Case Else
                        Return "ar_codart"
                End Select
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        ' Reached only after an error was reported as an event, so the caller then receives an
        ' empty sort column.
        Return ""
    End Function
    ''' <summary>
    ''' Maps the grouping option to a column; 0 and any value outside 1 to 4 give an empty string.
    ''' </summary>
    Public Overridable Function RitornaRaggruppamento_Bnmglsar(ByVal strPrgParten As String, ByVal nTipoRaggruppamento As Int32) As String
        Try
            ' Only option 1 depends on strPrgParent, giving ar_sotgru for "BNMGSTLI" and ar_gruppo
            ' otherwise; options 2, 3 and 4 give ar_forn, ar_codmarc and ar_famprod in both
            ' branches.
            If strPrgParent = "BNMGSTLI" Then
                Select Case nTipoRaggruppamento
                    Case 0
                        Return ""
                    Case 1
                        Return "ar_sotgru"
                    Case 2
                        Return "ar_forn"
                    Case 3
                        Return "ar_codmarc"
                    Case 4
                        Return "ar_famprod"
                    Case Else
                        Return ""
                End Select
            Else
                Select Case nTipoRaggruppamento
                    Case 0
                        Return ""
                    Case 1
                        Return "ar_gruppo"
                    Case 2
                        Return "ar_forn"
                    Case 3
                        Return "ar_codmarc"
                    Case 4
                        Return "ar_famprod"
                    Case Else
                        Return ""
                End Select
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

        Return ""
    End Function
#End Region
    
    ''' <summary>
    ''' Checks a company role code against table TABRUAZ and returns its description.
    ''' </summary>
    Public Overridable Function edCodruolo_Validated(ByVal strCod As String, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""

        Try

            ' "0" counts as no role: it is accepted and clears the description without any lookup,
            ' while every other value, an empty string included, is looked up.
            If strCod <> "0" Then
                If Not oCldStwo.ValCodiceDb(strCod, strDittaCorrente, "TABRUAZ", "S", strDesc, Nothing, "", "", "") Then
                    strErr = (oApp.Tr(Me, 128738053595011206, "Codice ruolo aziendale inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If

            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            ' If the error is not rethrown, the function falls off its end and so returns False,
            ' the Boolean default, leaving strDescr as it was.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Follows the same contract as the role check but looks up articles in ARTICO, and here the
    ''' empty string, not "0", means no code.
    ''' </summary>
    Public Overridable Function edOp_Codart_Validated(ByVal strCod As String, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""

        Try

            If strCod <> "" Then
                If Not oCldStwo.ValCodiceDb(strCod, strDittaCorrente, "ARTICO", "S", strDesc, Nothing, "", "", "") Then
                    strErr = (oApp.Tr(Me, 128738053628941326, "Codice articolo inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If

            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' The operator is looked up through LegOrgaDitt on oCleComm cast to CLELBMENU, not through
    ''' ValCodiceDb.
    ''' </summary>
    Public Overridable Function edOp_Opinc_Validated(ByVal strCod As String, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""

        Try
            If strCod <> "0" Then
                If Not CType(oCleComm, CLELBMENU).LegOrgaDitt(strDittaCorrente, strCod, False, strDesc, strErr) Then
                    ' Whatever message LegOrgaDitt left in strErr is replaced by this fixed text.
                    strErr = (oApp.Tr(Me, 128738053668656766, "Codice operatore incaricato inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If
            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Numeric code: 0 means none, and any other value is turned into text for the lookup in
    ''' TABTOPP.
    ''' </summary>
    Public Overridable Function edOp_Codtopp_Validated(ByVal nCod As Int32, ByRef strDescr As String, ByRef strErr As String) As Boolean
       Dim strDesc As String = ""

        Try

            If NTSCInt(nCod) <> 0 Then
                If Not oCldStwo.ValCodiceDb(NTSCStr(nCod), strDittaCorrente, "TABTOPP", "N", strDesc, Nothing, "", "", "") Then
                    strErr = (oApp.Tr(Me, 128738053701492366, "Codice tipo opportunità inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If

            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function
    ''' <summary>
    ''' Same numeric pattern as the opportunity-type check, against TABPERV.
    ''' </summary>
    Public Overridable Function edOp_Codperv_Validated(ByVal nCod As Int32, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""

        Try

            If NTSCInt(nCod) <> 0 Then
                If Not oCldStwo.ValCodiceDb(NTSCStr(nCod), strDittaCorrente, "TABPERV", "N", strDesc, Nothing, "", "", "") Then
                    strErr = (oApp.Tr(Me, 128738053734171606, "Codice modalità di acquisizione inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If

            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Same numeric pattern again, against TABCAMP.
    ''' </summary>
    Public Overridable Function edOp_Codcamp_Validated(ByVal nCod As Int32, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""

        Try

            If NTSCInt(nCod) <> 0 Then
                If Not oCldStwo.ValCodiceDb(NTSCStr(nCod), strDittaCorrente, "TABCAMP", "N", strDesc, Nothing, "", "", "") Then
                    strErr = (oApp.Tr(Me, 128738053762629126, "Codice campagna commerciale inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If

            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Besides existing in TABTACO, the code must point to a row flagged as forecast.
    ''' </summary>
    Public Overridable Function edCa_Codtaco_Validated(ByVal nCod As Int32, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""
        Dim dt As New DataTable

        Try

            If NTSCInt(nCod) <> 0 Then
                ' dt is passed so the matching row is available, and its first row is read right
                ' after this call.
                If Not oCldStwo.ValCodiceDb(NTSCStr(nCod), strDittaCorrente, "TABTACO", "N", strDesc, dt, "", "", "") Then
                    strErr = (oApp.Tr(Me, 128738053894596966, "Codice tipo attività/contatto inesistente."))
                    Return False
                End If
                ' Only a tb_prevcons value of "S" passes; any other value, blank included, rejects
                ' a code that does exist.
                If NTSCStr(dt.Rows(0)("tb_prevcons")) <> "S" Then
                    strErr = (oApp.Tr(Me, 129018826863848369, "Il tipo attività/contatto (generazione nuova Attività) indicato" & vbCrLf & "deve essere di tipo 'Previsionale'."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If

            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    ''' <summary>
    ''' Uses the same LegOrgaDitt lookup as the assigned-operator check, here for the planned
    ''' operator.
    ''' </summary>
    Public Overridable Function edCa_Opincpr_Validated(ByVal strCod As String, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim strDesc As String = ""

        Try
            If strCod <> "0" Then
                If Not CType(oCleComm, CLELBMENU).LegOrgaDitt(strDittaCorrente, strCod, False, strDesc, strErr) Then
                    strErr = (oApp.Tr(Me, 128738053863794046, "Codice oper. incaricato previsto inesistente."))
                    Return False
                End If
                strDescr = strDesc
            Else
                strDescr = ""
            End If
            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

    '*  ----   FUNZIONE DI CARICAMENTO DATI PER SINGOLO REPORT "LISTINO VENDITA"  ----------------------------------*

    Public Overridable Function TestPreElaboraBn__lsel(ByVal strTipofile As String, ByVal strModello As String, ByVal strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String) As Boolean

        ' Each failed check raises its message as a remote event and returns False, so only the
        ' first problem found is reported.
        Try
            If strModello.Trim = "" Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052356203694, "Indicare il nome del modello di word da utilizzare")))
                Return False
            End If

            If Not File.Exists(strModello) Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052594372094, "Modello di word inesistente o directory non raggiungibile")))
                Return False
            End If

            ' For "U" strFileOut is handled as a file path and must be filled in; for "M" it is
            ' handled as a folder.
            If strTipofile = "U" And strFileOut = "" Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052901257934, "Inserire il nome del file da creare")))
                Return False
            End If

            ' For "M" the folder itself must exist; for "U" the folder is taken from the file path
            ' by GetPercorsoDaFile. Any other strTipofile skips both checks.
            If strTipofile = "M" Then
                If Not Directory.Exists(strFileOut) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050000770763674, "Cartella per il nome del file da creare inesistente")))
                    Return False
                End If
            ElseIf strTipofile = "U" Then
                If Not Directory.Exists(GetPercorsoDaFile(strFileOut)) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129049950553510199, "Cartella per il nome del file da creare inesistente")))
                    Return False
                End If
            End If

            ' The trailing backslash is checked only after the folder is found, so an existing
            ' folder written without its final "\" still fails here.
            If strTipofile = "M" And Right(strFileOut, 1) <> "\" Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050003792984928, "Inserire la cartella per il nome del file da creare")))
                Return False
            End If

            ' Controllo che dotx o dot possano essere utilizzati solo da word 2007
            If dWordVersion < 12 Then
                ' Below version 12 a .dotx template and a .docx output are each refused outright;
                ' the length guards keep Substring from failing on names shorter than the
                ' extension.
                If strModello.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098358107784, "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007")))
                        Return False
                    End If
                End If

                If strFileOut.Length >= 5 Then
                    If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098377030611, "Impossibile generare file docx se non si ha installato Microsoft Word 2007")))
                        Return False
                    End If
                End If
            Else
                ' From version 12 on, only mixed pairs are refused: template "list.dotx" with
                ' output "out.doc" is stopped here, while "list.dotx" with "out.docx" passes
                ' because "docx" is not ".doc".
                If strModello.Length >= 5 And strFileOut.Length >= 4 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909417149160, "Impossibile impostare un modello dotx e generare file doc")))
                        Return False
                    End If
                End If

                ' The ".dot" test reads four characters, so "list.dotx" yields "dotx" and never
                ' matches; a .dot template with a .doc output, or names with neither extension,
                ' pass both checks.
                If strModello.Length >= 4 And strFileOut.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909439027380, "Impossibile impostare un modello dot e generare file docx")))
                        Return False
                    End If
                End If
            End If


            ' devo tornare il controllo al caller
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

End Class
