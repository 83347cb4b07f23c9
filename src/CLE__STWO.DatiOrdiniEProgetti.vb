' Checks settings and generates documents from Word or OpenOffice templates for several print
' programs, and supplies helpers for path splitting, image-field rewriting and "PD" counter calls.
' GeneraFileBnpmprog drives the main flow. It validates through TestPreElaboraBnpmprog, completes
' the output path, loads rows through oCldStwo using the shared strDittaCorrente, strQuery and
' strSelectEx fields, and passes the table to StampaOpenoffice or StampaWord.
' RitornaDatiDaElaborare_Bnorconf picks a loader from strPrgParent using the same shared fields.
' Validation problems raise a message event and return False or Nothing. Errors in every method
' except the image-field one are rethrown or raised as events, depending on GestErrorCallThrow.
Imports System.Data.oledb
Imports Microsoft.VisualBasic.compilerservices
Imports Microsoft.Office.Interop
Partial Public Class CLE__STWO
    Inherits CLE__WORD

#Region " Dichiarazioni "
#End Region

#Region " Override "
    ''' <summary>
    ''' Splits FullPath at whichever of "\", "/" or ":" comes last, using 1-based InStrRev positions
    ''' where 0 means not found. A slash separator is dropped from Path, but a drive colon is kept,
    ''' so "C:a.doc" gives Path "C:" and FileName "a.doc". With no separator at all, Path is the
    ''' current directory and FileName is the whole input. A trailing separator yields an empty
    ''' FileName.
    ''' </summary>
    Public Overridable Sub SeparatePathAndFileName(ByVal FullPath As String, ByRef Path As String, ByRef FileName As String)
        '---------------------------------------------------------------------------------------------
        'Quando sono su M 'o U allora il nome ds file da creare non e' completo 
        'e quindi se non gli impongo di prenderlo direttemente da Full 
        'ritorna sempre una directory che copia in examples

        Try
            Dim nIdx As Integer = 0
            Dim nFirstIdx As Integer = 0
            Dim bGotByLabel As Boolean

            ' Example "C:\Docs\a.doc": "\" is at 8, "/" at 0 and ":" at 2, so nIdx stays 8, Path
            ' becomes "C:\Docs" and FileName "a.doc".
            nIdx = InStrRev(FullPath, "\")
            nFirstIdx = InStrRev(FullPath, "/")
            If nFirstIdx > nIdx Then
                nIdx = nFirstIdx
            End If

            ' The colon is tested last, so it wins only when no slash follows it; bGotByLabel then
            ' tells the split below to keep the colon in Path.
            nFirstIdx = InStrRev(FullPath, ":")
            If nFirstIdx > nIdx Then
                nIdx = nFirstIdx
                bGotByLabel = True
            End If

            ' Zero means none of the three separators occurs, so the input is taken as a bare file
            ' name.
            If nIdx = 0 Then
                Path = CurDir()
                FileName = FullPath
            Else
                If bGotByLabel Then
                    Path = Microsoft.VisualBasic.Left(FullPath, nIdx)
                Else
                    ' Subtracting one removes the separator itself from Path.
                    Path = Microsoft.VisualBasic.Left(FullPath, nIdx - 1)
                End If
                FileName = Microsoft.VisualBasic.Mid(FullPath, nIdx + 1)
            End If

        Catch Err As Exception
            ' When the error is raised as an event instead of thrown, Path and FileName keep
            ' whatever was assigned before the failure.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Normalises an image placeholder before handing it to the base-class replacement. Names
    ''' prefixed with mo_codart., det_codart. or nnr_codart. are reduced to bare ar_gif1 or ar_gif2,
    ''' and the field is rebuilt with an IMG tag and two sizes. Errors are always rethrown as
    ''' NTSException, with no event path.
    ''' </summary>
    Public Overridable Function StampaOpenoffice_SostituisciCampoIMGBnorconf(ByRef dtr As DataRow, ByVal strCampo As String, ByVal strDocDir As String) As String

        Dim strImage As String = " "
        Dim strCampoTmp As String = ""
        Dim strSpezzataCampoOFF() As String = Nothing

        Try

            ' Substring(1) drops the first character, the opening brace, and every "}" is removed,
            ' so "{mo_codart.ar_gif1;IMG}" splits into "mo_codart.ar_gif1" and "IMG". An empty
            ' strCampo makes Substring throw.
            strSpezzataCampoOFF = strCampo.Substring(1).Replace("}", "").Split(";"c)
            strCampoTmp = strSpezzataCampoOFF(0)

            ' Only these exact names are mapped; any other field name passes through unchanged.
            If strCampoTmp = "mo_codart.ar_gif1" Then strCampoTmp = "ar_gif1"
            If strCampoTmp = "mo_codart.ar_gif2" Then strCampoTmp = "ar_gif2"


            If strCampoTmp = "det_codart.ar_gif1" Then strCampoTmp = "ar_gif1"
            If strCampoTmp = "det_codart.ar_gif2" Then strCampoTmp = "ar_gif2"
            If strCampoTmp = "nnr_codart.ar_gif1" Then strCampoTmp = "ar_gif1"
            If strCampoTmp = "nnr_codart.ar_gif2" Then strCampoTmp = "ar_gif2"

            ' When both sizes follow the name, parts 2 and 3 carry the image size into the rebuilt
            ' field. For example, "{mo_codart.ar_gif1;IMG;40;30}" becomes "{ar_gif1;IMG;40;30}".
            If strSpezzataCampoOFF.Length > 3 Then
                'Nel caso differente è solo su Excel
                strCampo = "{" & strCampoTmp & ";IMG;" & strSpezzataCampoOFF(2) & ";" & strSpezzataCampoOFF(3) & "}"
            Else
                ' A field without both sizes gets nAltezzaGif as both sizes.
                strCampo = "{" & strCampoTmp & ";IMG;" & nAltezzaGif.ToString & ";" & nAltezzaGif.ToString & "}"
            End If
            ' The base method sees only the rebuilt field, so any parts beyond the first four in
            ' the original are dropped.
            strImage = MyBase.StampaOpenoffice_SostituisciCampoIMG(dtr, strCampo, strDocDir)

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

        End Try

        Return strImage

    End Function

    ''' <summary>
    ''' Loads the rows to print, choosing the loader from strPrgParent: BNCRGSOF and BNPABOLL have
    ''' their own loaders, and any other value uses GetDataBnorconf. All three read
    ''' strDittaCorrente, strQuery and strSelectEx, so these must be set first. Nothing is returned
    ''' when the loader returns False, when an error is raised as an event, or when bAvvisa is True
    ''' and no row came back, after a message. With bAvvisa False, an empty table is returned as is.
    ''' </summary>
    Public Overridable Function RitornaDatiDaElaborare_Bnorconf(ByVal bAvvisa As Boolean) As DataTable

        Dim dtbTemp As DataTable = Nothing

        Try

            If strPrgParent = "BNCRGSOF" Then
                If Not oCldStwo.GetDataBncrgsof(strDittaCorrente, strQuery, strSelectEx, dtbTemp) Then
                    Return Nothing
                End If
                If bAvvisa AndAlso dtbTemp.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128934986699886842, "Nessuna offerta da stampare")))
                    Return Nothing
                End If

            ElseIf strPrgParent = "BNPABOLL" Then
                If Not oCldStwo.GetDataBnpaboll(strDittaCorrente, strQuery, strSelectEx, dtbTemp) Then
                    Return Nothing
                End If
                If bAvvisa AndAlso dtbTemp.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129718765547840696, "Nessuna parcella/avviso di parcella da stampare")))
                    Return Nothing
                End If

            Else
                If Not oCldStwo.GetDataBnorconf(strDittaCorrente, strQuery, strSelectEx, dtbTemp) Then
                    Return Nothing
                End If
                If bAvvisa AndAlso dtbTemp.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053053067446, "Nessun documento da stampare")))
                    Return Nothing
                End If
            End If

            ' Reached only when the loader succeeded and either rows exist or no warning was
            ' requested.
            Return dtbTemp

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

        ' Reached only when an error was raised as an event instead of thrown.
        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' Checks the model and output settings, raising a message and returning False at the first
    ''' problem. For "U", strFileOut must be a file name whose folder exists. For "M", it must be an
    ''' existing folder ending with "\". "P" skips the model name and existence checks. The
    ''' extension rules depend on dWordVersion and compare the last four or five characters,
    ''' lower-cased.
    ''' </summary>
    Public Overridable Function TestPreElaboraBnpmprog(ByVal strTipofile As String, ByVal strModello As String, ByVal strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String) As Boolean

        Try
            ' A blank model is accepted only when strTipofile is "P".
            If strModello.Trim = "" And strTipofile <> "P" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678172743180, "Indicare il nome del modello di word da utilizzare")))
                Return False
            End If

            If System.IO.File.Exists(strModello) = False And strTipofile <> "P" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678190198416, "Modello di word inesistente o directory non raggiungibile")))
                Return False
            End If

            If (strTipofile = "U" And strFileOut = "") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678209212848, "Inserire il nome del file da creare")))
                Return False
            End If


            If strTipofile = "M" Then
                If Not System.IO.Directory.Exists(strFileOut) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678231811968, "Cartella per il nome del file da creare inesistente")))
                    Return False
                End If
            ElseIf strTipofile = "U" Then
                If Not System.IO.Directory.Exists(GetPercorsoDaFile(strFileOut)) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678257528208, "Cartella per il nome del file da creare inesistente")))
                    Return False
                End If
            End If


            ' Checked after the existence test, so an existing folder given without the trailing
            ' "\" is still rejected.
            If strTipofile = "M" And Microsoft.VisualBasic.Right(strFileOut, 1) <> "\" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678278412912, "Inserire la cartella per il nome del file da creare")))
                Return False
            End If

            ' Below version 12, .dotx models and .docx outputs are refused; for example, model
            ' "x.dotx" with dWordVersion 11 stops here.
            If dWordVersion < 12 Then
                If strModello.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678308337264, "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007")))
                        Return False
                    End If
                End If

                If strFileOut.Length >= 5 Then
                    If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678332494944, "Impossibile generare file docx se non si ha installato Microsoft Word 2007")))
                        Return False
                    End If
                End If
            Else
                ' From version 12 up, .dotx with .doc and .dot with .docx are rejected. The length
                ' guards keep Substring from receiving a negative start index, so an output name
                ' without an extension skips these pairings.
                If strModello.Length >= 5 And strFileOut.Length >= 4 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678352912080, "Impossibile impostare un modello dotx e generare file doc")))
                        Return False
                    End If
                End If
                If strModello.Length >= 4 And strFileOut.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491678380498592, "Impossibile impostare un modello dot e generare file docx")))
                        Return False
                    End If
                End If
            End If

            Return True

        Catch Err As Exception
            ' When the error is raised as an event, the function ends without a Return and so
            ' yields False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Generates project documents from a template. After validation, it stores the elaboration
    ''' date in dtStswDataElab, sets lProg to -1 and, for "U", completes the output path. It then
    ''' loads rows through GetDataBnpmprog with every filter argument plus stredCodprog and bModPm,
    ''' and prints them. strFileOut is ByRef, so the caller receives the completed path.
    ''' </summary>
    Public Overridable Function GeneraFileBnpmprog(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal strDtElab As String,
                                                   ByVal lDacomm As Integer, ByVal lAcomm As Integer, ByVal lCliente As Integer, ByVal strTipocomm As String, ByVal bStatocomm0 As Boolean, ByVal bStatocomm1 As Boolean,
                                                   ByVal bStatocomm2 As Boolean, ByVal bStatocomm3 As Boolean, ByVal bStatocomm4 As Boolean, ByVal strTipoprev As String, ByVal bStatoprev0 As Boolean, ByVal bStatoprev1 As Boolean,
                                                   ByVal bStatoprev2 As Boolean, ByVal bStatoprev3 As Boolean, ByVal bStatoprev4 As Boolean, ByVal bStatoprev5 As Boolean, ByVal nAnno As Integer,
                                                   ByVal lNumero As Integer, ByVal strSerie As String, ByVal strdtDataComp As String) As Boolean

        Dim dtbBnpmprog As New DataTable
        Dim dtbVariabiliPresente As New DataTable
        Dim strExt As String = "" 'Open Office/Word

        Try
            ' TEST VALIDITA' SETTAGGIO P.SHEETS PER IL MODELLO DA STAMPARE E FOLDER OUTPUT DOC GENERATI
            If TestPreElaboraBnpmprog(strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab) = False Then
                Return False
            End If

            'Solo con documenti elettronici allora posso stampare il numero di protocollo.
            dtStswDataElab = NTSCDate(strDtElab)
            lProg = -1

            ' SE GENERAZIONE DI DOCUMENTI
            If strTipofile = "U" Then
                ' For "U", the extension comes from the model through RitornaExtByVers and
                ' replaces any extension typed. Example: "C:\out\report" has no "." after the last
                ' "\" (-1 <= 6), so the extension is appended. In "C:\out\report.doc", ".doc" is
                ' cut off and replaced.
                strExt = RitornaExtByVers(strModello)

                ' A dot inside a folder name, as in "C:\v1.0\report", lies before the last "\" and
                ' so is not taken as an extension.
                If strFileOut.LastIndexOf(".") <= strFileOut.LastIndexOf("\") Then
                    strFileOut = strFileOut & strExt
                Else
                    strFileOut = strFileOut.Substring(0, strFileOut.LastIndexOf(".")) & strExt
                End If

                ' A name with no drive colon and no "\\" is placed under oApp.OfficeDir, so
                ' "report.docx" becomes OfficeDir followed by "\report.docx".
                If strFileOut <> "" And Microsoft.VisualBasic.InStr(strFileOut, ":") = 0 And InStr(strFileOut, "\\") = 0 Then
                    strFileOut = oApp.OfficeDir & "\" & strFileOut
                End If

            End If

            'Estrazione dei dati per documenti Custom
            If Not oCldStwo.GetDataBnpmprog(strDittaCorrente, strQuery, strSelectEx, dtbBnpmprog, bModPm,
                                            lDacomm, lAcomm, lCliente,
                                            strTipocomm, bStatocomm0, bStatocomm1, bStatocomm2, bStatocomm3, bStatocomm4,
                                            strTipoprev, bStatoprev0, bStatoprev1, bStatoprev2, bStatoprev3, bStatoprev4, bStatoprev5,
                                            stredCodprog, nAnno, lNumero, strSerie, strdtDataComp) Then
                ' A failed load ends generation here without a message of its own.
                Return False
            End If

            ' Validation passed but no row matched the filters, so nothing is printed and the
            ' caller gets False.
            If dtbBnpmprog.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129491681434656015, "Nessun documento da stampare")))
                Return False
            End If

            ' OpenOffice handles .ott models, and also .dotx models unless the DOTX_No_Word
            ' setting converts to 0; every other model goes to Word. Both sides of Or are
            ' evaluated, so a model name shorter than five characters makes this test throw.
            If strModello.Substring(strModello.Length - 4).ToUpper = ".OTT" Or
                (strModello.Substring(strModello.Length - 5).ToUpper = ".DOTX" And NTSCInt(oCldStwo.GetSettingBus("OPZIONI", ".", ".", "DOTX_No_Word", "-1", " ", "-1")) <> 0) Then

                StampaOpenoffice(dtbBnpmprog, strModello, strFileOut, "tb_codprog", True, True, bModifWordAfter, "tb_codprog", dtbVariabiliPresente)
            Else
                ' Word printing runs only when ApreWord returns True; either way, the function
                ' goes on to return True.
                If ApreWord() Then StampaWord(dtbBnpmprog, strModello, strFileOut, "tb_codprog", True, True, bModifWordAfter, "tb_codprog", dtbVariabiliPresente)
            End If


            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns LegNuma's result for type "PD" with the given series and year in strDittaCorrente.
    ''' An error raised as an event makes it return 0.
    ''' </summary>
    Public Overridable Function GetNumProt(ByVal strSerie As String, ByVal nAnno As Integer) As Integer

        Try

            Return oCldStwo.LegNuma(strDittaCorrente, "PD", strSerie, nAnno, True)

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Calls AggNuma with lNum under the same "PD" type, series and year keys that GetNumProt
    ''' reads. strReturn is passed ByRef to AggNuma, so whatever it sets reaches the caller. An
    ''' event-reported error returns 0.
    ''' </summary>
    Public Overridable Function AggNumProt(ByVal strSerie As String, ByVal nAnno As Integer, ByVal lNum As Integer, ByRef strReturn As String) As Integer

        Try

            Return oCldStwo.AggNuma(strDittaCorrente, "PD", strSerie, nAnno, lNum, True, True, strReturn, Nothing)

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same checks as TestPreElaboraBnpmprog, but with no "P" exemption: a model name and an
    ''' existing model file are required for every strTipofile.
    ''' </summary>
    Public Overridable Function TestPreElaboraBnpmgcom(ByVal strTipofile As String, ByVal strModello As String, ByVal strFileOut As String, ByVal bModifWordAfter As Boolean, ByVal dtDatElab As Date) As Boolean

        Try
            If strModello.Trim = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260287606610001, "Indicare il nome del modello di word da utilizzare.")))
                Return False
            End If

            If System.IO.File.Exists(strModello) = False Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260288024534002, "Modello di word inesistente o directory non raggiungibile.")))
                Return False
            End If

            If (strTipofile = "U" And strFileOut = "") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052835820191, "Inserire il nome del file da creare.")))
                Return False
            End If

            If strTipofile = "M" Then
                If Not System.IO.Directory.Exists(strFileOut) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002884541615, "Cartella per il nome del file da creare inesistente.")))
                    Return False
                End If
            ElseIf strTipofile = "U" Then
                If Not System.IO.Directory.Exists(GetPercorsoDaFile(strFileOut)) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002900479217, "Cartella per il nome del file da creare inesistente.")))
                    Return False
                End If
            End If

            If strTipofile = "M" And Microsoft.VisualBasic.Right(strFileOut, 1) <> "\" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129049967783939585, "Inserire la cartella per il nome del file da creare.")))
                Return False
            End If

            ' Same Word-version rule as above: below 12, .dotx models and .docx outputs are
            ' refused.
            If dWordVersion < 12 Then
                If strModello.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098596597970, "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007.")))
                        Return False
                    End If
                End If

                If strFileOut.Length >= 5 Then
                    If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098611298371, "Impossibile generare file docx se non si ha installato Microsoft Word 2007.")))
                        Return False
                    End If
                End If
            Else
                If strModello.Length >= 5 And strFileOut.Length >= 4 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909550918872, "Impossibile impostare un modello dotx e generare file doc.")))
                        Return False
                    End If
                End If
                If strModello.Length >= 4 And strFileOut.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909572328273, "Impossibile impostare un modello dot e generare file docx.")))
                        Return False
                    End If
                End If
            End If

            Return True

        Catch Err As Exception
            ' As in the other checks, an error raised as an event leaves the function returning
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try
    End Function


End Class
