Partial Public Class CLE__STWO
    Inherits CLE__WORD

    ''' <summary>
    ''' Maps one template field name to its value for the current document row and writes it to
    ''' strValore. It returns True when the field is handled here and leaves any other field to the
    ''' base handler. Every field reads its column by name, so dtr must carry that column; otherwise
    ''' the DataRow indexer throws and the error handling below runs.
    ''' </summary>
    Public Overridable Function SostituisciCampoBnpaboll(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Dim dr As DataRow

        Try
            ' dr refers to the same DataRow object as dtr; no copy is made.
            dr = dtr

            Select Case strCampo
                '-----------------------------------
                '---SOSTITUZIONE DATI ANSPA CONTO---
                '-----------------------------------
                Case "tm_conto"
                    strValore = NTSCStr(dr("tm_conto"))
                ' Customer fields are read from joined columns without the tm_ prefix, so the row
                ' must already include the customer data.
                Case "tm_conto.an_descr1"
                    strValore = NTSCStr(dr("an_descr1"))
                Case "tm_conto.an_descr2"
                    strValore = NTSCStr(dr("an_descr2"))
                Case "tm_conto.an_indir"
                    strValore = NTSCStr(dr("an_indir"))
                Case "tm_conto.an_cap"
                    strValore = NTSCStr(dr("an_cap"))
                Case "tm_conto.an_citta"
                    strValore = NTSCStr(dr("an_citta"))
                Case "tm_conto.an_prov"
                    strValore = NTSCStr(dr("an_prov"))
                Case "tm_conto.an_stato"
                    strValore = NTSCStr(dr("an_stato"))
                Case "tm_conto.an_stato.tb_desstat"
                    strValore = NTSCStr(dr("tb_desstat"))
                Case "tm_conto.an_telef"
                    strValore = NTSCStr(dr("an_telef"))
                Case "tm_conto.an_faxtlx"
                    strValore = NTSCStr(dr("an_faxtlx"))
                Case "tm_conto.an_email"
                    strValore = NTSCStr(dr("an_email"))
                Case "tm_conto.an_website"
                    strValore = NTSCStr(dr("an_website"))
                Case "tm_conto.an_codfis"
                    strValore = NTSCStr(dr("an_codfis"))
                Case "tm_conto.an_pariva"
                    strValore = NTSCStr(dr("an_pariva"))
                Case "tm_conto.an_contatt"
                    strValore = NTSCStr(dr("an_contatt"))
                    '--------------------------------------------------------
                    '---TIPO DOCUMENTO (fattura/nota di accredito-storno)---
                    '--------------------------------------------------------
                Case "xx_tipork"
                    ' Only codes 1 to 5 set a value. Any other code, or an empty value, leaves
                    ' strValore as the caller passed it, and the field is still reported as
                    ' handled.
                    Select Case dr("tm_tipork").ToString
                        Case "1"
                            strValore = "Fattura"
                        Case "2"
                            strValore = "Nota di accredito/storno fattura"
                        Case "3"
                            strValore = "Avviso di parcella/notula"
                        Case "4"
                            strValore = "Nota di accredito"
                        Case "5"
                            strValore = "Corrispettivo"
                    End Select
                Case "tm_tipork"
                    strValore = dr("tm_tipork").ToString
                    '-----------------------------------------------------
                    '---SOSTITUZIONE DATI ANSPA SCHEDA CONTABILI GENERALI---
                Case "tm_anno"
                    strValore = NTSCStr(dr("tm_anno"))
                Case "tm_serie"
                    strValore = dr("tm_serie").ToString
                Case "tm_numdoc"
                    strValore = NTSCStr(dr("tm_numdoc"))
                Case "xx_numdoc"
                    strValore = NTSCStr(dr("xx_numdoc"))
                Case "tm_datdoc"
                    ' ToShortDateString follows the current culture, so the date layout depends on
                    ' the machine's regional settings.
                    strValore = NTSCDate(dr("tm_datdoc")).ToShortDateString
                Case "tm_riferim"
                    strValore = NTSCStr(dr("tm_riferim"))
                Case "tm_tipobf"
                    strValore = NTSCStr(dr("tm_tipobf"))
                Case "tm_tipobf.tb_destpbf"
                    strValore = NTSCStr(dr("tb_destpbf"))
                Case "tm_codpaga"
                    strValore = NTSCStr(dr("tm_codpaga"))
                Case "tm_codpaga.tb_despaga"
                    strValore = NTSCStr(dr("tb_despaga"))
                Case "tm_datapag"
                    strValore = NTSCDate(dr("tm_datapag")).ToShortDateString
                Case "tm_listino"
                    strValore = NTSCStr(dr("tm_listino"))
                Case "tm_speinc"
                    strValore = NTSCDec(dr("tm_speinc")).ToString(oApp.FormatImporti)
                Case "tm_note"
                    strValore = NTSCStr(dr("tm_note"))
                Case "tm_codese"
                    strValore = NTSCStr(dr("tm_codese"))
                Case "tm_codese.tb_desciva"
                    strValore = NTSCStr(dr("desciva"))
                Case "tm_annpar"
                    strValore = NTSCStr(dr("tm_annpar"))
                Case "tm_alfpar"
                    strValore = NTSCStr(dr("tm_alfpar"))
                Case "tm_numpar"
                    strValore = NTSCStr(dr("tm_numpar"))
                Case "tm_datpar"
                    strValore = NTSCDate(dr("tm_datpar")).ToShortDateString
                Case "tm_pagato"
                    strValore = NTSCDec(dr("tm_pagato")).ToString(oApp.FormatImporti)
                Case "tm_abbuono"
                    strValore = NTSCDec(dr("tm_abbuono")).ToString(oApp.FormatImporti)
                    '-----------------------------------------------
                    '---SOSTITUZIONE DATI ANSPA SCHEDA CONTABILI---
                    '-----------------------------------------------
                Case "tm_commeca"
                    strValore = NTSCStr(dr("tm_commeca"))
                Case "tm_commeca.co_descr1"
                    strValore = NTSCStr(dr("co_descr1"))
                Case "tm_subcommeca"
                    strValore = NTSCStr(dr("tm_subcommeca"))
                Case "tm_codcena"
                    strValore = NTSCStr(dr("tm_codcena"))
                Case "tm_codcena.tb_descena"
                    strValore = NTSCStr(dr("tb_descena"))
                Case "tm_abi"
                    strValore = CStr(dr("tm_abi"))
                Case "tm_cab"
                    strValore = CStr(dr("tm_cab"))
                Case "tm_banc1"
                    strValore = NTSCStr(dr("tm_banc1"))
                Case "tm_banc2"
                    strValore = NTSCStr(dr("tm_banc2"))
                Case "tm_ultagg"
                    strValore = NTSCDate(dr("tm_ultagg")).ToString("dd/MM/yy HH:mm:ss")
                Case "tm_codiva_1"
                    strValore = NTSCStr(dr("tm_codiva_1"))
                Case "tm_codiva_2"
                    strValore = NTSCStr(dr("tm_codiva_2"))
                Case "tm_codiva_3"
                    strValore = NTSCStr(dr("tm_codiva_3"))
                Case "tm_codiva_4"
                    strValore = NTSCStr(dr("tm_codiva_4"))
                Case "tm_codiva_5"
                    strValore = NTSCStr(dr("tm_codiva_5"))
                Case "tm_codiva_6"
                    strValore = NTSCStr(dr("tm_codiva_6"))
                Case "tm_codiva_7"
                    strValore = NTSCStr(dr("tm_codiva_7"))
                Case "tm_codiva_8"
                    strValore = NTSCStr(dr("tm_codiva_8"))
                Case "xx_aliq_1"
                    strValore = NTSCDec(dr("Aliq1")).ToString("0.00")
                Case "xx_aliq_2"
                    strValore = NTSCDec(dr("Aliq2")).ToString("0.00")
                Case "xx_aliq_3"
                    strValore = NTSCDec(dr("Aliq3")).ToString("0.00")
                Case "xx_aliq_4"
                    strValore = NTSCDec(dr("Aliq4")).ToString("0.00")
                Case "xx_aliq_5"
                    strValore = NTSCDec(dr("Aliq5")).ToString("0.00")
                Case "xx_aliq_6"
                    strValore = NTSCDec(dr("Aliq6")).ToString("0.00")
                Case "xx_aliq_7"
                    strValore = NTSCDec(dr("Aliq7")).ToString("0.00")
                Case "xx_aliq_8"
                    strValore = NTSCDec(dr("Aliq8")).ToString("0.00")
                Case "xx_desciva_1"
                    strValore = NTSCStr(dr("Desciva1"))
                Case "xx_desciva_2"
                    strValore = NTSCStr(dr("Desciva2"))
                Case "xx_desciva_3"
                    strValore = NTSCStr(dr("Desciva3"))
                Case "xx_desciva_4"
                    strValore = NTSCStr(dr("Desciva4"))
                Case "xx_desciva_5"
                    strValore = NTSCStr(dr("Desciva5"))
                Case "xx_desciva_6"
                    strValore = NTSCStr(dr("Desciva6"))
                Case "xx_desciva_7"
                    strValore = NTSCStr(dr("Desciva7"))
                Case "xx_desciva_8"
                    strValore = NTSCStr(dr("Desciva8"))
                Case "xx_totimponib"
                    ' All eight taxable slots are added whether or not a VAT code is set in them,
                    ' e.g. 100.00 + 50.00 + six zeros = 150.00.
                    strValore = (NTSCDec(dr("tm_imponib_1")) + NTSCDec(dr("tm_imponib_2")) + NTSCDec(dr("tm_imponib_3")) + NTSCDec(dr("tm_imponib_4")) + NTSCDec(dr("tm_imponib_5")) + NTSCDec(dr("tm_imponib_6")) + NTSCDec(dr("tm_imponib_7")) + NTSCDec(dr("tm_imponib_8"))).ToString(oApp.FormatImporti)
                Case "xx_totimposta"
                    ' The total tax is built the same way from the eight tax slots. It uses the
                    ' stored amounts, not the text shown by xx_imposta_n for zero-rate slots.
                    strValore = (NTSCDec(dr("tm_imposta_1")) + NTSCDec(dr("tm_imposta_2")) + NTSCDec(dr("tm_imposta_3")) + NTSCDec(dr("tm_imposta_4")) + NTSCDec(dr("tm_imposta_5")) + NTSCDec(dr("tm_imposta_6")) + NTSCDec(dr("tm_imposta_7")) + NTSCDec(dr("tm_imposta_8"))).ToString(oApp.FormatImporti)
                Case "tm_imponib_1"
                    strValore = NTSCDec(dr("tm_imponib_1")).ToString(oApp.FormatImporti)
                Case "tm_imponib_2"
                    strValore = NTSCDec(dr("tm_imponib_2")).ToString(oApp.FormatImporti)
                Case "tm_imponib_3"
                    strValore = NTSCDec(dr("tm_imponib_3")).ToString(oApp.FormatImporti)
                Case "tm_imponib_4"
                    strValore = NTSCDec(dr("tm_imponib_4")).ToString(oApp.FormatImporti)
                Case "tm_imponib_5"
                    strValore = NTSCDec(dr("tm_imponib_5")).ToString(oApp.FormatImporti)
                Case "tm_imponib_6"
                    strValore = NTSCDec(dr("tm_imponib_6")).ToString(oApp.FormatImporti)
                Case "tm_imponib_7"
                    strValore = NTSCDec(dr("tm_imponib_7")).ToString(oApp.FormatImporti)
                Case "tm_imponib_8"
                    strValore = NTSCDec(dr("tm_imponib_8")).ToString(oApp.FormatImporti)
                Case "xx_imposta_1"
                    ' When the rate in this slot is zero, the VAT description is printed instead
                    ' of the tax amount, so exempt or non-taxable slots show their wording rather
                    ' than a zero figure.
                    If NTSCDec(dr("Aliq1")) = 0 Then
                        strValore = NTSCStr(dr("Desciva1"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_1")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_2"
                    If NTSCDec(dr("Aliq2")) = 0 Then
                        strValore = NTSCStr(dr("Desciva2"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_2")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_3"
                    If NTSCDec(dr("Aliq3")) = 0 Then
                        strValore = NTSCStr(dr("Desciva3"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_3")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_4"
                    If NTSCDec(dr("Aliq4")) = 0 Then
                        strValore = NTSCStr(dr("Desciva4"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_4")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_5"
                    If NTSCDec(dr("Aliq5")) = 0 Then
                        strValore = NTSCStr(dr("Desciva5"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_5")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_6"
                    If NTSCDec(dr("Aliq6")) = 0 Then
                        strValore = NTSCStr(dr("Desciva6"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_6")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_7"
                    If NTSCDec(dr("Aliq7")) = 0 Then
                        strValore = NTSCStr(dr("Desciva7"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_7")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_8"
                    If NTSCDec(dr("Aliq8")) = 0 Then
                        strValore = NTSCStr(dr("Desciva8"))
                    Else
                        strValore = NTSCDec(dr("tm_imposta_8")).ToString(oApp.FormatImporti)
                    End If
                Case "tm_compens"
                    strValore = NTSCDec(dr("tm_compens")).ToString(oApp.FormatImporti)
                Case "tm_totaccscal"
                    strValore = NTSCDec(dr("tm_totaccscal")).ToString(oApp.FormatImporti)
                Case "tm_totaccscal.tabvpar_3.tb_desvpar"
                    strValore = NTSCStr(dr("DesAcconti"))
                Case "tm_spegen"
                    strValore = NTSCDec(dr("tm_spegen")).ToString(oApp.FormatImporti)
                Case "tm_perspegen"
                    ' Percentages use the discount format instead of the amount format. The same
                    ' applies to the fund and withholding rates.
                    strValore = NTSCDec(dr("tm_perspegen")).ToString(oApp.FormatSconti)
                Case "tm_spegen.tabvpar_2.tb_desvpar"
                    strValore = NTSCStr(dr("DesSpegen"))
                Case "tm_speinc"
                    strValore = NTSCDec(dr("tm_speinc")).ToString(oApp.FormatImporti)
                Case "tm_cascom.tabvpar_1.tb_desvpar"
                    strValore = NTSCStr(dr("DesCascom"))
                Case "xx_cascom"
                    ' This base comes from a member of the class, not from the row, so it shows
                    ' whatever was last assigned to it before this call.
                    strValore = dPabollBaseCascom.ToString(oApp.FormatImporti)
                Case "tm_cascom"
                    strValore = NTSCDec(dr("tm_cascom")).ToString(oApp.FormatSconti)
                Case "tm_nonsoggiva"
                    strValore = NTSCDec(dr("tm_nonsoggiva")).ToString(oApp.FormatImporti)
                Case "tm_nonsogg"
                    strValore = NTSCDec(dr("tm_nonsogg")).ToString(oApp.FormatImporti)
                Case "tm_bolli"
                    strValore = NTSCDec(dr("tm_bolli")).ToString(oApp.FormatImporti)
                Case "tm_totdoc"
                    strValore = NTSCDec(dr("tm_totdoc")).ToString(oApp.FormatImporti)
                Case "tm_perrite"
                    strValore = NTSCDec(dr("tm_perrite")).ToString(oApp.FormatSconti)
                Case "xx_baserit"
                    ' Like the fund base above, the withholding base is read from a member rather
                    ' than from dr and must be set for the current document beforehand.
                    strValore = dPabollBaseRit.ToString(oApp.FormatImporti)
                Case "tm_ritenut"
                    strValore = NTSCDec(dr("tm_ritenut")).ToString(oApp.FormatImporti)
                Case "tm_altriprev"
                    strValore = NTSCDec(dr("tm_altriprev")).ToString(oApp.FormatImporti)
                Case "xx_totdoc"
                    ' The net amount to pay is the document total minus withholding tax and other
                    ' contributions, e.g. 1000.00 - 200.00 - 40.00 = 760.00.
                    strValore = (NTSCDec(dr("tm_totdoc")) - NTSCDec(dr("tm_ritenut")) - NTSCDec(dr("tm_altriprev"))).ToString(oApp.FormatImporti)
                    '-----------------------------------------------------
                Case "tm_datsca_1"
                    strValore = NTSCDate(dr("tm_datsca_1")).ToShortDateString
                Case "tm_datsca_2"
                    strValore = NTSCDate(dr("tm_datsca_2")).ToShortDateString
                Case "tm_datsca_3"
                    strValore = NTSCDate(dr("tm_datsca_3")).ToShortDateString
                Case "tm_datsca_4"
                    strValore = NTSCDate(dr("tm_datsca_4")).ToShortDateString
                Case "tm_datsca_5"
                    strValore = NTSCDate(dr("tm_datsca_5")).ToShortDateString
                    '-----------------------------------------------------
                Case "tm_impsca_1"
                    strValore = NTSCDec(dr("tm_impsca_1")).ToString(oApp.FormatImporti)
                Case "tm_impsca_2"
                    strValore = NTSCDec(dr("tm_impsca_2")).ToString(oApp.FormatImporti)
                Case "tm_impsca_3"
                    strValore = NTSCDec(dr("tm_impsca_3")).ToString(oApp.FormatImporti)
                Case "tm_impsca_4"
                    strValore = NTSCDec(dr("tm_impsca_4")).ToString(oApp.FormatImporti)
                Case "tm_impsca_5"
                    strValore = NTSCDec(dr("tm_impsca_5")).ToString(oApp.FormatImporti)
                    '-----------------------------------------------------
                Case "mm_riga"
                    strValore = NTSCStr(dr("mm_riga"))
                Case "mm_codvpar"
                    strValore = NTSCStr(dr("mm_codvpar"))
                Case "mm_codvpar.tb_desvpar"
                    strValore = NTSCStr(dr("tb_desvpar"))
                Case "mm_unmis"
                    strValore = NTSCStr(dr("mm_unmis"))
                Case "mm_descr"
                    strValore = NTSCStr(dr("mm_descr"))
                Case "mm_quant"
                    strValore = NTSCDec(dr("mm_quant")).ToString(oApp.FormatQta)
                Case "mm_prezzo"
                    strValore = NTSCDec(dr("mm_prezzo")).ToString(oApp.FormatPrzUn)
                Case "mm_valore"
                    strValore = NTSCDec(dr("mm_valore")).ToString(oApp.FormatImporti)
                Case "mm_codiva"
                    strValore = NTSCStr(dr("mm_codiva"))
                Case "mm_codiva.tb_desciva"
                    strValore = NTSCStr(dr("Desciva"))
                Case "mm_commeca"
                    strValore = NTSCStr(dr("mm_commeca"))
                Case "mm_commeca.co_descr1"
                    strValore = NTSCStr(dr("co_descr1mm"))
                Case "mm_tiporiga"
                    strValore = NTSCStr(dr("mm_tiporiga"))
                Case "mm_note"
                    strValore = NTSCStr(dr("mm_note"))
                Case "xx_datsta"
                    ' The print date comes from a member of the class and does not depend on the
                    ' row.
                    strValore = dtStowDataElab.ToShortDateString
                Case Else
                    ' Unknown fields go to the base class with the original row, and its result is
                    ' returned unchanged.
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            ' This only clears the local reference, and the caller's row stays as it is.
            dr = Nothing

            Return True
        Catch ex As Exception
            ' On the event path the function ends without a Return, so the caller gets False and
            ' strValore keeps whatever was assigned before the failure.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
