' Converts one named field of a data row into display text, writing the text into strValore and
' returning True when a case here handles the name. Plain columns go through NTSCStr, and
' quantity, weight and percentage columns are formatted with application-wide patterns. Date
' columns become short date strings, and columns that hold one-letter codes become Italian labels.
' Names of the form "column.description" read description columns that the row's query must
' already have joined in, and "xx_datsta" gives today's date. Every other name goes to the base
' class's SostituisciCampo, which decides both the text and the result.
Imports SytaVan.CLN__STD
Partial Public Class CLE__STWO
    Inherits CLE__WORD
    ''' <summary>
    ''' The caller gets the text back through strValore, which is ByRef, and the Boolean tells
    ''' whether that text was produced. dtr is ByRef but is only read here, never replaced. The row
    ''' must contain the column that the matched case indexes, so a caller that adds a new field
    ''' name must make sure its query selects that column, or the Catch path runs instead. The
    ''' method is Overridable, so a derived class can add names and still fall back to this one.
    ''' </summary>
    Public Overridable Function SostituisciCampoBnmglsar(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            ' Names are matched as exact literal strings, so a field name spelled with different
            ' casing than these cases (under the default binary comparison) or with extra spaces
            ' matches none of them and goes to the base class.
            Select Case strCampo
                Case "lsa_fase"
                    strValore = NTSCStr(dtr("lsa_fase"))
                Case "ar_codart"
                    strValore = NTSCStr(dtr("ar_codart"))
                Case "ar_codalt"
                    strValore = NTSCStr(dtr("ar_codalt"))
                Case "ar_descr"
                    strValore = NTSCStr(dtr("ar_descr"))
                Case "ar_desint"
                    strValore = NTSCStr(dtr("ar_desint"))
                Case "ar_tipo"
                    strValore = NTSCStr(dtr("ar_tipo"))
                Case "ar_unmis"
                    strValore = NTSCStr(dtr("ar_unmis"))
                Case "ar_unmis2"
                    strValore = NTSCStr(dtr("ar_unmis2"))
                Case "ar_conver"
                    ' The value is passed to Format as a raw Object with the application's
                    ' quantity pattern oApp.FormatQta, so the number of decimals and the grouping
                    ' come from that pattern rather than from the column's own scale.
                    strValore = Format(dtr("ar_conver"), oApp.FormatQta)
                Case "ar_confez2"
                    strValore = NTSCStr(dtr("ar_confez2"))
                Case "ar_qtacon2"
                    strValore = Format(dtr("ar_qtacon2"), oApp.FormatQta)
                Case "ar_forn"
                    strValore = NTSCStr(dtr("ar_forn"))
                Case "ar_forn2"
                    strValore = NTSCStr(dtr("ar_forn2"))
                Case "ar_codiva"
                    strValore = NTSCStr(dtr("ar_codiva"))
                Case "ar_gruppo"
                    strValore = NTSCStr(dtr("ar_gruppo"))
                Case "ar_sotgru"
                    strValore = NTSCStr(dtr("ar_sotgru"))
                Case "ar_controp"
                    strValore = NTSCStr(dtr("ar_controp"))
                Case "ar_catlifo"
                    strValore = NTSCStr(dtr("ar_catlifo"))
                Case "ar_claprov"
                    strValore = NTSCStr(dtr("ar_claprov"))
                Case "ar_clascon"
                    strValore = NTSCStr(dtr("ar_clascon"))
                Case "ar_ubicaz"
                    strValore = NTSCStr(dtr("ar_ubicaz"))
                Case "ar_scomin"
                    strValore = NTSCStr(dtr("ar_scomin"))
                Case "ar_scomax"
                    strValore = NTSCStr(dtr("ar_scomax"))
                Case "ar_minord"
                    strValore = NTSCStr(dtr("ar_minord"))
                Case "ar_ggrior"
                    strValore = NTSCStr(dtr("ar_ggrior"))
                Case "ar_sostit"
                    strValore = NTSCStr(dtr("ar_sostit"))
                Case "ar_controa"
                    strValore = NTSCStr(dtr("ar_controa"))
                Case "ar_reparto"
                    strValore = NTSCStr(dtr("ar_reparto"))
                Case "ar_stalist"
                    ' Code columns like this one set strValore only for the codes listed. Any
                    ' other stored value, such as "X" or an empty string, leaves strValore exactly
                    ' as the caller passed it in, and the method still returns True. A caller that
                    ' passes a blank string therefore gets blank text back for an unknown code.
                    Dim c As String = NTSCStr(dtr("ar_stalist"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_ultagg"
                    ' The date goes through NTSCDate and then ToShortDateString, which follows the
                    ' short date pattern of the current thread culture, so the same row prints
                    ' differently under different regional settings.
                    strValore = NTSCDate(dtr("ar_ultagg")).ToShortDateString
                Case "ar_contriva"
                    strValore = NTSCStr(dtr("ar_contriva"))
                Case "ar_oragg"
                    strValore = NTSCStr(dtr("ar_oragg"))
                Case "ar_datins"
                    strValore = NTSCDate(dtr("ar_datins")).ToShortDateString
                Case "ar_orins"
                    strValore = NTSCStr(dtr("ar_orins"))
                Case "ar_tipprom"
                    strValore = NTSCStr(dtr("ar_tipprom"))
                Case "ar_famprod"
                    strValore = NTSCStr(dtr("ar_famprod"))
                Case "ar_numecr"
                    strValore = NTSCStr(dtr("ar_numecr"))
                Case "ar_areacm3"
                    strValore = NTSCStr(dtr("ar_areacm3"))
                Case "ar_codvuo"
                    strValore = NTSCStr(dtr("ar_codvuo"))
                Case "ar_flricmar"
                    ' Turns the markup mode code into a word: R is shown as Ricarico (markup on
                    ' cost) and M as Margine (margin on price). Any other letter leaves strValore
                    ' unchanged.
                    Dim c As String = NTSCStr(dtr("ar_flricmar"))
                    Select Case c
                        Case "R"
                            strValore = "Ricarico"
                        Case "M"
                            strValore = "Margine"
                    End Select
                Case "ar_codpdon"
                    strValore = NTSCStr(dtr("ar_codpdon"))
                Case "ar_ricar1"
                    strValore = NTSCStr(dtr("ar_ricar1"))
                Case "ar_ricar2"
                    strValore = NTSCStr(dtr("ar_ricar2"))
                Case "ar_garacq"
                    strValore = NTSCStr(dtr("ar_garacq"))
                Case "ar_garven"
                    strValore = NTSCStr(dtr("ar_garven"))
                Case "ar_gesvar"
                    ' Shows how the article handles variants, with three codes: K, S and N.
                    ' Composition (K) is a separate code from S and is not a Yes value.
                    Dim c As String = NTSCStr(dtr("ar_gesvar"))
                    Select Case c
                        Case "K"
                            strValore = "Composizione"
                        Case "S"
                            strValore = "Gestito a varianti"
                        Case "N"
                            strValore = "Non gestito a var."
                    End Select
                Case "ar_prevar"
                    ' Here the digit "1" and the letter "S" are distinct codes. A stored "1"
                    ' yields the common-prices-from-first-variant label, not a Yes.
                    Dim c As String = NTSCStr(dtr("ar_prevar"))
                    Select Case c
                        Case "1"
                            strValore = "Prezzi comuni 1.a var."
                        Case "S"
                            strValore = "Prezzi diversi per variante"
                        Case "N"
                            strValore = "Prezzi comuni"
                    End Select
                Case "ar_prorig"
                    strValore = NTSCStr(dtr("ar_prorig"))
                Case "ar_percvst"
                    ' This is the only column formatted with oApp.FormatSconti, the discount
                    ' pattern, rather than the quantity pattern. A percentage can therefore show a
                    ' different number of decimals from weights and quantities.
                    strValore = Format(dtr("ar_percvst"), oApp.FormatSconti)
                Case "ar_codnomc"
                    strValore = NTSCStr(dtr("ar_codnomc"))
                Case "ar_pesolor"
                    strValore = Format(dtr("ar_pesolor"), oApp.FormatQta)
                Case "ar_pesonet"
                    strValore = Format(dtr("ar_pesonet"), oApp.FormatQta)
                Case "ar_paeorig"
                    strValore = NTSCStr(dtr("ar_paeorig"))
                Case "ar_livmindb"
                    strValore = NTSCStr(dtr("ar_livmindb"))
                Case "ar_coddb"
                    strValore = NTSCStr(dtr("ar_coddb"))
                Case "ar_stainv"
                    Dim c As String = NTSCStr(dtr("ar_stainv"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_consmrp"
                    Dim c As String = NTSCStr(dtr("ar_consmrp"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_stasche"
                    Dim c As String = NTSCStr(dtr("ar_stasche"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_geslotti"
                    Dim c As String = NTSCStr(dtr("ar_geslotti"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_inesaur"
                    Dim c As String = NTSCStr(dtr("ar_inesaur"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_note"
                    strValore = NTSCStr(dtr("ar_note"))
                Case "ar_tipoopz"
                    ' The blank code matches only a string that is exactly one space. An empty
                    ' string, or a value that NTSCStr returns without that space, matches no case
                    ' and leaves strValore unchanged.
                    Dim c As String = NTSCStr(dtr("ar_tipoopz"))
                    Select Case c
                        Case "B"
                            strValore = "Fittizio"
                        Case "C"
                            strValore = "Indefinito PF/SL per config."
                        Case "O"
                            strValore = "PF reale"
                        Case "G"
                            strValore = "Gruppo PF"
                        Case " "
                            strValore = "MP/SL normale"
                    End Select
                Case "ar_polriord"
                    ' Shows the reorder policy: F and G are requirement-based, and M and N are
                    ' reorder-point policies, as the labels spell out. Codes outside these four
                    ' are left untranslated.
                    Dim c As String = NTSCStr(dtr("ar_polriord"))
                    Select Case c
                        Case "F"
                            strValore = "Su fabbisogno con lotto"
                        Case "G"
                            strValore = "Su fabbisogno puro"
                        Case "M"
                            strValore = "A punto di riordino con lotto"
                        Case "N"
                            strValore = "A punto di riordino a ric. scorta"
                    End Select
                Case "ar_gescomm"
                    Dim c As String = NTSCStr(dtr("ar_gescomm"))
                    Select Case c
                        Case "N"
                            strValore = "No"
                        Case "O"
                            strValore = "Ordini/Impegni"
                        Case "S"
                            strValore = "Ordini/Impegni/Magazzino"
                    End Select
                Case "ar_fpfence"
                    strValore = NTSCStr(dtr("ar_fpfence"))
                Case "ar_rrfence"
                    strValore = NTSCStr(dtr("ar_rrfence"))
                Case "ar_sostituito"
                    strValore = NTSCStr(dtr("ar_sostituito"))
                Case "ar_critico"
                    Dim c As String = NTSCStr(dtr("ar_critico"))
                    Select Case c
                        Case "N"
                            strValore = "No"
                        Case "S"
                            strValore = "Sì"
                    End Select
                Case "ar_codroot"
                    strValore = NTSCStr(dtr("ar_codroot"))
                Case "ar_codvar1"
                    strValore = NTSCStr(dtr("ar_codvar1"))
                Case "ar_codvar2"
                    strValore = NTSCStr(dtr("ar_codvar2"))
                Case "ar_codvar3"
                    strValore = NTSCStr(dtr("ar_codvar3"))
                Case "ar_formula"
                    strValore = NTSCStr(dtr("ar_formula"))
                Case "ar_nummisure"
                    strValore = NTSCStr(dtr("ar_nummisure"))
                Case "ar_contros"
                    strValore = NTSCStr(dtr("ar_contros"))
                Case "ar_pesoca"
                    ' Unlike the other yes/no columns, this one stores "1" and "0". A stored "S"
                    ' would match nothing and produce no label.
                    Dim c As String = NTSCStr(dtr("ar_pesoca"))
                    Select Case c
                        Case "1"
                            strValore = "Sì"
                        Case "0"
                            strValore = "No"
                    End Select
                Case "ar_gestmatr"
                    Dim c As String = NTSCStr(dtr("ar_gestmatr"))
                    Select Case c
                        Case "S"
                            strValore = "Sì"
                        Case "N"
                            strValore = "No"
                    End Select
                Case "ar_umdapr"
                    Dim c As String = NTSCStr(dtr("ar_umdapr"))
                    Select Case c
                        Case "P"
                            strValore = "Principale"
                        Case "S"
                            strValore = "Secondaria"
                        Case "C"
                            strValore = "Confezione"
                    End Select
                Case "ar_magstock"
                    strValore = NTSCStr(dtr("ar_magstock"))
                Case "ar_magprod"
                    strValore = NTSCStr(dtr("ar_magprod"))
                Case "ar_magvend"
                    strValore = NTSCStr(dtr("ar_magvend"))
                Case "ar_umintra2"
                    ' Same labels as ar_umdapr, plus an "N" code meaning no unit of measure. The
                    ' two columns share labels but not their full set of accepted codes.
                    Dim c As String = NTSCStr(dtr("ar_umintra2"))
                    Select Case c
                        Case "N"
                            strValore = "Nessuna"
                        Case "P"
                            strValore = "Principale"
                        Case "S"
                            strValore = "Secondaria"
                        Case "C"
                            strValore = "Confezione"
                    End Select
                Case "ar_codappr"
                    strValore = NTSCStr(dtr("ar_codappr"))
                Case "ar_codmarc"
                    strValore = NTSCStr(dtr("ar_codmarc"))
                Case "ar_tipokit"
                    ' A single space means no kit type, and A and S pick analytic or synthetic
                    ' pricing. As with ar_tipoopz, only an exact single space counts as "Nessuno".
                    Dim c As String = NTSCStr(dtr("ar_tipokit"))
                    Select Case c
                        Case " "
                            strValore = "Nessuno"
                        Case "A"
                            strValore = "Prezzi analitici"
                        Case "S"
                            strValore = "Prezzi sintetici"
                    End Select
                Case "ar_perqta"
                    strValore = NTSCStr(dtr("ar_perqta"))
                Case "ar_fcorrlt"
                    strValore = NTSCStr(dtr("ar_fcorrlt"))
                Case "ar_magnoconf"
                    strValore = NTSCStr(dtr("ar_magnoconf"))
                Case "ar_codtipa"
                    strValore = NTSCStr(dtr("ar_codtipa"))

                ' Dotted names read the description of a looked-up code from a column of the
                ' joined row, not from ar_forn itself. When the same lookup table is joined more
                ' than once, later copies carry suffixes. For example, ar_forn2's description is
                ' read from an_descr1_1, and the three account columns ar_controp, ar_controa and
                ' ar_contros read tb_descove, tb_descove_1 and tb_descove_2 in that order. The
                ' query's join order must therefore match these suffixes, or the wrong description
                ' appears.
                Case "ar_forn.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                Case "ar_forn2.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1_1"))
                Case "ar_codiva.tb_desciva"
                    strValore = NTSCStr(dtr("tb_desciva"))
                Case "ar_gruppo.tb_desgmer"
                    strValore = NTSCStr(dtr("tb_desgmer"))
                Case "ar_sotgru.tb_dessgme"
                    strValore = NTSCStr(dtr("tb_dessgme"))
                Case "ar_controp.tb_descove"
                    strValore = NTSCStr(dtr("tb_descove"))
                Case "ar_claprov.tb_descpar"
                    strValore = NTSCStr(dtr("tb_descpar"))
                Case "ar_clascon.tb_descsar"
                    strValore = NTSCStr(dtr("tb_descsar"))
                Case "ar_controa.tb_descove"
                    strValore = NTSCStr(dtr("tb_descove_1"))
                Case "ar_famprod.tb_descfam"
                    strValore = NTSCStr(dtr("tb_descfam"))
                Case "ar_numecr.tb_descena"
                    strValore = NTSCStr(dtr("tb_descena"))
                Case "ar_codpdon.tb_despdon"
                    strValore = NTSCStr(dtr("tb_despdon"))
                Case "ar_contros.tb_descove"
                    strValore = NTSCStr(dtr("tb_descove_2"))
                Case "ar_codappr.tb_desappr"
                    strValore = NTSCStr(dtr("tb_desappr"))
                Case "ar_codmarc.tb_desmarc"
                    strValore = NTSCStr(dtr("tb_desmarc"))
                Case "ar_codtipa.tb_destipa"
                    strValore = NTSCStr(dtr("tb_destipa"))

                Case "xx_datsta"
                    ' This value does not come from the row. It is the current date taken from
                    ' Now, so the same row prints a different date on a different day.
                    strValore = NTSCDate(Now).ToShortDateString
                Case Else
                    ' Any name not handled above, including a dotted name with a different
                    ' description column, goes to the base class with the same row and the same
                    ' ByRef strValore. The base's Boolean is returned unchanged, so this method
                    ' can return False without an exception being thrown.
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select
            ' Reached by every handled case, including code columns whose stored code matched no
            ' label, so True does not guarantee that strValore was assigned.
            Return True
        Catch ex As Exception
            ' Reached when the row lacks the column a case reads, or when a conversion or format
            ' call throws. The function then ends without a Return and gives False, yet strValore
            ' already holds this text.
            strValore = "[campo '" & strCampo & "' sconosciuto]"
        End Try
    End Function
End Class
