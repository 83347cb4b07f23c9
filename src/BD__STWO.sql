-- Schema del database della ditta (SQLite): le tabelle lette e scritte da CLD__STWO e dai sostituti in stubs/.

-- Ditte
CREATE TABLE tabanaz (codditt VARCHAR(12), tb_azrags VARCHAR(80));

-- Clienti/fornitori, articoli, potenziali (lead)
CREATE TABLE anagra (codditt VARCHAR(12), an_conto INTEGER, an_descr1 VARCHAR(80), an_tipo VARCHAR(1), an_email VARCHAR(254), an_faxtlx VARCHAR(30),
  an_usaem VARCHAR(1), an_descr2 VARCHAR(80), an_indir VARCHAR(80), an_cap VARCHAR(9), an_citta VARCHAR(60), an_prov VARCHAR(2), an_stato VARCHAR(3),
  an_telef VARCHAR(30), an_cell VARCHAR(30), an_website VARCHAR(254), an_codfis VARCHAR(16), an_pariva VARCHAR(20), an_contatt VARCHAR(80),
  an_codling INTEGER, an_codpag INTEGER);
CREATE TABLE artico (codditt VARCHAR(12), ar_codart VARCHAR(50), ar_descr VARCHAR(80), ar_codalt VARCHAR(50), ar_desint VARCHAR(80),
  ar_tipo VARCHAR(1), ar_unmis VARCHAR(3), ar_unmis2 VARCHAR(3), ar_conver DECIMAL(18,6), ar_confez2 VARCHAR(3), ar_qtacon2 DECIMAL(18,6),
  ar_forn INTEGER, ar_forn2 INTEGER, ar_codiva INTEGER, ar_gruppo INTEGER, ar_sotgru INTEGER, ar_controp INTEGER, ar_catlifo INTEGER,
  ar_claprov INTEGER, ar_clascon INTEGER, ar_ubicaz VARCHAR(18), ar_scomin DECIMAL(18,6), ar_scomax DECIMAL(18,6), ar_minord DECIMAL(18,6),
  ar_ggrior INTEGER, ar_sostit VARCHAR(50), ar_controa INTEGER, ar_reparto INTEGER, ar_stalist VARCHAR(1), ar_ultagg DATETIME, ar_contriva INTEGER,
  ar_oragg VARCHAR(8), ar_datins DATETIME, ar_orins VARCHAR(8), ar_tipprom VARCHAR(1), ar_famprod VARCHAR(10), ar_numecr INTEGER,
  ar_areacm3 DECIMAL(18,6), ar_codvuo VARCHAR(50), ar_flricmar VARCHAR(1), ar_codpdon VARCHAR(10), ar_ricar1 DECIMAL(18,6), ar_ricar2 DECIMAL(18,6),
  ar_garacq INTEGER, ar_garven INTEGER, ar_gesvar VARCHAR(1), ar_prevar VARCHAR(1), ar_prorig VARCHAR(1), ar_percvst DECIMAL(18,6),
  ar_codnomc VARCHAR(20), ar_pesolor DECIMAL(18,6), ar_pesonet DECIMAL(18,6), ar_paeorig VARCHAR(3), ar_livmindb INTEGER, ar_coddb VARCHAR(50),
  ar_stainv VARCHAR(1), ar_consmrp VARCHAR(1), ar_stasche VARCHAR(1), ar_geslotti VARCHAR(1), ar_inesaur VARCHAR(1), ar_note TEXT,
  ar_tipoopz VARCHAR(1), ar_polriord VARCHAR(1), ar_gescomm VARCHAR(1), ar_fpfence INTEGER, ar_rrfence INTEGER, ar_sostituito VARCHAR(50),
  ar_critico VARCHAR(1), ar_codroot VARCHAR(50), ar_codvar1 VARCHAR(10), ar_codvar2 VARCHAR(10), ar_codvar3 VARCHAR(10), ar_formula VARCHAR(255),
  ar_nummisure INTEGER, ar_contros INTEGER, ar_pesoca VARCHAR(1), ar_gestmatr VARCHAR(1), ar_umdapr VARCHAR(1), ar_magstock INTEGER,
  ar_magprod INTEGER, ar_magvend INTEGER, ar_umintra2 VARCHAR(1), ar_codappr VARCHAR(10), ar_codmarc INTEGER, ar_tipokit VARCHAR(1),
  ar_perqta DECIMAL(18,6), ar_fcorrlt DECIMAL(18,6), ar_magnoconf INTEGER, ar_codtipa INTEGER, ar_gif1 VARCHAR(255), ar_gif2 VARCHAR(255));
