Partial Public Class CLE__STWO
    Inherits CLE__WORD

#Region "Sostituzione campi per tipo documento"

    '-------------------------------------------------------------
    '--- BN__LSEL (C) e BNMGSTLI (L): lettere a clienti/potenziali
    '--- e stampa articoli
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoBn__lsel(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        ' The field name chosen in the template arrives in strCampo and the text to write goes
        ' back through the ByRef strValore. The Boolean result reports whether the field was
        ' handled. This class resolves only the names listed below and hands every other name to
        ' the base class.
        Try
            ' Keys are written as "column.lookup", but only the lookup column is read from dtr.
            ' The query that built the row must therefore expose each looked-up description under
            ' its plain column name, such as tb_desstat.
            Select Case strCampo
                '--- Cliente
                Case "an_stato.tb_desstat"
                    ' The client key an_stato and the lead key le_stato both read tb_desstat. The
                    ' query behind the row decides which state description that column holds.
                    strValore = NTSCStr(dtr("tb_desstat"))
                Case "an_codpag.tb_despaga"
                    strValore = NTSCStr(dtr("tb_despaga"))
                '--- Potenziale
                Case "le_stato.tb_desstat"
                    strValore = NTSCStr(dtr("tb_desstat"))
                ' le_conto.an_descr1 and ar_forn.an_descr1 both read the same an_descr1 column. A
                ' row coming from an article query shows the supplier name, and a row coming from
                ' a lead query shows the account name.
                Case "le_conto.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                '--- Articolo (BNMGSTLI)
                Case "ar_forn.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                Case "ar_sotgru.tb_dessgme"
                    strValore = NTSCStr(dtr("tb_dessgme"))
                Case "ar_codmarc.tb_desmarc"
                    strValore = NTSCStr(dtr("tb_desmarc"))
                Case "ar_famprod.tb_descfam"
                    strValore = NTSCStr(dtr("tb_descfam"))
                '--- Data di stampa
                Case "xx_datsta"
                    ' The print date comes from a class field, not from the row, so it is the same
                    ' on every row of a run. ToShortDateString formats it with the current
                    ' culture's short date pattern.
                    strValore = NTSCDate(dtStswDataElab).ToShortDateString
                Case Else
                    ' Names not listed above fall through to the base class. Its Boolean result is
                    ' returned unchanged, and strValore is passed ByRef so the base class writes
                    ' the value directly.
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            ' True is reached only after one of the listed cases has assigned strValore.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or only
            ' raised as a remote event. In the event case, execution leaves the Try without a
            ' Return, so the function yields False, Boolean's default.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNCRSTAM (M): stampe CRM di potenziali, opportunità e attività
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoBncrstam(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            ' The two lead keys repeat those of SostituisciCampoBn__lsel rather than sharing code.
            ' A change to how lead fields are resolved has to be made in both methods.
            Select Case strCampo
                '--- Potenziale
                Case "le_stato.tb_desstat"
                    strValore = NTSCStr(dtr("tb_desstat"))
                Case "le_conto.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                '--- Opportunità
                Case "op_codtopp.tb_destopp"
                    strValore = NTSCStr(dtr("tb_destopp"))
                Case "op_codperv.tb_desperv"
                    strValore = NTSCStr(dtr("tb_desperv"))
                Case "op_codcamp.tb_descamp"
                    strValore = NTSCStr(dtr("tb_descamp"))
                '--- Attività
                Case "ca_codtaco.tb_destaco"
                    strValore = NTSCStr(dtr("tb_destaco"))
                Case "ca_dataprev"
                    ' ca_dataprev is read from the row's own column, not from a lookup, and is
                    ' converted through NTSCDate before the short date pattern is applied.
                    strValore = NTSCDate(dtr("ca_dataprev")).ToShortDateString
                '--- Data di stampa
                Case "xx_datsta"
                    strValore = NTSCDate(dtStswDataElab).ToShortDateString
                Case Else
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            Return True
        Catch ex As Exception
            ' As in the other methods, the remote-event branch ends the function with False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNORCONF, BNORGSOR, BNORSCHO, BNCRGSOF, BNCSGSCO ...:
    '--- ordini, offerte e contratti (O, R, H, X, Y, Q, #, V, $, W, G)
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoBnorconf(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            ' This one method serves every order, offer and contract document listed in the
            ' header. A name added here therefore becomes available to all of those templates at
            ' once.
            Select Case strCampo
                '--- Cliente del documento
                Case "td_conto.an_descr1"
                    ' The td_conto fields, and also nnc_conto.an_descr1, read the plain an_*
                    ' columns of the row. The document's query must have joined the customer
                    ' account under those names.
                    strValore = NTSCStr(dtr("an_descr1"))
                Case "td_conto.an_descr2"
                    strValore = NTSCStr(dtr("an_descr2"))
                Case "td_conto.an_indir"
                    strValore = NTSCStr(dtr("an_indir"))
                Case "td_conto.an_cap"
                    strValore = NTSCStr(dtr("an_cap"))
                Case "td_conto.an_citta"
                    strValore = NTSCStr(dtr("an_citta"))
                Case "td_conto.an_prov"
                    strValore = NTSCStr(dtr("an_prov"))
                Case "td_conto.an_pariva"
                    strValore = NTSCStr(dtr("an_pariva"))
                Case "nnc_conto.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                '--- Potenziale dell'offerta
                Case "td_codlead.le_descr1"
                    ' The lead name of an offer is read from le_descr1, a separate column from the
                    ' account's an_descr1, so a row can carry both.
                    strValore = NTSCStr(dtr("le_descr1"))
                '--- Tabelle
                Case "td_codpaga.tb_despaga"
                    strValore = NTSCStr(dtr("tb_despaga"))
                Case "td_valuta.tb_desvalu"
                    strValore = NTSCStr(dtr("tb_desvalu"))
                Case "mo_codart.ar_descr"
                    strValore = NTSCStr(dtr("ar_descr"))
                '--- Date
                Case "td_datord"
                    ' Header dates (td_*) and row dates (mo_*) are formatted the same way. Each
                    ' one is converted with NTSCDate and printed with the current culture's short
                    ' date pattern.
                    strValore = NTSCDate(dtr("td_datord")).ToShortDateString
                Case "td_datcons"
                    strValore = NTSCDate(dtr("td_datcons")).ToShortDateString
                Case "mo_datcons"
                    strValore = NTSCDate(dtr("mo_datcons")).ToShortDateString
                '--- Importi
                Case "td_totmerce"
                    ' Amounts use oApp.FormatImporti, while the line discounts below use
                    ' oApp.FormatSconti. Changing one application format leaves the other kind of
                    ' field untouched.
                    strValore = NTSCDec(dtr("td_totmerce")).ToString(oApp.FormatImporti)
                Case "td_totdoc"
                    strValore = NTSCDec(dtr("td_totdoc")).ToString(oApp.FormatImporti)
                Case "mo_valore"
                    strValore = NTSCDec(dtr("mo_valore")).ToString(oApp.FormatImporti)
                '--- Sconti di riga
                Case "mo_scont1"
                    strValore = NTSCDec(dtr("mo_scont1")).ToString(oApp.FormatSconti)
                Case "mo_scont2"
                    strValore = NTSCDec(dtr("mo_scont2")).ToString(oApp.FormatSconti)
                '--- Quantità: con due decimali se richiesto dal chiamante
                Case "mo_quant"
                    ' bSuWordEsponiQta2Dec forces a fixed pattern instead of oApp.FormatQta. For
                    ' example, 1234.5 prints as 1,234.50 in an English culture, because the
                    ' separators follow the current culture.
                    If bSuWordEsponiQta2Dec Then
                        strValore = NTSCDec(dtr("mo_quant")).ToString("#,##0.00")
                    Else
                        strValore = NTSCDec(dtr("mo_quant")).ToString(oApp.FormatQta)
                    End If
                '--- Prezzo unitario con i decimali della valuta del documento
                Case "mo_prezzo"
                    ' The price format depends on the document's currency. td_valuta is converted
                    ' to an integer code and passed to TrovaFmtPrz, so two documents in different
                    ' currencies can show prices with different decimals.
                    strValore = NTSCDec(dtr("mo_prezzo")).ToString(TrovaFmtPrz(NTSCInt(dtr("td_valuta"))))
                '--- Sconto globale del documento (impostato dal chiamante)
                Case "xx_sworconto"
                    ' The global discount and its description are class fields, not row columns.
                    ' The caller has to set them before the fields are replaced, and they stay the
                    ' same for every row.
                    strValore = dSworConto.ToString(oApp.FormatImporti)
                Case "xx_swordesconto"
                    strValore = strSworDesConto
                '--- Ripartizione delle taglie (BNORSCHO)
                Case "xx_desappr1", "xx_desappr2", "xx_desappr3", "xx_desappr4", "xx_desappr5", _
                     "xx_misura1", "xx_misura2", "xx_misura3", "xx_misura4", "xx_misura5", _
                     "xx_materiale", "xx_gesvar", "xx_quantita"
                    ' For each of the 13 size-related names, the shared fields (strDesappr,
                    ' dMisura1..5, strMateriale, strGesvar, dQuantita) are recomputed from the
                    ' current row before the inner Select reads them. The grouped variant receives
                    ' only the row. The other variant also receives the line quantity mo_quant.
                    If bStampaWordRaggruppata Then
                        RipartisciTaglieQuantitaRagg(dtr)
                    Else
                        RipartisciTaglieQuantita(NTSCDec(dtr("mo_quant")), dtr)
                    End If
                    ' This inner Select is reached only for the 13 names of the outer Case, so it
                    ' needs no Case Else.
                    Select Case strCampo
                        Case "xx_desappr1", "xx_desappr2", "xx_desappr3", "xx_desappr4", "xx_desappr5"
                            ' strDesappr è la descrizione delle taglie divisa per spazi: la taglia n è l'elemento n-1
                            Dim nTaglia As Integer = NTSCInt(strCampo.Substring(10))
                            ' The length check stops a template from asking for a size beyond
                            ' those described. With nTaglia 3, strDesappr needs at least 3
                            ' elements, and element 2 is returned. Otherwise the field is left
                            ' blank.
                            If Not strDesappr Is Nothing AndAlso strDesappr.Length >= nTaglia Then
                                strValore = strDesappr(nTaglia - 1)
                            Else
                                strValore = ""
                            End If
                        Case "xx_misura1"
                            ' Each of the five measures is printed with the quantity format, not
                            ' with the amount format.
                            strValore = dMisura1.ToString(oApp.FormatQta)
                        Case "xx_misura2"
                            strValore = dMisura2.ToString(oApp.FormatQta)
                        Case "xx_misura3"
                            strValore = dMisura3.ToString(oApp.FormatQta)
                        Case "xx_misura4"
                            strValore = dMisura4.ToString(oApp.FormatQta)
                        Case "xx_misura5"
                            strValore = dMisura5.ToString(oApp.FormatQta)
                        Case "xx_materiale"
                            ' strMateriale and strGesvar are passed through NTSCStr before they
                            ' are assigned to strValore.
                            strValore = NTSCStr(strMateriale)
                        Case "xx_gesvar"
                            strValore = NTSCStr(strGesvar)
                        Case "xx_quantita"
                            strValore = dQuantita.ToString(oApp.FormatQta)
                    End Select
                '--- Data di stampa
                Case "xx_datsta"
                    ' This method and SostituisciCampoBnpmgcom both take the print date from
                    ' dtStowDataElab, unlike the CRM and letter methods.
                    strValore = NTSCDate(dtStowDataElab).ToShortDateString
                Case Else
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNPMGCOM (3): stampa preventivo di commessa
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoBnpmgcom(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            ' The first five keys here are repeated in SostituisciCampoBnpmdota. Task quantity
            ' uses the quantity format, while totals, prices and values use the amount format.
            Select Case strCampo
                '--- Cliente della commessa
                Case "co_conto.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                '--- Preventivo e task
                Case "pre_totale"
                    strValore = NTSCDec(dtr("pre_totale")).ToString(oApp.FormatImporti)
                Case "tsk_quant"
                    strValore = NTSCDec(dtr("tsk_quant")).ToString(oApp.FormatQta)
                Case "tsk_prezzo"
                    strValore = NTSCDec(dtr("tsk_prezzo")).ToString(oApp.FormatImporti)
                Case "tsk_valore"
                    strValore = NTSCDec(dtr("tsk_valore")).ToString(oApp.FormatImporti)
                '--- Data di competenza del protocollo (valore passato alla query, arriva come testo)
                Case "xx_datcomp"
                    ' xx_datcomp is read from the row like a column and then converted through
                    ' NTSCDate, so its text must be a date NTSCDate can read.
                    strValore = NTSCDate(dtr("xx_datcomp")).ToShortDateString
                '--- Data di stampa
                Case "xx_datsta"
                    strValore = NTSCDate(dtStowDataElab).ToShortDateString
                Case Else
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNPMDOTA (4): documenti dei task di commessa
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoBnpmdota(ByRef dtr As DataRow, ByVal strCampo As String, ByRef strValore As String) As Boolean
        Try
            ' A field added to the commessa section of SostituisciCampoBnpmgcom has to be added
            ' here too if task documents need it.
            Select Case strCampo
                '--- Cliente della commessa
                Case "co_conto.an_descr1"
                    strValore = NTSCStr(dtr("an_descr1"))
                '--- Preventivo e task
                Case "pre_totale"
                    strValore = NTSCDec(dtr("pre_totale")).ToString(oApp.FormatImporti)
                Case "tsk_quant"
                    strValore = NTSCDec(dtr("tsk_quant")).ToString(oApp.FormatQta)
                Case "tsk_prezzo"
                    strValore = NTSCDec(dtr("tsk_prezzo")).ToString(oApp.FormatImporti)
                Case "tsk_valore"
                    strValore = NTSCDec(dtr("tsk_valore")).ToString(oApp.FormatImporti)
                '--- Destinatari (suffissi 2..4) e destinatari per conoscenza (suffissi 5..8)
                Case "doc_coddest1.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_2"))
                Case "doc_coddest1.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_2"))
                Case "doc_coddest1.og_email"
                    strValore = NTSCStr(dtr("og_email_2"))
                Case "doc_coddest1.og_fax"
                    strValore = NTSCStr(dtr("og_fax_2"))
                Case "doc_coddest2.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_3"))
                Case "doc_coddest2.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_3"))
                Case "doc_coddest2.og_email"
                    strValore = NTSCStr(dtr("og_email_3"))
                Case "doc_coddest2.og_fax"
                    strValore = NTSCStr(dtr("og_fax_3"))
                Case "doc_coddest3.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_4"))
                Case "doc_coddest3.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_4"))
                Case "doc_coddest3.og_email"
                    strValore = NTSCStr(dtr("og_email_4"))
                Case "doc_coddest3.og_fax"
                    strValore = NTSCStr(dtr("og_fax_4"))
                Case "doc_codcc1.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_5"))
                Case "doc_codcc1.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_5"))
                Case "doc_codcc1.og_email"
                    strValore = NTSCStr(dtr("og_email_5"))
                Case "doc_codcc1.og_fax"
                    strValore = NTSCStr(dtr("og_fax_5"))
                Case "doc_codcc2.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_6"))
                Case "doc_codcc2.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_6"))
                Case "doc_codcc2.og_email"
                    strValore = NTSCStr(dtr("og_email_6"))
                Case "doc_codcc2.og_fax"
                    strValore = NTSCStr(dtr("og_fax_6"))
                Case "doc_codcc3.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_7"))
                Case "doc_codcc3.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_7"))
                Case "doc_codcc3.og_email"
                    strValore = NTSCStr(dtr("og_email_7"))
                Case "doc_codcc3.og_fax"
                    strValore = NTSCStr(dtr("og_fax_7"))
                Case "doc_codcc4.tb_descont"
                    strValore = NTSCStr(dtr("tb_descont_8"))
                Case "doc_codcc4.tb_descont2"
                    strValore = NTSCStr(dtr("tb_descont2_8"))
                Case "doc_codcc4.og_email"
                    strValore = NTSCStr(dtr("og_email_8"))
                Case "doc_codcc4.og_fax"
                    strValore = NTSCStr(dtr("og_fax_8"))
                '--- Protocollo: solo se il documento viene protocollato
                Case "xx_protoca"
                    ' When bProt is off, the three protocol fields print as empty strings. IIf
                    ' evaluates both branches, so lNumero.ToString and nAnno.ToString run either
                    ' way, and only the choice depends on bProt.
                    strValore = NTSCStr(IIf(bProt, strProtoca, ""))
                Case "xx_numero"
                    strValore = NTSCStr(IIf(bProt, lNumero.ToString, ""))
                Case "xx_anno"
                    strValore = NTSCStr(IIf(bProt, nAnno.ToString, ""))
                '--- Data di stampa
                Case "xx_datsta"
                    ' Task documents take the print date from their own field, dtDotaDataElab.
                    strValore = NTSCDate(dtDotaDataElab).ToShortDateString
                Case Else
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select

            Return True
        Catch ex As Exception
            ' The remote-event branch makes the function return False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

