' Builds the display text for one named field of a document from a single data row, for text
' substitution in a Word document. The row supplies the record's own columns, plus description,
' address and bank columns that sit in the same row; derived values such as interest, totals and
' protocol numbers come from class fields instead. The method first derives bank coordinates from
' sc_numcc and tb_iban. It then dispatches on the field name, formatting amounts with the
' application's amount format strings and dates as short dates. Unmatched names go to the base
' class's SostituisciCampo, and any exception is turned into a visible marker in the text.
Imports SytaVan.CLN__STD

Partial Public Class CLE__STWO
    Inherits CLE__WORD

#Region "Metodi specifici per tipo documento"

    ''' <summary>
    ''' Returns True with strValore set when the field is handled here, the base class's result for
    ''' unknown names, or False with a marker text. strValore is ByRef, so a branch that assigns
    ''' nothing leaves the caller's value in place.
    ''' </summary>
    Public Overridable Function SostituisciCampoBncgstsc(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        '---------------------------------------------------------------------------------------------
        ' Sostituisce i campi relativi al documento con il testo specificato su visualbasic word 
        ' Input	: datarow documento e nomi colonne
        ' Output: ritorna il testo sostituito
        '---------------------------------------------------------------------------------------------
        Dim strCin As String = ""
        ' strAbi and strCin are filled before the Select Case on every call, whatever field is
        ' asked for. So the row must have an sc_numcc column even to substitute an unrelated
        ' field; otherwise the Catch handles the call.
        Dim strAbi As String = ""
        ' tb_iban is also read on every call, so rows without that column fail for every field,
        ' not only for tabbanc.tb_iban.
        Dim strIban As String = ""
        ' Every failure in this block, including a missing column or a DBNull assigned straight to
        ' a String, lands in the Catch. There the field is reported as unknown in the text and
        ' False is returned.
        Try
            'Prendo il codice abi cab da sc_numcc e separo il cin e compongo l'abi
            If Trim(NTSCStr(dtr("sc_numcc"))) <> "" Then
                ' InStr is 1-based and returns 0 when there is no "#", so this branch splits the
                ' value only when a separator is present.
                If InStr(1, NTSCStr(dtr("sc_numcc")), "#") > 0 Then
                    ' The part after the first "#" becomes the CIN. For example, "0306909606#X"
                    ' gives strCin "X".
                    strCin = Mid(NTSCStr(dtr("sc_numcc")), InStr(1, NTSCStr(dtr("sc_numcc")), "#") + 1)
                    ' The part before "#" is left-padded with zeros and cut to its last 12
                    ' characters. "123#X" gives "000000000123"; a prefix longer than 12 keeps only
                    ' its rightmost 12 characters.
                    strAbi = Right("".PadLeft(12, "0"c) & Mid(NTSCStr(dtr("sc_numcc")), 1, InStr(1, NTSCStr(dtr("sc_numcc")), "#") - 1), 12)
                Else
                    ' Without a "#", the whole value is used unpadded and strCin stays empty.
                    strAbi = NTSCStr(dtr("sc_numcc"))
                End If
            End If
            ' Kept so tabbanc.tb_iban can be answered from the local value.
            strIban = NTSCStr(dtr("tb_iban"))

            'Sostituzione del valore
            Select Case strCampo

                ' Amounts in the base currency use oApp.FormatImporti; currency amounts further
                ' down use oApp.FormatImpVal.
                Case "sc_importo"
                    strValore = Format(dtr("sc_importo"), oApp.FormatImporti)
                Case "sc_conto"
                    strValore = dtr("sc_conto")
                Case "sc_annpar"
                    strValore = dtr("sc_annpar")
                Case "sc_alfpar"
                    strValore = NTSCStr(dtr("sc_alfpar"))
                Case "sc_numpar"
                    strValore = dtr("sc_numpar")
                Case "sc_numrata"
                    strValore = dtr("sc_numrata")
                Case "sc_datsca"
                    ' ToShortDateString follows the current culture, so the date layout depends on
                    ' the machine's regional settings.
                    strValore = NTSCDate(dtr("sc_datsca")).ToShortDateString
                Case "sc_causale"
                    strValore = dtr("sc_causale")
                Case "sc_causale.tb_descauc"
                    strValore = NTSCStr(dtr("tb_descauc"))
                Case "sc_descr"
                    strValore = NTSCStr(dtr("sc_descr"))
                Case "sc_darave"
                    strValore = NTSCStr(dtr("sc_darave"))
                Case "sc_importoda"
                    ' The sign reversal needs an an_tipo column; rows without it always print
                    ' sc_importoda as stored.
                    If dtr.Table.Columns.Contains("an_tipo") Then
                        ' And binds tighter than Or, so this reads as (C and A) or (F and D). For
                        ' example, an_tipo "C", sc_darave "A" and sc_importoda 150 print -150.
                        ' VB's And/Or do not short-circuit, so all four column reads always run.
                        If NTSCStr(dtr("an_tipo")) = "C" And NTSCStr(dtr("sc_darave")) = "A" Or NTSCStr(dtr("an_tipo")) = "F" And NTSCStr(dtr("sc_darave")) = "D" Then
                            strValore = Format(NTSCDec(dtr("sc_importoda")) * -1, oApp.FormatImporti)
                        Else
                            strValore = Format(dtr("sc_importoda"), oApp.FormatImporti)
                        End If
                    Else
                        strValore = Format(dtr("sc_importoda"), oApp.FormatImporti)
                    End If
                Case "sc_datdoc"
                    strValore = NTSCDate(dtr("sc_datdoc")).ToShortDateString
                Case "sc_alfdoc"
                    strValore = NTSCStr(dtr("sc_alfdoc"))
                Case "sc_numdoc"
                    strValore = dtr("sc_numdoc")
                Case "sc_insolu"
                    strValore = NTSCStr(dtr("sc_insolu"))
                Case "sc_codpaga"
                    strValore = dtr("sc_codpaga")
                Case "sc_codpaga.tb_despaga"
                    strValore = NTSCStr(dtr("tb_despaga"))
                Case "sc_tippaga"
                    strValore = dtr("sc_tippaga")
                Case "sc_codbanc"
                    strValore = dtr("sc_codbanc")
                Case "sc_sollec"
                    strValore = dtr("sc_sollec")
                Case "sc_codvalu"
                    strValore = dtr("sc_codvalu")
                Case "sc_impval"
                    strValore = Format(dtr("sc_impval"), oApp.FormatImpVal)
                Case "sc_impvalda"
                    ' Same sign rule as sc_importoda, applied to the currency amount with the
                    ' currency format.
                    If dtr.Table.Columns.Contains("an_tipo") Then
                        If NTSCStr(dtr("an_tipo")) = "C" And NTSCStr(dtr("sc_darave")) = "A" Or NTSCStr(dtr("an_tipo")) = "F" And NTSCStr(dtr("sc_darave")) = "D" Then
                            strValore = Format(NTSCDec(dtr("sc_impvalda")) * -1, oApp.FormatImpVal)
                        Else
                            strValore = Format(dtr("sc_impvalda"), oApp.FormatImpVal)
                        End If
                    Else
                        strValore = Format(dtr("sc_impvalda"), oApp.FormatImpVal)
                    End If
                Case "sc_codcage"
                    strValore = dtr("sc_codcage")
                Case "sc_abi"
                    strValore = dtr("sc_abi")
                Case "sc_cab"
                    strValore = dtr("sc_cab")
                Case "sc_prefiban"
                    strValore = dtr("sc_prefiban")
                Case "sc_iban"
                    strValore = dtr("sc_iban")
                Case "sc_swift"
                    strValore = dtr("sc_swift")
                Case "sc_subcommeca"
                    strValore = dtr("sc_subcommeca")
                Case "sc_cambio"
                    strValore = dtr("sc_cambio")
                Case "sc_impfat"
                    strValore = Format(dtr("sc_impfat"), oApp.FormatImporti)
                Case "sc_salcon"
                    strValore = NTSCStr(dtr("sc_salcon"))
                Case "sc_banc1"
                    strValore = NTSCStr(dtr("sc_banc1"))
                Case "sc_banc2"
                    strValore = NTSCStr(dtr("sc_banc2"))
                Case "sc_flsaldato"
                    strValore = NTSCStr(dtr("sc_flsaldato"))
                Case "sc_dtdist"
                    strValore = NTSCDate(dtr("sc_dtdist")).ToShortDateString
                Case "sc_opdist"
                    strValore = NTSCStr(dtr("sc_opdist"))
                Case "sc_dtsaldato"
                    strValore = NTSCDate(dtr("sc_dtsaldato")).ToShortDateString
                Case "sc_coddest"
                    strValore = dtr("sc_coddest")
                Case "sc_bolli"
                    strValore = Format(dtr("sc_bolli"), oApp.FormatImporti)
                Case "sc_speins"
                    strValore = Format(dtr("sc_speins"), oApp.FormatImporti)
                Case "sc_anndist"
                    strValore = dtr("sc_anndist")
                Case "sc_numdist"
                    strValore = dtr("sc_numdist")
                Case "sc_datreg"
                    strValore = NTSCDate(dtr("sc_datreg")).ToShortDateString
                Case "sc_commeca"
                    strValore = dtr("sc_commeca")
                Case "sc_numprot"
                    strValore = dtr("sc_numprot")
                ' The sc_conto.* names read unsuffixed an_* columns of the same row.
                Case "sc_conto.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                Case "sc_conto.an_descr2"
                    strValore = NTSCStr(dtr("an_descr2"))
                Case "sc_conto.an_indir"
                    strValore = NTSCStr(dtr("an_indir"))
                Case "sc_conto.an_cap"
                    strValore = NTSCStr(dtr("an_cap"))
                Case "sc_conto.an_citta"
                    strValore = NTSCStr(dtr("an_citta"))
                Case "sc_conto.an_prov"
                    strValore = NTSCStr(dtr("an_prov"))
                Case "sc_conto.an_stato"
                    strValore = NTSCStr(dtr("an_stato"))
                Case "sc_conto.an_stato.tb_desstat"
                    strValore = NTSCStr(dtr("tb_desstat"))
                Case "sc_conto.an_telef"
                    strValore = NTSCStr(dtr("an_telef"))
                Case "sc_conto.an_cell"
                    strValore = NTSCStr(dtr("an_cell"))
                Case "sc_conto.an_faxtlx"
                    strValore = NTSCStr(dtr("an_faxtlx"))
                Case "sc_conto.an_email"
                    strValore = NTSCStr(dtr("an_email"))
                Case "sc_conto.an_website"
                    strValore = NTSCStr(dtr("an_website"))
                Case "xx_numdoc"
                    strValore = NTSCStr(dtr("xx_numdoc"))
                Case "xx_destippaga"
                    ' Codes 1 to 5 map to fixed labels. Any other value, including 0, assigns
                    ' nothing, so the caller's incoming text is kept and True is still returned.
                    Select Case NTSCInt(dtr("sc_tippaga"))
                        Case 1
                            strValore = "Tratta"
                        Case 2
                            strValore = "R.B. o RIBA"
                        Case 3
                            strValore = "Rim. diretta"
                        Case 4
                            strValore = "Contanti"
                        Case 5
                            strValore = "Accr. bancario"
                    End Select
                Case "sc_codbanc.tb_desbanc"
                    strValore = NTSCStr(dtr("tb_desbanc"))
                Case "sc_codbanc.tb_abi"
                    strValore = NTSCStr(dtr("tb_abi"))
                Case "sc_codbanc.tb_cab"
                    strValore = NTSCStr(dtr("tb_cab"))
                Case "sc_codvalu.tb_desvalu"
                    strValore = NTSCStr(dtr("tb_desvalu"))
                Case "sc_codvalu.tb_nomvalu"
                    strValore = NTSCStr(dtr("tb_nomvalu"))
                Case "sc_codcage.tb_descage"
                    strValore = NTSCStr(dtr("tb_descage"))
                Case "sc_codcage.tb_codforn.an_descr1"
                    ' The _1 suffix keeps these an_* columns apart from the unsuffixed ones that
                    ' answer sc_conto.* in the same row.
                    strValore = NTSCStr(dtr("an_descr1_1"))
                Case "sc_codcage.tb_codforn.an_descr2"
                    strValore = NTSCStr(dtr("an_descr2_1"))
                Case "sc_codcage.tb_codforn.an_indir"
                    strValore = NTSCStr(dtr("an_indir_1"))
                Case "sc_codcage.tb_codforn.an_cap"
                    strValore = NTSCStr(dtr("an_cap_1"))
                Case "sc_codcage.tb_codforn.an_citta"
                    strValore = NTSCStr(dtr("an_citta_1"))
                Case "sc_codcage.tb_codforn.an_prov"
                    strValore = NTSCStr(dtr("an_prov_1"))
                Case "sc_codcage.tb_codforn.an_stato"
                    strValore = NTSCStr(dtr("an_stato_1"))
                Case "sc_codcage.tb_codforn.an_telef"
                    strValore = NTSCStr(dtr("an_telef_1"))
                Case "sc_codcage.tb_codforn.an_faxtlx"
                    strValore = NTSCStr(dtr("an_faxtlx_1"))
                Case "sc_codcage.tb_codforn.an_email"
                    strValore = NTSCStr(dtr("an_email_1"))
                Case "sc_codcage.tb_codforn.an_website"
                    strValore = NTSCStr(dtr("an_website_1"))
                Case "tabbanc.tb_desbanc2"
                    strValore = NTSCStr(dtr("tb_desbanc2"))
                Case "tabbanc.tb_desbanc3"
                    strValore = NTSCStr(dtr("tb_desbanc3"))
                Case "tabbanc.tb_swift"
                    strValore = NTSCStr(dtr("tb_swift"))
                Case "sc_controp.an_descr1"
                    ' The _2 suffix is a third set of an_* columns in the row, answering the
                    ' sc_controp.* names.
                    strValore = NTSCStr(dtr("an_descr1_2"))
                Case "sc_controp.an_descr2"
                    strValore = NTSCStr(dtr("an_descr2_2"))
                Case "sc_controp.an_indir"
                    strValore = NTSCStr(dtr("an_indir_2"))
                Case "sc_controp.an_cap"
                    strValore = NTSCStr(dtr("an_cap_2"))
                Case "sc_controp.an_citta"
                    strValore = NTSCStr(dtr("an_citta_2"))
                Case "sc_controp.an_prov"
                    strValore = NTSCStr(dtr("an_prov_2"))
                Case "sc_controp.an_stato"
                    strValore = NTSCStr(dtr("an_stato_2"))
                Case "sc_controp.an_telef"
                    strValore = NTSCStr(dtr("an_telef_2"))
                Case "sc_controp.an_faxtlx"
                    strValore = NTSCStr(dtr("an_faxtlx_2"))
                Case "sc_controp.an_email"
                    strValore = NTSCStr(dtr("an_email_2"))
                Case "sc_controp.an_website"
                    strValore = NTSCStr(dtr("an_website_2"))
                Case "sc_coddest.dd_nomdest"
                    strValore = NTSCStr(dtr("dd_nomdest"))
                Case "sc_coddest.dd_inddest"
                    strValore = NTSCStr(dtr("dd_inddest"))
                Case "sc_coddest.dd_capdest"
                    strValore = NTSCStr(dtr("dd_capdest"))
                Case "sc_coddest.dd_locdest"
                    strValore = NTSCStr(dtr("dd_locdest"))
                Case "sc_coddest.dd_prodest"
                    strValore = NTSCStr(dtr("dd_prodest"))
                Case "sc_coddest.dd_telef"
                    strValore = NTSCStr(dtr("dd_telef"))
                Case "sc_commeca.co_descr1"
                    strValore = NTSCStr(dtr("co_descr1"))
                Case "sc_subcommeca.sco_descr"
                    strValore = NTSCStr(dtr("sco_descr"))
                Case "sc_numcc"
                    ' Returns the derived, zero-padded strAbi rather than the raw column. A raw
                    ' value "123#X" prints "000000000123".
                    strValore = strAbi
                Case "xx_cin"
                    ' Empty whenever sc_numcc has no "#".
                    strValore = strCin
                Case "tabbanc.tb_iban"
                    strValore = strIban
                Case "xx_datsta"
                    ' From here on, most xx_ fields come from class fields, not from the row. The
                    ' caller must set them before substituting, or the defaults print.
                    strValore = NTSCDate(dtStswDataElab).ToShortDateString
                Case "xx_datacalc"
                    strValore = NTSCDate(dtStswDataCalc).ToShortDateString
                Case "xx_percint"
                    strValore = Format(dStswPercInt, oApp.FormatImporti)
                Case "xx_impint"
                    strValore = Format(dInteressi, oApp.FormatImporti)
                Case "xx_impinttot"
                    strValore = Format(dTotaleInt, oApp.FormatImporti)
                Case "xx_impintins"
                    strValore = Format(dTotaleIns, oApp.FormatImporti)
                Case "xx_totale"
                    strValore = Format(dTotale, oApp.FormatImporti)
                Case "xx_numprog", "xx_numid"
                    ' When the constant flag is set, every document gets the same protocol text,
                    ' and lProg is ignored.
                    If bStswProtCostante Then
                        strValore = strStswProtCost
                    Else
                        ' The number is the base counter plus lProg, with an optional "/" suffix.
                        ' For example, lStswProtProg 100, lProg 3 and strStswProtStr "A" give
                        ' "103/A"; an empty suffix gives "103". xx_numprog and xx_numid always
                        ' print the same text.
                        strValore = (lStswProtProg + lProg).ToString() & IIf(strStswProtStr <> "", "/" & strStswProtStr, "").ToString
                    End If
                Case "xx_impintv"
                    ' The "v" variants print the currency counterparts of the interest and totals
                    ' with oApp.FormatImpVal.
                    strValore = Format(dInteressiVal, oApp.FormatImpVal)
                Case "xx_impinttotv"
                    strValore = Format(dTotaleIntVal, oApp.FormatImpVal)
                Case "xx_totalev"
                    strValore = Format(dTotaleVal, oApp.FormatImpVal)
                Case "xx_speinsv"
                    strValore = Format(dSpeinsoVal, oApp.FormatImpVal)
                Case "xx_impintinsv"
                    strValore = Format(dTotaleInsVal, oApp.FormatImpVal)
                Case "xx_impint_eur"
                    ' The _eur names read the same fields with the same format as xx_impint,
                    ' xx_impinttot, xx_impintins and xx_totale, so each pair prints identical
                    ' text.
                    strValore = Format(dInteressi, oApp.FormatImporti)
                Case "xx_impinttot_eur"
                    strValore = Format(dTotaleInt, oApp.FormatImporti)
                Case "xx_impintins_eur"
                    strValore = Format(dTotaleIns, oApp.FormatImporti)
                Case "xx_totale_eur"
                    strValore = Format(dTotale, oApp.FormatImporti)
                Case "xx_speins_eur"
                    ' Unlike xx_speinsv, which reads dSpeinsoVal, this reads the row's sc_speins
                    ' column.
                    strValore = Format(dtr("sc_speins"), oApp.FormatImporti)
                Case "xx_totalerate"
                    strValore = Format(dTotaleRate, oApp.FormatImporti)
                Case "xx_totaleratev"
                    strValore = Format(dTotaleRateVal, oApp.FormatImpVal)
                Case "xx_intspese"
                    ' Adds the interest from class state to the row's expense amount. For example,
                    ' dInteressi 12.50 and sc_speins 2 give 14.50, formatted.
                    strValore = Format(dInteressi + NTSCDec(dtr("sc_speins")), oApp.FormatImporti)
                Case "sc_cup"
                    strValore = NTSCStr(dtr("sc_cup"))
                Case "sc_cig"
                    strValore = NTSCStr(dtr("sc_cig"))
                Case "sc_riferimpa"
                    strValore = NTSCStr(dtr("sc_riferimpa"))
                Case Else
                    ' The base method's return value becomes this method's result. An exception it
                    ' throws is still caught by this method's Catch and turned into the marker
                    ' text.
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            ' Reached for every matched name, including xx_destippaga when its code has no label.
            Return True

        Catch excErr As Exception
            'campo sconosciuto
            strValore = "[campo '" & strCampo & "' sconosciuto]"
            ' The marker is written into strValore, so the generated document shows which field
            ' name failed. False lets the caller tell this case apart from a normal substitution.
            Return False
        End Try


    End Function


#End Region

End Class
