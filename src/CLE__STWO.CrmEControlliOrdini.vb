' Backend routines that create CRM opportunities and activities from a table of rows, write
' activity records according to a per-row flag, load the rows to print or process, and check Word
' template and output settings before file generation. Database work goes through oCldStwo, always
' with strDittaCorrente. Class fields such as strQuery, strSelectEx, strCodLSel, nTipoQuery and
' the bGestAnaExt flags feed the two loading methods. Every method handles errors the same way:
' GestErrorCallThrow decides whether to throw an NTSException or raise a remote event carrying the
' formatted error. In the second case the method returns its type's default value: False, 0, or
' whatever table was already loaded.
Imports SytaVan.CLN__STD
Imports System.reflection
Imports SytaVan.CLE__APP
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.Office.Interop

Partial Public Class CLE__STWO
    Inherits CLE__WORD

    ''' <summary>
    ''' Creates, for each row of dttScad, an opportunity and/or a CRM activity depending on the two
    ''' flags. The ids come from the row's xx_lcodoppo, xx_lcodlead and xx_lcodcract columns, and
    ''' the activity's contact comes from xx_persona. Returns True after the loop, and False when
    ''' neither flag is set.
    ''' </summary>
    Public Overridable Function GeneraOpportunCract(ByVal bStawGeneraOpportun As Boolean, ByVal bStawGeneraCract As Boolean, ByVal strElseTipocl As String, _
                                                    ByVal bStawckRuolodest As Boolean, ByVal bStawckDestconruolo As Boolean, ByVal strStawOp_Oggetto As String, ByVal strStawOp_Codart As String, ByVal strStawOp_Opinc As String, _
                                                    ByVal nStawOp_Codperv As Integer, ByVal nStawOp_Codtopp As Integer, ByVal nStawOp_Codcamp As Integer, ByVal strStawCa_Oggetto As String, ByVal nStawCa_Codtaco As Integer, _
                                                    ByVal strStawCa_Dataperv As String, ByVal dStawCa_Oraprev As Decimal, ByVal strStawCa_Opincpr As String, ByVal lModuliDittaDitt As Integer, ByVal lModuliExtDittaDitt As Integer, ByVal dttScad As DataTable) As Boolean
        Dim i As Integer
        Dim lCodlstn As Integer

        Try

            ' With both flags off nothing is written and the table is not read, so the caller gets
            ' False rather than True.
            If Not bStawGeneraOpportun And Not bStawGeneraCract Then
                GeneraOpportunCract = False
                Exit Try
            End If

            ' An empty table skips the loop and still returns True. When both flags are on, the
            ' row's opportunity code is also passed to InsertIntoCract along with the activity
            ' code.
            For i = 0 To dttScad.Rows.Count - 1
                If bStawGeneraOpportun Then
                    oCldStwo.InsertIntoOpportun(strDittaCorrente, NTSCInt(dttScad.Rows(i)("xx_lcodoppo")), NTSCInt(dttScad.Rows(i)("xx_lcodlead")), strStawOp_Oggetto, strStawOp_Codart, strStawOp_Opinc, _
                                                nStawOp_Codperv, nStawOp_Codtopp, nStawOp_Codcamp, lCodlstn)
                End If
                If bStawGeneraCract Then
                    oCldStwo.InsertIntoCract(strDittaCorrente, NTSCInt(dttScad.Rows(i)("xx_lcodcract")), NTSCInt(dttScad.Rows(i)("xx_lcodlead")), NTSCInt(dttScad.Rows(i)("xx_lcodoppo")), strStawCa_Oggetto, nStawCa_Codtaco, _
                                             strStawCa_Dataperv, dStawCa_Oraprev, strStawCa_Opincpr, NTSCStr(dttScad.Rows(i)("xx_persona")), lCodlstn)
                End If
            Next
            GeneraOpportunCract = True

        Catch ex As Exception
            ' In non-throwing mode the error becomes a remote event and the function falls through
            ' with its default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the account code stored on the lead record fetched for lConto. Returns 0 when no
    ''' lead row exists or le_conto is null.
    ''' </summary>
    Public Overridable Function CercaContoDaLead(ByVal lConto As Integer) As Integer
        Dim dstContoDaLeads As DataSet

        Try
            ' The data layer is expected to fill this dataset. The next lines read its LEADS table
            ' directly.
            dstContoDaLeads = Nothing
            oCldStwo.CercaContoDaLead(strDittaCorrente, lConto, dstContoDaLeads)

            ' Only the first LEADS row is used. Any further rows are ignored.
            If dstContoDaLeads.Tables("LEADS").Rows.Count = 0 Then
                CercaContoDaLead = 0
                Exit Try
            End If

            ' A null le_conto is caught here rather than passed to NTSCInt, so a lead with no
            ' account also yields 0.
            If dstContoDaLeads.Tables("LEADS").Rows(0)("le_conto") Is DBNull.Value Then
                CercaContoDaLead = 0
                Exit Try
            End If

            CercaContoDaLead = NTSCInt(dstContoDaLeads.Tables("LEADS").Rows(0)("le_conto"))

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Writes CRACT records from dttTable according to each row's xx_bnewcract value: -1 leaves the
    ''' row alone, 0 updates the existing activity, 1 inserts a new one. Both writes use
    ''' lElseCodorgaOperat as the operator code.
    ''' </summary>
    Public Overridable Function ScriviCract(ByRef dttTable As DataTable, ByVal strStawCa_Opincpr As String) As Boolean
        Dim contaCR As Integer

        Try
            ' When bStawScriviCractStwo is off, the function exits before the loop and returns
            ' False, even though nothing failed.
            If Not bStawScriviCractStwo = True Then
                Exit Try
            End If

            'inserisco o aggiorno il record in CRACT
            For contaCR = 0 To dttTable.Rows.Count - 1
                ' The flag is compared as text after NTSCStr. A value other than -1, 0 or 1
                ' matches no branch, so that row is skipped without notice.
                If NTSCStr(dttTable.Rows(contaCR)("xx_bnewcract")) = "-1" Then
                    'non aggiorno
                ElseIf NTSCStr(dttTable.Rows(contaCR)("xx_bnewcract")) = "0" Then
                    oCldStwo.UpdateCract(strDittaCorrente, lElseCodorgaOperat, NTSCInt(dttTable.Rows(contaCR)("xx_lcodcrac")), strStawCa_Opincpr)
                ElseIf NTSCStr(dttTable.Rows(contaCR)("xx_bnewcract")) = "1" Then
                    ' Inserts take the activity, lead, opportunity and activity-type codes from
                    ' the row. Updates use only the activity code.
                    oCldStwo.InsertCract(strDittaCorrente, NTSCInt(dttTable.Rows(contaCR)("xx_lcodcrac")), NTSCInt(dttTable.Rows(contaCR)("xx_lcodlead")), NTSCInt(dttTable.Rows(contaCR)("xx_lcodoppo")), NTSCInt(dttTable.Rows(contaCR)("xx_lcodtaco")), lElseCodorgaOperat, strStawCa_Opincpr)
                End If
            Next

            ScriviCract = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Asks the data layer to build the selection table from the class's query fields, the role
    ''' filters and strCodLSel. Returns the table, or Nothing when it is not ready.
    ''' </summary>
    Public Overridable Function RitornaDatiDaElaborare_Bn__lsel(ByVal bAvvisa As Boolean, _
                                                                ByVal bStawckRuolodest As Boolean, ByVal bStawckDestconruolo As Boolean, ByVal strStawCodruolo As String) As DataTable
        Dim dttDatidoc As DataTable = Nothing
        Dim bTablePronta As Boolean

        Try

            bTablePronta = oCldStwo.GetDataBn__lsel(strDittaCorrente, strQuery, strSelectEx, _
                                                    bStawckRuolodest, bStawckDestconruolo, strElseTipocl, _
                                                    bGestAnaExtAnagra, bGestAnaExtLeads, _
                                                    strCodLSel, strStawCodruolo, dttDatidoc)
            ' Returns Nothing when the data layer reports the table not ready. An empty table is
            ' reported and discarded only when bAvvisa is True; otherwise the empty table is
            ' returned to the caller.
            If Not bTablePronta Then
                Return Nothing
            ElseIf bAvvisa AndAlso dttDatidoc.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053017452878, "Nessun documento da stampare")))
                Return Nothing
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

        ' In non-throwing error mode this returns whatever dttDatidoc held when the exception
        ' occurred, possibly Nothing.
        Return dttDatidoc

    End Function


    ''' <summary>
    ''' Same pattern as the selection loader, but it also passes nTipoQuery and the opportunity and
    ''' activity subjects to the data layer.
    ''' </summary>
    Public Overridable Function RitornaDatiDaElaborare_Bncrstam(ByVal bAvvisa As Boolean, ByVal bStawckRuolodest As Boolean, _
                                                         ByVal bStawckDestconruolo As Boolean, ByVal strStawCodruolo As String) As DataTable
        Dim dttDatidoc As DataTable = Nothing
        Dim bTablePronta As Boolean

        Try

            bTablePronta = oCldStwo.GetDataBncrstam(strDittaCorrente, strSelectEx, bStawckRuolodest, bStawckDestconruolo, _
                                                    bGestAnaExtAnagra, bGestAnaExtLeads, _
                                                    strStawCodruolo, nTipoQuery, strQuery, strOp_Oggetto, strCa_Oggetto, dttDatidoc)
            ' Unlike the selection loader, an empty result always raises the "nothing to print"
            ' message and returns Nothing, whatever bAvvisa says.
            If Not bTablePronta Then
                Return Nothing
            ElseIf dttDatidoc.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128849738307635382, "Nessun documento da stampare")))
                Return Nothing
            End If


        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

        Return dttDatidoc

    End Function

    'Impostazioni Word
    Public Overridable Function TestPreElaboraBnorconf(ByVal strTipofile As String, ByVal strModello As String, ByVal strFileOut As String, _
                                                        ByVal bModifWordAfter As Boolean, ByVal strDtElab As String) As Boolean

        ' Checks run in a fixed order. The first failing check raises its translated message and
        ' returns False, so the user sees one problem at a time. Success is reached only at the
        ' end.
        Try
            If strModello.Trim = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260287606610000, "Indicare il nome del modello di word da utilizzare")))
                TestPreElaboraBnorconf = False
                Exit Try
            ElseIf Not File.Exists(strModello) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260288024534000, "Modello di word inesistente o directory non raggiungibile")))
                TestPreElaboraBnorconf = False
                Exit Try
            End If

            ' Type U means one output file, so a name is required. Type M means an output folder.
            If strTipofile = "U" And strFileOut = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052835820190, "Inserire il nome del file da creare")))
                TestPreElaboraBnorconf = False
                Exit Try
            End If

            ' For M the whole strFileOut must be an existing folder. For U only the folder part
            ' returned by GetPercorsoDaFile must exist; the file itself may be new.
            If strTipofile = "M" Then
                If Not Directory.Exists(strFileOut) Then

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002884541614, "Cartella per il nome del file da creare inesistente")))
                    TestPreElaboraBnorconf = False
                    Exit Try
                End If
            ElseIf strTipofile = "U" Then
                If Not Directory.Exists(GetPercorsoDaFile(strFileOut)) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002900479216, "Cartella per il nome del file da creare inesistente")))
                    TestPreElaboraBnorconf = False
                    Exit Try
                End If

            End If

            ' M also requires a trailing backslash. For example, an existing folder given as
            ' C:\out passes the existence check above but fails here, while C:\out\ passes both.
            If strTipofile = "M" And Right(strFileOut, 1) <> "\" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129049967783939584, "Inserire la cartella per il nome del file da creare")))
                TestPreElaboraBnorconf = False
                Exit Try
            End If


            ' Below version 12 of Word, .dotx templates and .docx outputs are both rejected. The
            ' length guards keep Substring from failing on short names: a name must have at least
            ' 5 characters before its last 5 are compared.
            If dWordVersion < 12 Then
                If strModello.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098596597959, "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007")))
                        TestPreElaboraBnorconf = False
                        Exit Try
                    End If
                End If

                If strFileOut.Length >= 5 Then
                    If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011098611298337, "Impossibile generare file docx se non si ha installato Microsoft Word 2007")))
                        TestPreElaboraBnorconf = False
                        Exit Try
                    End If
                End If
            Else
                ' From version 12 on, only mismatched pairs are refused. For example, model a.dotx
                ' with output b.doc is refused because the last 5 characters of the model are
                ' .dotx and the last 4 of the output are .doc. Model a.dotx with output b.docx
                ' passes, because the last 4 characters of b.docx are docx, not .doc.
                If strModello.Length >= 5 And strFileOut.Length >= 4 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909550918848, "Impossibile impostare un modello dotx e generare file doc")))
                        TestPreElaboraBnorconf = False
                        Exit Try
                    End If
                End If

                ' The mirror case: model a.dot with output b.docx is refused. Because the last 4
                ' characters of a .dotx name are dotx, not .dot, a .dotx model never matches here.
                ' An M-type output ends with a backslash, so it never matches either extension
                ' test.
                If strModello.Length >= 4 And strFileOut.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909572328249, "Impossibile impostare un modello dot e generare file docx")))
                        TestPreElaboraBnorconf = False
                        Exit Try
                    End If
                End If

            End If


            TestPreElaboraBnorconf = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Overload that forwards every argument to the fuller GeneraFileBnorconf, adding False as the
    ''' last argument. strFileOut and strSendErrors are ByRef, so any value the callee sets comes
    ''' back to the caller.
    ''' </summary>
    Public Overridable Function GeneraFileBnorconf(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, _
                                                  ByVal bModifWordAfter As Boolean, ByVal strDtElab As String, ByVal bSend As Boolean, _
                                                  ByVal strSendTipo As String, ByVal strSendOggetto As String, ByVal bSendRiceviconferma As Boolean, ByVal bSendAgente As Boolean, ByRef strSendErrors As String, _
                                                  ByVal bModaleOutlook As Boolean) As Boolean

        Try
            ' If the called overload throws and errors are not rethrown, this method returns
            ' False.
            GeneraFileBnorconf = GeneraFileBnorconf(strTipofile, strModello, strFileOut, bModifWordAfter, strDtElab, bSend, _
                                                    strSendTipo, strSendOggetto, bSendRiceviconferma, bSendAgente, strSendErrors, _
                                                    bModaleOutlook, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function


End Class