#Region "Sostituzione immagini e documenti in Word"

    '-------------------------------------------------------------
    '--- BNMGLSAR (A): immagine dell'articolo, alta nAltezzaGif e con la
    '--- larghezza in proporzione; nessuna immagine se il percorso è
    '--- vuoto o il file non esiste
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoIMGBnmglsar(ByRef dtr As DataRow, ByRef MyRange As Microsoft.Office.Interop.Word.Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
        Dim strFile As String = ""
        Try
            ' Here the bookmark name is used directly as the row column. "ar_gif1" reads
            ' dtr("ar_gif1"), so a template bookmark must match a column of the article query.
            Select Case strBook1
                Case "ar_gif1", "ar_gif2"
                    strFile = NTSCStr(dtr(strBook1)).Trim
                Case Else
                    Return MyBase.SostituisciCampoIMG(dtr, MyRange, strBook1, strBook2)
            End Select

            ' The method returns True whether or not a picture was added. An empty path or a
            ' missing file leaves the range unchanged.
            AggiungiImmagine(MyRange, strFile)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Ordini, offerte, contratti e articoli (O, R, H, X, Y, Q, #, V, $, L, G, W):
    '--- immagine dell'articolo, anche raggiunta dal codice articolo di riga
    '--- (mo_codart, det_codart, nnr_codart), come per BNMGLSAR
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoIMGBnorconf(ByRef dtr As DataRow, ByRef MyRange As Microsoft.Office.Interop.Word.Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
        Dim strFile As String = ""
        Try
            Select Case strBook1
                ' Line-level bookmarks such as mo_codart.ar_gif1 all point to the same ar_gif1
                ' column. The row must already carry the article's image paths, joined through the
                ' line's article code.
                Case "ar_gif1", "mo_codart.ar_gif1", "det_codart.ar_gif1", "nnr_codart.ar_gif1"
                    strFile = NTSCStr(dtr("ar_gif1")).Trim
                Case "ar_gif2", "mo_codart.ar_gif2", "det_codart.ar_gif2", "nnr_codart.ar_gif2"
                    strFile = NTSCStr(dtr("ar_gif2")).Trim
                Case Else
                    Return MyBase.SostituisciCampoIMG(dtr, MyRange, strBook1, strBook2)
            End Select

            ' Any error raised while adding the picture lands in this method's Catch, because
            ' AggiungiImmagine has none of its own.
            AggiungiImmagine(MyRange, strFile)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Immagine dell'articolo aggiunta al punto del documento, alta nAltezzaGif e larga in
    '--- proporzione; nessuna immagine se il percorso e' vuoto o il file non esiste
    '-------------------------------------------------------------
    Public Overridable Sub AggiungiImmagine(ByRef MyRange As Microsoft.Office.Interop.Word.Range, ByVal strFile As String)
        Dim oShape As Microsoft.Office.Interop.Word.InlineShape
        Dim dRapporto As Decimal
        ' The empty-path test comes first, so File.Exists is never called with an empty name.
        If strFile <> "" AndAlso System.IO.File.Exists(strFile) Then
            oShape = MyRange.InlineShapes.AddPicture(strFile)
            ' The aspect ratio is taken from the picture's natural size before any resizing. For
            ' example, a 200x100 picture gives a ratio of 2, and with nAltezzaGif = 50 it ends up
            ' 50 high and 100 wide.
            dRapporto = CDec(oShape.Width) / CDec(oShape.Height)
            ' Height is set before width, and the width is computed from the ratio saved earlier,
            ' not from the changed shape.
            oShape.Height = nAltezzaGif
            oShape.Width = CSng(nAltezzaGif * dRapporto)
        End If
    End Sub

    '-------------------------------------------------------------
    '--- BNCRGSOF (G): file indicato nella riga (campi "D" di
    '--- GetTipoSostituzioneBnorconf) inserito nel testo
    '-------------------------------------------------------------
    Public Overridable Function SostituisciCampoDOCBnorconf(ByRef dtr As DataRow, ByRef MyRange As Microsoft.Office.Interop.Word.Range, ByVal strBook1 As String, ByVal strBook2 As String) As Boolean
        Dim strFile As String = ""
        Try
            Select Case strBook1
                Case "mo_pathfile", "td_pathfile1", "td_pathfile2", "td_pathfilefin"
                    ' The four path fields are read from the row column that has the same name as
                    ' the bookmark.
                    strFile = NTSCStr(dtr(strBook1)).Trim
                Case Else
                    Return MyBase.SostituisciCampoDOC(dtr, MyRange, strBook1, strBook2)
            End Select

            ' Senza percorso, o con un file non raggiungibile, il campo resta vuoto
            If strFile <> "" AndAlso System.IO.File.Exists(strFile) Then
                MyRange.InsertFile(strFile)
            End If

            ' As with the images, True is returned even when no file was inserted.
            Return True
        Catch ex As Exception
            ' The remote-event branch makes the function return False, the same as in the other
            ' replacement methods.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region

End Class