CREATE TABLE leads (codditt VARCHAR(12), le_codlead INTEGER, le_email VARCHAR(254), le_faxtlx VARCHAR(30), le_usaem VARCHAR(1), le_descr1 VARCHAR(80),
  le_descr2 VARCHAR(80), le_indir VARCHAR(80), le_cap VARCHAR(9), le_citta VARCHAR(60), le_prov VARCHAR(2), le_stato VARCHAR(3), le_telef VARCHAR(30),
  le_website VARCHAR(254), le_contatt VARCHAR(80), le_conto INTEGER);

-- Persone dell'organigramma: og_conto 0 e og_codlead 0 = organigramma della ditta stessa (LegOrgaDitt)
CREATE TABLE organig (codditt VARCHAR(12), og_conto INTEGER, og_progr INTEGER, og_descont VARCHAR(80), og_codlead INTEGER, og_email VARCHAR(254),
  og_fax VARCHAR(30), og_ruolo VARCHAR(10), og_codcont INTEGER);

-- Operatori (utenti): e-mail del mittente
CREATE TABLE operat (codditt VARCHAR(12), opnome VARCHAR(30), opemail VARCHAR(254));

-- Tabelle codici lette da ValCodiceDb (tb_codxxxx, tb_desxxxx)
CREATE TABLE tabruaz (codditt VARCHAR(12), tb_codruaz VARCHAR(10), tb_desruaz VARCHAR(60));
CREATE TABLE tabtopp (codditt VARCHAR(12), tb_codtopp INTEGER, tb_destopp VARCHAR(60));
CREATE TABLE tabperv (codditt VARCHAR(12), tb_codperv INTEGER, tb_desperv VARCHAR(60));
CREATE TABLE tabcamp (codditt VARCHAR(12), tb_codcamp INTEGER, tb_descamp VARCHAR(60));
CREATE TABLE tabtaco (codditt VARCHAR(12), tb_codtaco INTEGER, tb_destaco VARCHAR(60), tb_prevcons VARCHAR(1), tb_tipolc VARCHAR(1));
CREATE TABLE tabtpmo (codditt VARCHAR(12), tb_codtpmo INTEGER, tb_destpmo VARCHAR(60));

-- Valute: decimali degli importi (TrovaNdec; la valuta 0 della ditta usa il formato degli importi)
CREATE TABLE tabvalu (tb_codvalu INTEGER, tb_desvalu VARCHAR(60), tb_ndec INTEGER, tb_nomvalu VARCHAR(10));

-- Impostazioni dei programmi (GetSettingBus)
CREATE TABLE settbus (sb_prog VARCHAR(50), sb_sezione VARCHAR(50), sb_sottosez VARCHAR(50), sb_chiave VARCHAR(80), sb_valore TEXT);

-- Numerazioni (LegNuma/AggNuma): ultimo numero preso per tipo, serie e anno
CREATE TABLE tabnuma (codditt VARCHAR(12), tb_numtipo VARCHAR(2), tb_numserie VARCHAR(3), tb_numcodl INTEGER, tb_numprog INTEGER);

-- Documenti generati registrati come allegati (ScriviAllole)
CREATE TABLE allole (codditt VARCHAR(12), al_progr INTEGER, al_nomprog VARCHAR(8), al_tipocod VARCHAR(1), al_tipoall VARCHAR(1), al_tipork VARCHAR(1),
  al_anno INTEGER, al_serie VARCHAR(3), al_numdoc INTEGER, al_vers INTEGER, al_conto INTEGER, al_riga INTEGER, al_codart VARCHAR(50),
  al_codcomm INTEGER, al_codtask INTEGER, al_descr VARCHAR(255), al_note TEXT, al_documento VARCHAR(1), al_file VARCHAR(255),
  al_codlead INTEGER, al_codoppo INTEGER, al_codchia INTEGER, al_codcract INTEGER);

