' Builds the display text for one named document field from a single DataRow that holds header
' columns, columns of joined lookup tables and line-level columns together. The caller passes the
' row and a field name, and the one overridable method picks the matching column, converts or
' formats it, and writes the text back through the ByRef argument. The Boolean result reports
' whether the field was resolved. Names this method does not know go to the base class's
' SostituisciCampo, so this partial class only adds fields on top of those the base already
' handles.
Imports System
Imports System.Data
Imports Microsoft.Office.Interop
Partial Public Class CLE__STWO
	Inherits CLE__WORD
#Region "Enumerazioni globali"
#End Region
#Region "Costanti private"
#End Region
#Region "Variabili private"
#End Region
#Region "Eventi privati"
#End Region
#Region "Proprietà private"
#End Region
#Region "Altri eventi"
#End Region
#Region "Metodi Pubblici (Pubblicati)"
    ''' <summary>
    ''' Only the column of the matching case is read, so dtr needs just that column for the
    ''' requested name. A missing column raises inside the Try and follows the error path below. On
    ''' a match the text lands in strValore and True is returned. Unknown names return whatever the
    ''' base method returns. dtr is ByRef only so it can be passed on unchanged to the base call.
    ''' </summary>
    Public Overridable Function SostituisciCampoBncvgesc(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            With dtr
                ' A name with a dot pairs a code column with a description from a joined table.
                ' Only the part after the dot is looked up in the row: "cv_conto.an_citta" reads
                ' column an_citta, not a column named cv_conto.
                Select Case strCampo
                    Case "cv_conto"
                        strValore = NTSCStr(.Item("cv_conto"))
                    Case "cv_conto.an_descr1"
                        strValore = NTSCStr(.Item("an_descr1"))
                    Case "cv_conto.an_descr2"
                        strValore = NTSCStr(.Item("an_descr2"))
                    Case "cv_conto.an_indir"
                        strValore = NTSCStr(.Item("an_indir"))
                    Case "cv_conto.an_cap"
                        strValore = NTSCStr(.Item("an_cap"))
                    Case "cv_conto.an_citta"
                        strValore = NTSCStr(.Item("an_citta"))
                    Case "cv_conto.an_prov"
                        strValore = NTSCStr(.Item("an_prov"))
                    Case "cv_conto.an_stato"
                        strValore = NTSCStr(.Item("an_stato"))
                    Case "cv_conto.an_telef"
                        strValore = NTSCStr(.Item("an_telef"))
                    Case "cv_conto.an_faxtlx"
                        strValore = NTSCStr(.Item("an_faxtlx"))
                    Case "cv_conto.an_email"
                        strValore = NTSCStr(.Item("an_email"))
                    Case "cv_conto.an_website"
                        strValore = NTSCStr(.Item("an_website"))
                    Case "cv_codlead"
                        strValore = NTSCStr(.Item("cv_codlead"))
                    Case "cv_codlead.le_descr1"
                        strValore = NTSCStr(.Item("le_descr1"))
                    Case "cv_codlead.le_descr2"
                        strValore = NTSCStr(.Item("le_descr2"))
                    Case "cv_codlead.le_indir"
                        strValore = NTSCStr(.Item("le_indir"))
                    Case "cv_codlead.le_cap"
                        strValore = NTSCStr(.Item("le_cap"))
                    Case "cv_codlead.le_citta"
                        strValore = NTSCStr(.Item("le_citta"))
                    Case "cv_codlead.le_prov"
                        strValore = NTSCStr(.Item("le_prov"))
                    Case "cv_codlead.le_stato"
                        strValore = NTSCStr(.Item("le_stato"))
                    Case "cv_codlead.le_telef"
                        strValore = NTSCStr(.Item("le_telef"))
                    Case "cv_codlead.le_faxtlx"
                        strValore = NTSCStr(.Item("le_faxtlx"))
                    Case "cv_codlead.le_email"
                        strValore = NTSCStr(.Item("le_email"))
                    Case "cv_codlead.le_website"
                        strValore = NTSCStr(.Item("le_website"))
                    Case "cv_idprev"
                        strValore = NTSCStr(.Item("cv_idprev"))
                    Case "cv_apcomm"
                        ' Coded flags are turned into words. Any value other than S or N,
                        ' including an empty one, matches no inner case. strValore then keeps
                        ' whatever the caller passed in, and the method still returns True.
                        Select Case NTSCStr(.Item("cv_apcomm"))
                            Case "S"
                                strValore = "Sì"
                            Case "N"
                                strValore = "No"
                        End Select
                    Case "cv_commeca"
                        strValore = NTSCStr(.Item("cv_commeca"))
                    Case "cv_commeca.co_descr1"
                        strValore = NTSCStr(.Item("co_descr1"))
                    Case "cv_descr1"
                        strValore = NTSCStr(.Item("cv_descr1"))
                    Case "cv_descr2"
                        strValore = NTSCStr(.Item("cv_descr2"))
                    Case "cv_dtaper"
                        ' The date goes through NTSCDate and then ToShortDateString. The output
                        ' follows the short date pattern of the current culture, not a fixed
                        ' layout.
                        strValore = NTSCDate(.Item("cv_dtaper")).ToShortDateString
                    Case "cv_note"
                        strValore = NTSCStr(.Item("cv_note"))
                    Case "cv_listmat"
                        strValore = NTSCStr(.Item("cv_listmat"))
                    Case "cv_listmat.tb_deslist"
                        strValore = NTSCStr(.Item("tb_deslist"))
                    Case "cv_percavlav"
                        ' Numbers are passed raw to Format with a pattern held by oApp.
                        ' Percentages such as this one use FormatSconti, amounts use FormatImporti
                        ' and quantities use FormatQta, so changing one of those patterns changes
                        ' every field that shares it.
                        strValore = Format(.Item("cv_percavlav"), oApp.FormatSconti)
                    Case "cv_codseta"
                        strValore = NTSCStr(.Item("cv_codseta"))
                    Case "cv_codseta.tb_desseta"
                        strValore = NTSCStr(.Item("tb_desseta"))
                    Case "cv_codarea"
                        strValore = NTSCStr(.Item("cv_codarea"))
                    Case "cv_codarea.tb_desarea"
                        strValore = NTSCStr(.Item("tb_desarea"))
                    Case "cv_tipopr"
                        ' Same pattern as cv_apcomm, with three codes (C, E, M). An unmatched code
                        ' leaves strValore untouched while the method still reports success.
                        Select Case NTSCStr(.Item("cv_tipopr"))
                            Case "C"
                                strValore = "A corpo"
                            Case "E"
                                strValore = "In economia"
                            Case "M"
                                strValore = "Misto"
                        End Select
                    Case "cv_riferim"
                        strValore = NTSCStr(.Item("cv_riferim"))
                    Case "cv_ca"
                        strValore = NTSCStr(.Item("cv_ca"))
                    Case "cv_desconsx"
                        strValore = NTSCStr(.Item("cv_desconsx"))
                    Case "cv_modinst"
                        strValore = NTSCStr(.Item("cv_modinst"))
                    Case "cv_modfatt"
                        strValore = NTSCStr(.Item("cv_modfatt"))
                    Case "cv_despagax"
                        strValore = NTSCStr(.Item("cv_despagax"))
                    Case "cv_validgg"
                        ' cv_validgg is returned as plain text through NTSCStr rather than with a
                        ' numeric format pattern.
                        strValore = NTSCStr(.Item("cv_validgg"))
                    Case "cv_totlordo"
                        strValore = Format(.Item("cv_totlordo"), oApp.FormatImporti)
                    Case "cv_scont1t"
                        strValore = Format(.Item("cv_scont1t"), oApp.FormatSconti)
                    Case "cv_scontot"
                        strValore = Format(.Item("cv_scontot"), oApp.FormatImporti)
                    Case "cv_totnetto"
                        strValore = Format(.Item("cv_totnetto"), oApp.FormatImporti)
                    Case "cv_perciva"
                        strValore = Format(.Item("cv_perciva"), oApp.FormatSconti)
                    Case "cv_ivat"
                        strValore = Format(.Item("cv_ivat"), oApp.FormatImporti)
                    Case "cv_totdoc"
                        strValore = Format(.Item("cv_totdoc"), oApp.FormatImporti)
                    ' The cvm_ names read line-level columns from the same dtr as the cv_ header
                    ' names. The row passed in must therefore carry these columns whenever one of
                    ' these names is requested.
                    Case "cvm_riga"
                        strValore = NTSCStr(.Item("cvm_riga"))
                    Case "cvm_ordin"
                        strValore = NTSCStr(.Item("cvm_ordin"))
                    Case "cvm_tiporiga"
                        ' Four line types are translated (A, F, L, D). Any other code leaves
                        ' strValore as the caller passed it.
                        Select Case NTSCStr(.Item("cvm_tiporiga"))
                            Case "A"
                                strValore = "Articolo"
                            Case "F"
                                strValore = "Famiglia"
                            Case "L"
                                strValore = "Lavorazione"
                            Case "D"
                                strValore = "Descrittivo/titolo paragrafo"
                        End Select
                    Case "cvm_codart"
                        strValore = NTSCStr(.Item("cvm_codart"))
                    Case "cvm_codart.ar_descr"
                        strValore = NTSCStr(.Item("ar_descr"))
                    Case "cvm_codcfam"
                        strValore = NTSCStr(.Item("cvm_codcfam"))
                    Case "cvm_codcfam.tb_descfam"
                        strValore = NTSCStr(.Item("tb_descfam"))
                    Case "cvm_codlavo"
                        strValore = NTSCStr(.Item("cvm_codlavo"))
                    Case "cvm_codlavo.tb_deslavo"
                        strValore = NTSCStr(.Item("tb_deslavo"))
                    Case "cvm_descr"
                        strValore = NTSCStr(.Item("cvm_descr"))
                    Case "cvm_tipoprev"
                        ' This inner Select is separate from the one for cv_tipopr, so the code
                        ' "C" maps to "Solo costi" here but to "A corpo" there.
                        Select Case NTSCStr(.Item("cvm_tipoprev"))
                            Case "R"
                                strValore = "Solo ricavi"
                            Case "C"
                                strValore = "Solo costi"
                            Case "E"
                                strValore = "Entrambi"
                        End Select
                    Case "cvm_ump"
                        strValore = NTSCStr(.Item("cvm_ump"))
                    Case "cvm_quant"
                        strValore = Format(.Item("cvm_quant"), oApp.FormatQta)
                    Case "cvm_prezzo"
                        strValore = Format(.Item("cvm_prezzo"), oApp.FormatImporti)
                    Case "cvm_valore"
                        strValore = Format(.Item("cvm_valore"), oApp.FormatImporti)
                    Case "cvm_quantfa"
                        strValore = Format(.Item("cvm_quantfa"), oApp.FormatQta)
                    Case "cvm_prezzofa"
                        strValore = Format(.Item("cvm_prezzofa"), oApp.FormatImporti)
                    Case "cvm_valorefa"
                        strValore = Format(.Item("cvm_valorefa"), oApp.FormatImporti)
                    Case "cvm_note"
                        strValore = NTSCStr(.Item("cvm_note"))
                    Case "cvm_perrica"
                        strValore = Format(.Item("cvm_perrica"), oApp.FormatSconti)
                    Case "cvm_prelistfa"
                        ' cvm_prelistfa is returned as text through NTSCStr, unlike the
                        ' neighbouring price and value fields, which go through FormatImporti.
                        strValore = NTSCStr(.Item("cvm_prelistfa"))
                    Case Else
                        ' strValore and dtr are handed on ByRef, so the base method can write the
                        ' text itself. Its result is returned directly and skips the Return True
                        ' below.
                        Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
                End Select
            End With
            ' Only reached when one of the cases above matched, even if an inner Select left
            ' strValore unchanged.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow chooses how a failure is reported. Either way, GestError receives
            ' the exception with oApp.InfoError and builds the message.
            If GestErrorCallThrow() Then
                ' In this branch the failure reaches the caller as an NTSException wrapping the
                ' GestError result.
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' In this branch the error is raised as a remote event and execution falls past
                ' End Try. The function then ends without a Return and yields the Boolean default,
                ' False, so the caller sees the field as not resolved.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
#End Region
#Region "Proprietà pubbliche"
#End Region
#Region "Metodi privati"
#End Region
#Region "Gestori degli eventi privati"
#End Region
#Region "Gestori degli altri eventi"
#End Region
End Class
