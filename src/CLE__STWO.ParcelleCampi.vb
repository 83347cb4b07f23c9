Partial Public Class CLE__STWO
    Inherits CLE__WORD

    ''' <summary>
    ''' Maps one template field name to its value for the current document row and writes it to
    ''' strValore. It returns True when the field is handled here and leaves any other field to the
    ''' base handler. Every field reads its column by name, so dtr must carry that column; otherwise
    ''' the DataRow indexer throws and the error handling below runs.
    ''' </summary>
    Public Overridable Function SostituisciCampoBnpaboll(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        ' The Try covers the whole dispatch, including the base call in Case Else. A missing
        ' column or a failed conversion in any branch therefore ends in the single Catch below,
        ' and no later field is touched in that call.
        Try
            ' A field is handled here only when strCampo matches one of the literal Case strings
            ' below. Any other name, including one that only looks similar, goes to Case Else and
            ' is resolved by the base class.
            Select Case strCampo
                '-----------------------------------
                '---SOSTITUZIONE DATI ANSPA CONTO---
                '-----------------------------------
                Case "tm_conto"
                    strValore = NTSCStr(dtr("tm_conto"))
                ' Customer fields are read from joined columns without the tm_ prefix, so the row
                ' must already include the customer data.
                Case "tm_conto.an_descr1"
                    ' an_descr1 and an_descr2 are separate template fields. Each is copied as it
                    ' stands, and nothing here joins or trims them together.
                    strValore = NTSCStr(dtr("an_descr1"))
                Case "tm_conto.an_descr2"
                    strValore = NTSCStr(dtr("an_descr2"))
                Case "tm_conto.an_indir"
                    strValore = NTSCStr(dtr("an_indir"))
                Case "tm_conto.an_cap"
                    strValore = NTSCStr(dtr("an_cap"))
                Case "tm_conto.an_citta"
                    strValore = NTSCStr(dtr("an_citta"))
                Case "tm_conto.an_prov"
                    strValore = NTSCStr(dtr("an_prov"))
                Case "tm_conto.an_stato"
                    strValore = NTSCStr(dtr("an_stato"))
                Case "tm_conto.an_stato.tb_desstat"
                    ' The dotted field name is only a lookup key for the template. The row holds
                    ' one flat column, tb_desstat, so the country description must already be
                    ' joined into dtr. The same pattern applies to the tb_destpbf, tb_despaga and
                    ' tb_descena cases below.
                    strValore = NTSCStr(dtr("tb_desstat"))
                Case "tm_conto.an_telef"
                    strValore = NTSCStr(dtr("an_telef"))
                Case "tm_conto.an_faxtlx"
                    strValore = NTSCStr(dtr("an_faxtlx"))
                Case "tm_conto.an_email"
                    strValore = NTSCStr(dtr("an_email"))
                Case "tm_conto.an_website"
                    strValore = NTSCStr(dtr("an_website"))
                Case "tm_conto.an_codfis"
                    strValore = NTSCStr(dtr("an_codfis"))
                Case "tm_conto.an_pariva"
                    strValore = NTSCStr(dtr("an_pariva"))
                Case "tm_conto.an_contatt"
                    strValore = NTSCStr(dtr("an_contatt"))
                    '--------------------------------------------------------
                    '---TIPO DOCUMENTO (fattura/nota di accredito-storno)---
                    '--------------------------------------------------------
                Case "xx_tipork"
                    ' Only codes 1 to 5 set a value. Any other code, or an empty value, leaves
                    ' strValore as the caller passed it, and the field is still reported as
                    ' handled.
                    Select Case dtr("tm_tipork").ToString
                        ' The code is compared as text after ToString. A numeric 3 in tm_tipork
                        ' becomes "3" and selects the third label. A value with padding, such as "
                        ' 3", matches none of the cases.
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
                    ' This field uses ToString directly instead of NTSCStr. A DBNull value gives
                    ' an empty string, because DBNull.ToString returns "".
                    strValore = dtr("tm_tipork").ToString
                    '-----------------------------------------------------
                    '---SOSTITUZIONE DATI ANSPA SCHEDA CONTABILI GENERALI---
                Case "tm_anno"
                    strValore = NTSCStr(dtr("tm_anno"))
                Case "tm_serie"
                    ' tm_serie uses the same ToString pattern as tm_tipork, so a null series
                    ' prints as empty text.
                    strValore = dtr("tm_serie").ToString
                Case "tm_numdoc"
                    strValore = NTSCStr(dtr("tm_numdoc"))
                Case "xx_numdoc"
                    ' xx_numdoc is read by that exact name, although it is not a tm_ column.
                    ' Whatever fills dtr must provide a column called xx_numdoc.
                    strValore = NTSCStr(dtr("xx_numdoc"))
                Case "tm_datdoc"
                    ' ToShortDateString follows the current culture, so the date layout depends on
                    ' the machine's regional settings.
                    strValore = NTSCDate(dtr("tm_datdoc")).ToShortDateString
                Case "tm_riferim"
                    strValore = NTSCStr(dtr("tm_riferim"))
                Case "tm_tipobf"
                    strValore = NTSCStr(dtr("tm_tipobf"))
                Case "tm_tipobf.tb_destpbf"
                    strValore = NTSCStr(dtr("tb_destpbf"))
                Case "tm_codpaga"
                    strValore = NTSCStr(dtr("tm_codpaga"))
                Case "tm_codpaga.tb_despaga"
                    strValore = NTSCStr(dtr("tb_despaga"))
                Case "tm_datapag"
                    ' The payment date uses the same culture-dependent short date layout as
                    ' tm_datdoc.
                    strValore = NTSCDate(dtr("tm_datapag")).ToShortDateString
                Case "tm_listino"
                    strValore = NTSCStr(dtr("tm_listino"))
                Case "tm_speinc"
                    ' Every field formatted with oApp.FormatImporti shows the same decimals and
                    ' grouping. Changing that application format changes all of these amounts
                    ' together.
                    strValore = NTSCDec(dtr("tm_speinc")).ToString(oApp.FormatImporti)
                Case "tm_note"
                    strValore = NTSCStr(dtr("tm_note"))
                Case "tm_codese"
                    strValore = NTSCStr(dtr("tm_codese"))
                Case "tm_codese.tb_desciva"
                    ' The exemption description is read from the column desciva, not from a column
                    ' named after the template field.
                    strValore = NTSCStr(dtr("desciva"))
                Case "tm_annpar"
                    strValore = NTSCStr(dtr("tm_annpar"))
                Case "tm_alfpar"
                    strValore = NTSCStr(dtr("tm_alfpar"))
                Case "tm_numpar"
                    strValore = NTSCStr(dtr("tm_numpar"))
                Case "tm_datpar"
                    ' The date of the linked document number (tm_annpar, tm_alfpar, tm_numpar)
                    ' follows the same short date rule.
                    strValore = NTSCDate(dtr("tm_datpar")).ToShortDateString
                Case "tm_pagato"
                    ' tm_pagato and tm_abbuono on the next lines are printed as stored amounts.
                    ' They are not subtracted from any total in this method.
                    strValore = NTSCDec(dtr("tm_pagato")).ToString(oApp.FormatImporti)
                Case "tm_abbuono"
                    strValore = NTSCDec(dtr("tm_abbuono")).ToString(oApp.FormatImporti)
                    '-----------------------------------------------
                    '---SOSTITUZIONE DATI ANSPA SCHEDA CONTABILI---
                    '-----------------------------------------------
                Case "tm_commeca"
                    strValore = NTSCStr(dtr("tm_commeca"))
                Case "tm_commeca.co_descr1"
                    ' tm_commeca.co_descr1 reads co_descr1, while mm_commeca.co_descr1 reads
                    ' co_descr1mm. The two job descriptions therefore come from separate columns
                    ' of the same row and do not overwrite each other.
                    strValore = NTSCStr(dtr("co_descr1"))
                Case "tm_subcommeca"
                    strValore = NTSCStr(dtr("tm_subcommeca"))
                Case "tm_codcena"
                    strValore = NTSCStr(dtr("tm_codcena"))
                Case "tm_codcena.tb_descena"
                    strValore = NTSCStr(dtr("tb_descena"))
                Case "tm_abi"
                    ' This field uses CStr instead of NTSCStr, so a DBNull value raises
                    ' InvalidCastException and control passes to the Catch block. The same holds
                    ' for tm_cab on the next case.
                    strValore = CStr(dtr("tm_abi"))
                Case "tm_cab"
                    strValore = CStr(dtr("tm_cab"))
                Case "tm_banc1"
                    strValore = NTSCStr(dtr("tm_banc1"))
                Case "tm_banc2"
                    strValore = NTSCStr(dtr("tm_banc2"))
                Case "tm_ultagg"
                    ' The last-update stamp ignores the short date setting. It uses a fixed day,
                    ' month, two-digit year and 24-hour time, but the slash and colon still come
                    ' from the culture's date and time separators.
                    strValore = NTSCDate(dtr("tm_ultagg")).ToString("dd/MM/yy HH:mm:ss")
                Case "tm_codiva_1"
                    ' The VAT breakdown has eight parallel slots. For slot n, tm_codiva_n is the
                    ' code, Aliqn the rate, Descivan the description, tm_imponib_n the taxable
                    ' amount and tm_imposta_n the tax.
                    strValore = NTSCStr(dtr("tm_codiva_1"))
                Case "tm_codiva_2"
                    strValore = NTSCStr(dtr("tm_codiva_2"))
                Case "tm_codiva_3"
                    strValore = NTSCStr(dtr("tm_codiva_3"))
                Case "tm_codiva_4"
                    strValore = NTSCStr(dtr("tm_codiva_4"))
                Case "tm_codiva_5"
                    strValore = NTSCStr(dtr("tm_codiva_5"))
                Case "tm_codiva_6"
                    strValore = NTSCStr(dtr("tm_codiva_6"))
                Case "tm_codiva_7"
                    strValore = NTSCStr(dtr("tm_codiva_7"))
                Case "tm_codiva_8"
                    strValore = NTSCStr(dtr("tm_codiva_8"))
                Case "xx_aliq_1"
                    ' The rate uses a fixed two-decimal pattern instead of an application format.
                    ' A rate of 22 prints as 22.00, with the current culture's decimal separator.
                    strValore = NTSCDec(dtr("Aliq1")).ToString("0.00")
                Case "xx_aliq_2"
                    strValore = NTSCDec(dtr("Aliq2")).ToString("0.00")
                Case "xx_aliq_3"
                    strValore = NTSCDec(dtr("Aliq3")).ToString("0.00")
                Case "xx_aliq_4"
                    strValore = NTSCDec(dtr("Aliq4")).ToString("0.00")
                Case "xx_aliq_5"
                    strValore = NTSCDec(dtr("Aliq5")).ToString("0.00")
                Case "xx_aliq_6"
                    strValore = NTSCDec(dtr("Aliq6")).ToString("0.00")
                Case "xx_aliq_7"
                    strValore = NTSCDec(dtr("Aliq7")).ToString("0.00")
                Case "xx_aliq_8"
                    strValore = NTSCDec(dtr("Aliq8")).ToString("0.00")
                Case "xx_desciva_1"
                    ' These same description columns are what xx_imposta_n prints in place of the
                    ' tax when the slot's rate is zero.
                    strValore = NTSCStr(dtr("Desciva1"))
                Case "xx_desciva_2"
                    strValore = NTSCStr(dtr("Desciva2"))
                Case "xx_desciva_3"
                    strValore = NTSCStr(dtr("Desciva3"))
                Case "xx_desciva_4"
                    strValore = NTSCStr(dtr("Desciva4"))
                Case "xx_desciva_5"
                    strValore = NTSCStr(dtr("Desciva5"))
                Case "xx_desciva_6"
                    strValore = NTSCStr(dtr("Desciva6"))
                Case "xx_desciva_7"
                    strValore = NTSCStr(dtr("Desciva7"))
                Case "xx_desciva_8"
                    strValore = NTSCStr(dtr("Desciva8"))
                Case "xx_totimponib"
                    ' All eight taxable slots are added whether or not a VAT code is set in them,
                    ' e.g. 100.00 + 50.00 + six zeros = 150.00.
                    strValore = (NTSCDec(dtr("tm_imponib_1")) + NTSCDec(dtr("tm_imponib_2")) + NTSCDec(dtr("tm_imponib_3")) + NTSCDec(dtr("tm_imponib_4")) + NTSCDec(dtr("tm_imponib_5")) + NTSCDec(dtr("tm_imponib_6")) + NTSCDec(dtr("tm_imponib_7")) + NTSCDec(dtr("tm_imponib_8"))).ToString(oApp.FormatImporti)
                Case "xx_totimposta"
                    ' The total tax is built the same way from the eight tax slots. It uses the
                    ' stored amounts, not the text shown by xx_imposta_n for zero-rate slots.
                    strValore = (NTSCDec(dtr("tm_imposta_1")) + NTSCDec(dtr("tm_imposta_2")) + NTSCDec(dtr("tm_imposta_3")) + NTSCDec(dtr("tm_imposta_4")) + NTSCDec(dtr("tm_imposta_5")) + NTSCDec(dtr("tm_imposta_6")) + NTSCDec(dtr("tm_imposta_7")) + NTSCDec(dtr("tm_imposta_8"))).ToString(oApp.FormatImporti)
                Case "tm_imponib_1"
                    ' Each slot's taxable amount is formatted on its own. xx_totimponib above is
                    ' the sum of these eight values.
                    strValore = NTSCDec(dtr("tm_imponib_1")).ToString(oApp.FormatImporti)
                Case "tm_imponib_2"
                    strValore = NTSCDec(dtr("tm_imponib_2")).ToString(oApp.FormatImporti)
                Case "tm_imponib_3"
                    strValore = NTSCDec(dtr("tm_imponib_3")).ToString(oApp.FormatImporti)
                Case "tm_imponib_4"
                    strValore = NTSCDec(dtr("tm_imponib_4")).ToString(oApp.FormatImporti)
                Case "tm_imponib_5"
                    strValore = NTSCDec(dtr("tm_imponib_5")).ToString(oApp.FormatImporti)
                Case "tm_imponib_6"
                    strValore = NTSCDec(dtr("tm_imponib_6")).ToString(oApp.FormatImporti)
                Case "tm_imponib_7"
                    strValore = NTSCDec(dtr("tm_imponib_7")).ToString(oApp.FormatImporti)
                Case "tm_imponib_8"
                    strValore = NTSCDec(dtr("tm_imponib_8")).ToString(oApp.FormatImporti)
                Case "xx_imposta_1"
                    ' When the rate in this slot is zero, the VAT description is printed instead
                    ' of the tax amount, so exempt or non-taxable slots show their wording rather
                    ' than a zero figure.
                    If NTSCDec(dtr("Aliq1")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva1"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_1")).ToString(oApp.FormatImporti)
                    End If
                ' Slots 2 to 8 repeat slot 1's rule with their own Aliq, Desciva and tm_imposta
                ' columns. A change to the rule has to be made in all eight branches to keep the
                ' slots consistent.
                Case "xx_imposta_2"
                    If NTSCDec(dtr("Aliq2")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva2"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_2")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_3"
                    If NTSCDec(dtr("Aliq3")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva3"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_3")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_4"
                    If NTSCDec(dtr("Aliq4")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva4"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_4")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_5"
                    If NTSCDec(dtr("Aliq5")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva5"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_5")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_6"
                    If NTSCDec(dtr("Aliq6")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva6"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_6")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_7"
                    If NTSCDec(dtr("Aliq7")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva7"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_7")).ToString(oApp.FormatImporti)
                    End If
                Case "xx_imposta_8"
                    If NTSCDec(dtr("Aliq8")) = 0 Then
                        strValore = NTSCStr(dtr("Desciva8"))
                    Else
                        strValore = NTSCDec(dtr("tm_imposta_8")).ToString(oApp.FormatImporti)
                    End If
                Case "tm_compens"
                    ' tm_compens is printed as a stored amount. None of the totals computed in
                    ' this method add or subtract it.
                    strValore = NTSCDec(dtr("tm_compens")).ToString(oApp.FormatImporti)
                Case "tm_totaccscal"
                    strValore = NTSCDec(dtr("tm_totaccscal")).ToString(oApp.FormatImporti)
                Case "tm_totaccscal.tabvpar_3.tb_desvpar"
                    ' DesAcconti supplies the text for the advance-tax line. Like DesSpegen and
                    ' DesCascom below, it is read by that column name from dtr.
                    strValore = NTSCStr(dtr("DesAcconti"))
                Case "tm_spegen"
                    strValore = NTSCDec(dtr("tm_spegen")).ToString(oApp.FormatImporti)
                Case "tm_perspegen"
                    ' Percentages use the discount format instead of the amount format. The same
                    ' applies to the fund and withholding rates.
                    strValore = NTSCDec(dtr("tm_perspegen")).ToString(oApp.FormatSconti)
                Case "tm_spegen.tabvpar_2.tb_desvpar"
                    strValore = NTSCStr(dtr("DesSpegen"))
                Case "tm_speinc"
                    strValore = NTSCDec(dtr("tm_speinc")).ToString(oApp.FormatImporti)
                Case "tm_cascom.tabvpar_1.tb_desvpar"
                    strValore = NTSCStr(dtr("DesCascom"))
                Case "xx_cascom"
                    ' This base comes from a member of the class, not from the row, so it shows
                    ' whatever was last assigned to it before this call.
                    strValore = dPabollBaseCascom.ToString(oApp.FormatImporti)
                Case "tm_cascom"
                    ' The fund rate is formatted as a percentage with FormatSconti. Its base
                    ' (xx_cascom) uses the amount format, and its description (DesCascom) is plain
                    ' text.
                    strValore = NTSCDec(dtr("tm_cascom")).ToString(oApp.FormatSconti)
                Case "tm_nonsoggiva"
                    ' tm_nonsoggiva and tm_nonsogg on the next case are separate columns, each
                    ' printed as its own amount.
                    strValore = NTSCDec(dtr("tm_nonsoggiva")).ToString(oApp.FormatImporti)
                Case "tm_nonsogg"
                    strValore = NTSCDec(dtr("tm_nonsogg")).ToString(oApp.FormatImporti)
                Case "tm_bolli"
                    strValore = NTSCDec(dtr("tm_bolli")).ToString(oApp.FormatImporti)
                Case "tm_totdoc"
                    ' tm_totdoc prints the stored document total. xx_totdoc below prints the net
                    ' amount derived from it.
                    strValore = NTSCDec(dtr("tm_totdoc")).ToString(oApp.FormatImporti)
                Case "tm_perrite"
                    ' The three withholding fields come from two sources. The rate (tm_perrite)
                    ' and the amount (tm_ritenut) are read from dtr, and the base is read from
                    ' dPabollBaseRit.
                    strValore = NTSCDec(dtr("tm_perrite")).ToString(oApp.FormatSconti)
                Case "xx_baserit"
                    ' Like the fund base above, the withholding base is read from a member rather
                    ' than from dtr and must be set for the current document beforehand.
                    strValore = dPabollBaseRit.ToString(oApp.FormatImporti)
                Case "tm_ritenut"
                    ' This stored withholding amount is also subtracted in xx_totdoc, so the two
                    ' fields agree only when both read the same row.
                    strValore = NTSCDec(dtr("tm_ritenut")).ToString(oApp.FormatImporti)
                Case "tm_altriprev"
                    strValore = NTSCDec(dtr("tm_altriprev")).ToString(oApp.FormatImporti)
                Case "xx_totdoc"
                    ' The net amount to pay is the document total minus withholding tax and other
                    ' contributions, e.g. 1000.00 - 200.00 - 40.00 = 760.00.
                    strValore = (NTSCDec(dtr("tm_totdoc")) - NTSCDec(dtr("tm_ritenut")) - NTSCDec(dtr("tm_altriprev"))).ToString(oApp.FormatImporti)
                    '-----------------------------------------------------
                Case "tm_datsca_1"
                    ' Up to five due dates are printed, each with the culture's short date layout.
                    ' The matching amounts are tm_impsca_1 to tm_impsca_5 below, with the same
                    ' index.
                    strValore = NTSCDate(dtr("tm_datsca_1")).ToShortDateString
                Case "tm_datsca_2"
                    strValore = NTSCDate(dtr("tm_datsca_2")).ToShortDateString
                Case "tm_datsca_3"
                    strValore = NTSCDate(dtr("tm_datsca_3")).ToShortDateString
                Case "tm_datsca_4"
                    strValore = NTSCDate(dtr("tm_datsca_4")).ToShortDateString
                Case "tm_datsca_5"
                    strValore = NTSCDate(dtr("tm_datsca_5")).ToShortDateString
                    '-----------------------------------------------------
                Case "tm_impsca_1"
                    ' Instalment amounts use the amount format. They are printed as stored and not
                    ' checked against tm_totdoc.
                    strValore = NTSCDec(dtr("tm_impsca_1")).ToString(oApp.FormatImporti)
                Case "tm_impsca_2"
                    strValore = NTSCDec(dtr("tm_impsca_2")).ToString(oApp.FormatImporti)
                Case "tm_impsca_3"
                    strValore = NTSCDec(dtr("tm_impsca_3")).ToString(oApp.FormatImporti)
                Case "tm_impsca_4"
                    strValore = NTSCDec(dtr("tm_impsca_4")).ToString(oApp.FormatImporti)
                Case "tm_impsca_5"
                    strValore = NTSCDec(dtr("tm_impsca_5")).ToString(oApp.FormatImporti)
                    '-----------------------------------------------------
                Case "mm_riga"
                    ' From here the fields carry the mm_ prefix and are resolved from the same
                    ' dtr. When a template asks for them, the row passed in must also carry these
                    ' line columns.
                    strValore = NTSCStr(dtr("mm_riga"))
                Case "mm_codvpar"
                    strValore = NTSCStr(dtr("mm_codvpar"))
                Case "mm_codvpar.tb_desvpar"
                    strValore = NTSCStr(dtr("tb_desvpar"))
                Case "mm_unmis"
                    strValore = NTSCStr(dtr("mm_unmis"))
                Case "mm_descr"
                    strValore = NTSCStr(dtr("mm_descr"))
                Case "mm_quant"
                    ' Quantity and unit price each use their own application format, FormatQta and
                    ' FormatPrzUn. These are separate from the amount format used by mm_valore.
                    strValore = NTSCDec(dtr("mm_quant")).ToString(oApp.FormatQta)
                Case "mm_prezzo"
                    strValore = NTSCDec(dtr("mm_prezzo")).ToString(oApp.FormatPrzUn)
                Case "mm_valore"
                    strValore = NTSCDec(dtr("mm_valore")).ToString(oApp.FormatImporti)
                Case "mm_codiva"
                    strValore = NTSCStr(dtr("mm_codiva"))
                Case "mm_codiva.tb_desciva"
                    ' The line VAT description is read from Desciva, a column without a slot
                    ' number, distinct from Desciva1 to Desciva8.
                    strValore = NTSCStr(dtr("Desciva"))
                Case "mm_commeca"
                    strValore = NTSCStr(dtr("mm_commeca"))
                Case "mm_commeca.co_descr1"
                    strValore = NTSCStr(dtr("co_descr1mm"))
                Case "mm_tiporiga"
                    ' The line type is printed as stored. No code-to-label mapping is applied
                    ' here, unlike xx_tipork for the document type.
                    strValore = NTSCStr(dtr("mm_tiporiga"))
                Case "mm_note"
                    strValore = NTSCStr(dtr("mm_note"))
                Case "xx_datsta"
                    ' The print date comes from a member of the class and does not depend on the
                    ' row.
                    strValore = dtStowDataElab.ToShortDateString
                Case Else
                    ' Unknown fields go to the base class with the row, and its result is
                    ' returned unchanged.
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            ' Every matched case above falls through to this line, and only Case Else returns its
            ' own result. So for any field listed here the function reports True, even when the
            ' value assigned is empty.
            Return True
        Catch ex As Exception
            ' On the event path the function ends without a Return, so the caller gets False and
            ' strValore keeps whatever was assigned before the failure.
            If GestErrorCallThrow() Then
                ' GestErrorCallThrow picks the path. On this branch the formatted error is
                ' rethrown as NTSException, so the caller gets an exception instead of a return
                ' value.
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' On this branch the same GestError text is raised as a remote event, and
                ' execution continues past End Try.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