-- Scadenze (rate dei clienti/fornitori: BNCGSTSC solleciti) e tabelle che le descrivono
CREATE TABLE scaden (codditt VARCHAR(12), sc_conto INTEGER, sc_annpar INTEGER, sc_alfpar VARCHAR(3), sc_numpar INTEGER, sc_numrata INTEGER,
  sc_datsca DATETIME, sc_causale INTEGER, sc_descr VARCHAR(80), sc_darave VARCHAR(1), sc_importo DECIMAL(18,6), sc_importoda DECIMAL(18,6),
  sc_datdoc DATETIME, sc_alfdoc VARCHAR(3), sc_numdoc INTEGER, sc_insolu VARCHAR(1), sc_codpaga INTEGER, sc_tippaga INTEGER, sc_codbanc INTEGER,
  sc_sollec INTEGER, sc_codvalu INTEGER, sc_impval DECIMAL(18,6), sc_impvalda DECIMAL(18,6), sc_cambio DECIMAL(18,6), sc_codcage INTEGER,
  sc_abi INTEGER, sc_cab INTEGER, sc_numcc VARCHAR(30), sc_prefiban VARCHAR(4), sc_iban VARCHAR(34), sc_swift VARCHAR(11), sc_commeca INTEGER,
  sc_subcommeca INTEGER, sc_impfat DECIMAL(18,6), sc_salcon VARCHAR(1), sc_banc1 VARCHAR(50), sc_banc2 VARCHAR(50), sc_flsaldato VARCHAR(1),
  sc_dtdist DATETIME, sc_opdist VARCHAR(30), sc_dtsaldato DATETIME, sc_coddest INTEGER, sc_bolli DECIMAL(18,6), sc_speins DECIMAL(18,6),
  sc_anndist INTEGER, sc_numdist INTEGER, sc_datreg DATETIME, sc_numprot INTEGER, sc_controp INTEGER, sc_cup VARCHAR(15), sc_cig VARCHAR(10),
  sc_riferimpa VARCHAR(50));
CREATE TABLE tabstat (codditt VARCHAR(12), tb_codstat VARCHAR(3), tb_desstat VARCHAR(60));
CREATE TABLE destdiv (codditt VARCHAR(12), dd_conto INTEGER, dd_coddest INTEGER, dd_nomdest VARCHAR(80), dd_inddest VARCHAR(80), dd_capdest VARCHAR(9),
  dd_locdest VARCHAR(60), dd_prodest VARCHAR(2), dd_telef VARCHAR(30));
CREATE TABLE tabcauc (codditt VARCHAR(12), tb_codcauc INTEGER, tb_descauc VARCHAR(60));
CREATE TABLE tabpaga (codditt VARCHAR(12), tb_codpaga INTEGER, tb_despaga VARCHAR(60));
CREATE TABLE tabbanc (codditt VARCHAR(12), tb_codbanc INTEGER, tb_desbanc VARCHAR(60), tb_desbanc2 VARCHAR(60), tb_desbanc3 VARCHAR(60),
  tb_abi INTEGER, tb_cab INTEGER, tb_swift VARCHAR(11), tb_iban VARCHAR(34));
CREATE TABLE tabcage (codditt VARCHAR(12), tb_codcage INTEGER, tb_descage VARCHAR(60), tb_codforn INTEGER);
-- Modello di Word del sollecito per tipo modello, lingua e numero sollecito (BncgstscGetNomeFileModello)
CREATE TABLE modsoll (codditt VARCHAR(12), md_codtpmo INTEGER, md_codling INTEGER, md_sollec INTEGER, md_nomefile VARCHAR(255));

-- Commesse e sottocommesse
CREATE TABLE commess (codditt VARCHAR(12), co_comme INTEGER, co_descr1 VARCHAR(80), co_conto INTEGER, co_tipocomm VARCHAR(1), co_stato INTEGER);
CREATE TABLE subcomm (codditt VARCHAR(12), sco_commeca INTEGER, sco_subcommeca INTEGER, sco_descr VARCHAR(80));

-- Tabelle codici lette dalle stampe degli articoli, dei preventivi e delle parcelle
CREATE TABLE tabciva (codditt VARCHAR(12), tb_codciva INTEGER, tb_desciva VARCHAR(60), tb_aliq DECIMAL(18,6));
CREATE TABLE tabgmer (codditt VARCHAR(12), tb_codgmer INTEGER, tb_desgmer VARCHAR(60));
CREATE TABLE tabsgme (codditt VARCHAR(12), tb_codsgme INTEGER, tb_dessgme VARCHAR(60));
CREATE TABLE tabcove (codditt VARCHAR(12), tb_codcove INTEGER, tb_descove VARCHAR(60));
CREATE TABLE tabcpar (codditt VARCHAR(12), tb_codcpar INTEGER, tb_descpar VARCHAR(60));
CREATE TABLE tabcsar (codditt VARCHAR(12), tb_codcsar INTEGER, tb_descsar VARCHAR(60));
CREATE TABLE tabcfam (codditt VARCHAR(12), tb_codcfam VARCHAR(10), tb_descfam VARCHAR(60));
CREATE TABLE tabcena (codditt VARCHAR(12), tb_codcena INTEGER, tb_descena VARCHAR(60));
CREATE TABLE tabpdon (codditt VARCHAR(12), tb_codpdon VARCHAR(10), tb_despdon VARCHAR(60));
-- Assortimenti di taglie: la prima cifra di tb_codappr e' il numero di taglie, tb_desappr le descrizioni separate da spazi
CREATE TABLE tabappr (codditt VARCHAR(12), tb_codappr VARCHAR(10), tb_desappr VARCHAR(60));
CREATE TABLE tabmarc (codditt VARCHAR(12), tb_codmarc INTEGER, tb_desmarc VARCHAR(60));
CREATE TABLE tabtipa (codditt VARCHAR(12), tb_codtipa INTEGER, tb_destipa VARCHAR(60));
CREATE TABLE tablist (codditt VARCHAR(12), tb_codlist INTEGER, tb_deslist VARCHAR(60));
CREATE TABLE tabseta (codditt VARCHAR(12), tb_codseta INTEGER, tb_desseta VARCHAR(60));
CREATE TABLE tabarea (codditt VARCHAR(12), tb_codarea INTEGER, tb_desarea VARCHAR(60));
CREATE TABLE tablavo (codditt VARCHAR(12), tb_codlavo VARCHAR(10), tb_deslavo VARCHAR(60));
CREATE TABLE tabtpbf (codditt VARCHAR(12), tb_codtpbf INTEGER, tb_destpbf VARCHAR(60));
CREATE TABLE tabvpar (codditt VARCHAR(12), tb_codvpar INTEGER, tb_desvpar VARCHAR(60));

-- Articoli assegnati ai clienti (BNMGLSAR) e articoli da stampare (BNMGSTLI)
CREATE TABLE listabbo (codditt VARCHAR(12), lsa_conto INTEGER, lsa_riga INTEGER, lsa_codart VARCHAR(50), lsa_fase VARCHAR(20));
CREATE TABLE stalist (codditt VARCHAR(12), sta_progr INTEGER, sta_codart VARCHAR(50));

-- CRM: tipi contatto, liste di selezione, anagrafiche aggiuntive, opportunita' e attivita'
CREATE TABLE tabcont (codditt VARCHAR(12), tb_codcont INTEGER, tb_descont VARCHAR(60), tb_descont2 VARCHAR(60));
CREATE TABLE listsel (codditt VARCHAR(12), ls_codlsel VARCHAR(20), ls_conto INTEGER, ls_codlead INTEGER);
CREATE TABLE anagext (codditt VARCHAR(12), anx_conto INTEGER, anx_campo1 VARCHAR(100), anx_campo2 VARCHAR(100), anx_campo3 VARCHAR(100));
CREATE TABLE leadext (codditt VARCHAR(12), lex_codlead INTEGER, lex_campo1 VARCHAR(100), lex_campo2 VARCHAR(100), lex_campo3 VARCHAR(100));
CREATE TABLE opportun (codditt VARCHAR(12), op_codoppo INTEGER, op_codlead INTEGER, op_oggetto VARCHAR(100), op_codart VARCHAR(50), op_opinc INTEGER,
  op_codperv INTEGER, op_codtopp INTEGER, op_codcamp INTEGER);
-- ca_status: 'D' da eseguire, 'E' eseguita
CREATE TABLE cract (codditt VARCHAR(12), ca_codcract INTEGER, ca_codlead INTEGER, ca_codoppo INTEGER, ca_oggetto VARCHAR(100), ca_codtaco INTEGER,
  ca_dataprev DATETIME, ca_oraprev DECIMAL(18,6), ca_opincpr INTEGER, ca_persona VARCHAR(80), ca_status VARCHAR(1), ca_codorga INTEGER, ca_dataese DATETIME);

-- Ordini (testata td_, righe mo_) e offerte (stessi prefissi, con versione, lead, opportunita' e file da inserire)
CREATE TABLE testord (codditt VARCHAR(12), td_tipork VARCHAR(1), td_anno INTEGER, td_serie VARCHAR(3), td_numord INTEGER, td_conto INTEGER,
  td_datord DATETIME, td_datcons DATETIME, td_valuta INTEGER, td_codpaga INTEGER, td_riferim VARCHAR(50), td_organig INTEGER, td_totmerce DECIMAL(18,6),
  td_totdoc DECIMAL(18,6), td_note TEXT);
CREATE TABLE movord (codditt VARCHAR(12), mo_tipork VARCHAR(1), mo_anno INTEGER, mo_serie VARCHAR(3), mo_numord INTEGER, mo_riga INTEGER,
  mo_codart VARCHAR(50), mo_descr VARCHAR(80), mo_unmis VARCHAR(3), mo_quant DECIMAL(18,6), mo_prezzo DECIMAL(18,6), mo_scont1 DECIMAL(18,6), mo_scont2 DECIMAL(18,6), mo_datcons DATETIME,
  mo_valore DECIMAL(18,6), mo_codiva INTEGER, mo_note TEXT);
CREATE TABLE testoff (codditt VARCHAR(12), td_tipork VARCHAR(1), td_anno INTEGER, td_serie VARCHAR(3), td_numord INTEGER, td_vers INTEGER, td_conto INTEGER, td_codlead INTEGER,
  td_codoppo INTEGER, td_codchia INTEGER, td_datord DATETIME, td_datcons DATETIME, td_valuta INTEGER, td_riferim VARCHAR(50), td_organig INTEGER, td_totdoc DECIMAL(18,6),
  td_pathfile1 VARCHAR(255), td_pathfile2 VARCHAR(255), td_pathfilefin VARCHAR(255), td_pathword VARCHAR(255));
CREATE TABLE movoff (codditt VARCHAR(12), mo_anno INTEGER, mo_serie VARCHAR(3), mo_numord INTEGER, mo_vers INTEGER, mo_riga INTEGER, mo_codart VARCHAR(50),
  mo_descr VARCHAR(80), mo_unmis VARCHAR(3), mo_quant DECIMAL(18,6), mo_prezzo DECIMAL(18,6), mo_scont1 DECIMAL(18,6), mo_scont2 DECIMAL(18,6), mo_datcons DATETIME, mo_valore DECIMAL(18,6), mo_pathfile VARCHAR(255));
-- Contratti (BNCSGSCO)
CREATE TABLE contratt (codditt VARCHAR(12), nnc_numcontr INTEGER, nnc_conto INTEGER, nnc_descr VARCHAR(80), nnc_datini DATETIME, nnc_datfin DATETIME);
-- Preventivi (BNCVGESC: testata cv_, righe cvm_)
CREATE TABLE testprev (codditt VARCHAR(12), cv_idprev INTEGER, cv_conto INTEGER, cv_codlead INTEGER, cv_apcomm VARCHAR(1), cv_commeca INTEGER,
  cv_descr1 VARCHAR(80), cv_descr2 VARCHAR(80), cv_dtaper DATETIME, cv_note TEXT, cv_listmat INTEGER, cv_percavlav DECIMAL(18,6), cv_codseta INTEGER,
  cv_codarea INTEGER, cv_tipopr VARCHAR(1), cv_riferim VARCHAR(50), cv_ca VARCHAR(50), cv_desconsx VARCHAR(80), cv_modinst VARCHAR(80),
  cv_modfatt VARCHAR(80), cv_despagax VARCHAR(80), cv_validgg INTEGER, cv_totlordo DECIMAL(18,6), cv_scont1t DECIMAL(18,6), cv_scontot DECIMAL(18,6),
  cv_totnetto DECIMAL(18,6), cv_perciva DECIMAL(18,6), cv_ivat DECIMAL(18,6), cv_totdoc DECIMAL(18,6));
CREATE TABLE movprev (codditt VARCHAR(12), cvm_idprev INTEGER, cvm_riga INTEGER, cvm_ordin INTEGER, cvm_tiporiga VARCHAR(1), cvm_codart VARCHAR(50),
  cvm_codcfam VARCHAR(10), cvm_codlavo VARCHAR(10), cvm_descr VARCHAR(80), cvm_tipoprev VARCHAR(1), cvm_ump VARCHAR(3), cvm_quant DECIMAL(18,6),
  cvm_prezzo DECIMAL(18,6), cvm_valore DECIMAL(18,6), cvm_quantfa DECIMAL(18,6), cvm_prezzofa DECIMAL(18,6), cvm_valorefa DECIMAL(18,6), cvm_note TEXT,
  cvm_perrica DECIMAL(18,6), cvm_prelistfa VARCHAR(1));
-- Parcelle e avvisi di parcella (BNPABOLL: testata tm_, righe mm_)
CREATE TABLE testpar (codditt VARCHAR(12), tm_tipork VARCHAR(1), tm_anno INTEGER, tm_serie VARCHAR(3), tm_numdoc INTEGER, tm_conto INTEGER,
  tm_datdoc DATETIME, tm_riferim VARCHAR(50), tm_tipobf INTEGER, tm_codpaga INTEGER, tm_datapag DATETIME, tm_listino INTEGER, tm_speinc DECIMAL(18,6),
  tm_note TEXT, tm_codese INTEGER, tm_annpar INTEGER, tm_alfpar VARCHAR(3), tm_numpar INTEGER, tm_datpar DATETIME, tm_pagato DECIMAL(18,6),
  tm_abbuono DECIMAL(18,6), tm_commeca INTEGER, tm_subcommeca INTEGER, tm_codcena INTEGER, tm_abi INTEGER, tm_cab INTEGER, tm_banc1 VARCHAR(50),
  tm_banc2 VARCHAR(50), tm_ultagg DATETIME,
  tm_codiva_1 INTEGER, tm_codiva_2 INTEGER, tm_codiva_3 INTEGER, tm_codiva_4 INTEGER, tm_codiva_5 INTEGER, tm_codiva_6 INTEGER, tm_codiva_7 INTEGER, tm_codiva_8 INTEGER,
  tm_imponib_1 DECIMAL(18,6), tm_imponib_2 DECIMAL(18,6), tm_imponib_3 DECIMAL(18,6), tm_imponib_4 DECIMAL(18,6),
  tm_imponib_5 DECIMAL(18,6), tm_imponib_6 DECIMAL(18,6), tm_imponib_7 DECIMAL(18,6), tm_imponib_8 DECIMAL(18,6),
  tm_imposta_1 DECIMAL(18,6), tm_imposta_2 DECIMAL(18,6), tm_imposta_3 DECIMAL(18,6), tm_imposta_4 DECIMAL(18,6),
  tm_imposta_5 DECIMAL(18,6), tm_imposta_6 DECIMAL(18,6), tm_imposta_7 DECIMAL(18,6), tm_imposta_8 DECIMAL(18,6),
  tm_compens DECIMAL(18,6), tm_totaccscal DECIMAL(18,6), tm_spegen DECIMAL(18,6), tm_perspegen DECIMAL(18,6), tm_cascom DECIMAL(18,6),
  tm_nonsoggiva DECIMAL(18,6), tm_nonsogg DECIMAL(18,6), tm_bolli DECIMAL(18,6), tm_totdoc DECIMAL(18,6), tm_perrite DECIMAL(18,6),
  tm_ritenut DECIMAL(18,6), tm_altriprev DECIMAL(18,6),
  tm_datsca_1 DATETIME, tm_datsca_2 DATETIME, tm_datsca_3 DATETIME, tm_datsca_4 DATETIME, tm_datsca_5 DATETIME,
  tm_impsca_1 DECIMAL(18,6), tm_impsca_2 DECIMAL(18,6), tm_impsca_3 DECIMAL(18,6), tm_impsca_4 DECIMAL(18,6), tm_impsca_5 DECIMAL(18,6));
CREATE TABLE movpar (codditt VARCHAR(12), mm_tipork VARCHAR(1), mm_anno INTEGER, mm_serie VARCHAR(3), mm_numdoc INTEGER, mm_riga INTEGER,
  mm_codvpar INTEGER, mm_unmis VARCHAR(3), mm_descr VARCHAR(80), mm_quant DECIMAL(18,6), mm_prezzo DECIMAL(18,6), mm_valore DECIMAL(18,6),
  mm_codiva INTEGER, mm_commeca INTEGER, mm_tiporiga VARCHAR(1), mm_note TEXT);

-- Tabelle di lavoro del project management, per istanza (instid): preventivo, task, documenti dei task,
-- valori dei campi dei documenti (ttvaltask) e loro copia per la stampa (ttcampispw)
CREATE TABLE ttprevent (instid INTEGER, codditt VARCHAR(12), pre_comme INTEGER, pre_prevnum INTEGER, pre_prevrev INTEGER, pre_varid INTEGER,
  pre_descr VARCHAR(80), pre_datprev DATETIME, pre_tipoprev VARCHAR(1), pre_stato INTEGER, pre_totale DECIMAL(18,6));
CREATE TABLE tttasks (instid INTEGER, codditt VARCHAR(12), tsk_comme INTEGER, tsk_taskid INTEGER, tsk_descr VARCHAR(80), tsk_prevgrup VARCHAR(1),
  tsk_flevas VARCHAR(1), tsk_rilasciato VARCHAR(1), tsk_tipotask VARCHAR(1), tsk_posiz0 INTEGER, tsk_uid0 INTEGER, tsk_posiz1 INTEGER,
  tsk_uid1 INTEGER, tsk_posiz2 INTEGER, tsk_uid2 INTEGER, tsk_posiz3 INTEGER, tsk_uid3 INTEGER, tsk_codcont INTEGER, tsk_quant DECIMAL(18,6),
  tsk_prezzo DECIMAL(18,6), tsk_valore DECIMAL(18,6));
CREATE TABLE ttdocumtas (instid INTEGER, codditt VARCHAR(12), doc_comme INTEGER, doc_taskid INTEGER, doc_progr INTEGER, doc_oggetto VARCHAR(100),
  doc_coddest1 INTEGER, doc_usaem1 VARCHAR(1), doc_coddest2 INTEGER, doc_usaem2 VARCHAR(1), doc_coddest3 INTEGER, doc_usaem3 VARCHAR(1),
  doc_codcc1 INTEGER, doc_usacc1 VARCHAR(1), doc_codcc2 INTEGER, doc_usacc2 VARCHAR(1), doc_codcc3 INTEGER, doc_usacc3 VARCHAR(1),
  doc_codcc4 INTEGER, doc_usacc4 VARCHAR(1));
CREATE TABLE ttvaltask (instid INTEGER, codditt VARCHAR(12), vt_comme INTEGER, vt_taskid INTEGER, vt_progr INTEGER,
  vt_campo1 VARCHAR(100), vt_campo2 VARCHAR(100), vt_campo3 VARCHAR(100), vt_campo4 VARCHAR(100), vt_campo5 VARCHAR(100));
CREATE TABLE ttcampispw (instid INTEGER, codditt VARCHAR(12), csp_comme INTEGER, csp_taskid INTEGER, csp_progr INTEGER,
  csp_campo1 VARCHAR(100), csp_campo2 VARCHAR(100), csp_campo3 VARCHAR(100), csp_campo4 VARCHAR(100), csp_campo5 VARCHAR(100));
