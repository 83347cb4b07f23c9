' I programmi serviti da GeneraFileBnorconf (ordini, offerte, contratti, parcelle, estratti conto,
' preventivi), GetDatiOrd/GetDatiParc, la ripartizione delle taglie, TrovaFmtPrz e le regole su cui
' poggiano: i controlli prima della stampa, i formati della mappa dei campi, i nomi dei documenti.
Public Class OrdiniTest

    ' La select degli ordini del chiamante: testata, righe, cliente, articolo e assortimento di taglie
    Private Const ORDINI As String = "SELECT testord.*, mo_riga, mo_codart, mo_quant, mo_prezzo, mo_scont1, mo_valore, an_descr1, ar_descr, ar_gif1, ar_codappr, tb_desappr" &
        " FROM testord JOIN movord ON mo_numord = td_numord JOIN anagra ON an_conto = td_conto" &
        " JOIN artico ON ar_codart = mo_codart JOIN tabappr ON tb_codappr = ar_codappr ORDER BY td_numord, mo_riga"

    ' L'ambiente del programma, con l'oCleComm che passa il chiamante, la sua select e i dati di prova:
    ' clienti 1001 e 1002, il potenziale 501, la maglia a tre taglie con la foto, l'ordine 42 di 1001 in
    ' euro (righe da 11 e 9 pezzi) e il 43 di 1002 in valuta (4 pezzi)
    Private Function Prepara(ByVal strPrg As String, ByVal strQuery As String) As Ambiente
        ' The Ambiente is built for the program under test, and every row this helper inserts
        ' belongs to company 'PROVA'. Each generation below raises its events into amb.lstEventi,
        ' and amb.Messaggi() reads them back.
        Dim amb As New Ambiente(strPrg)
        ' The caller-side CLELBMENU goes into oCleComm before any generation. In AvvioTest, the
        ' operator check edOp_Opinc_Validated fails without it.
        Dim oComm As New CLELBMENU
        oComm.Init(amb.oApp, Nothing, False, "", "")
        amb.oStwo.oCleComm = oComm
        ' The select in strQuery is what GetDatiOrd and GetDatiParc run, as GetDatiOrdEGetDatiParc
        ' shows. A test can replace it before calling Genera.
        amb.oStwo.strQuery = strQuery
        amb.oStwo.strTipoInviaA = "E"
        amb.oStwo.strInviaA = "ufficio@prova.it"
        ' The image file's path is stored in ar_gif1 through @p0. Templates render it as
        ' "[IMMAGINE path AxB]", with the size taken from AltezzaGif or from the field's IMG
        ' options.
        File.WriteAllBytes(amb.strDir & "foto.png", Convert.FromBase64String(Ambiente.PNG))
        amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1) VALUES ('PROVA', 1001, 'Rossi spa'), ('PROVA', 1002, 'Bianchi srl')")
        amb.Sql("INSERT INTO leads (codditt, le_codlead, le_descr1) VALUES ('PROVA', 501, 'Verdi snc')")
        ' The '3T' code in ar_codappr links the article to the tabappr row inserted next.
        ' ar_gesvar 'N' is what xx_gesvar prints in RipartisciTaglieQuantitaRagg.
        amb.Sql("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_codappr, ar_gesvar, ar_forn, ar_gif1) VALUES ('PROVA', 'MAGLIA', 'Maglia cotone', '3T', 'N', 1002, @p0)", amb.strDir & "foto.png")
        ' tb_desappr holds the size names separated by spaces. Bnorscho prints them as xx_desappr1
        ' to xx_desappr3 (S, M, L).
        amb.Sql("INSERT INTO tabappr VALUES ('PROVA', '3T', 'S M L')")
        ' Order 42 uses currency 0 and order 43 uses currency 1. FormatiDeiCampi relies on this:
        ' the same price 12.3456 prints as 12.35 on order 42 and as 12.346 on order 43.
        amb.Sql("INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_datord, td_valuta, td_totdoc) VALUES" &
                " ('PROVA', 'O', 2026, 'A', 42, 1001, '2026-11-02 00:00:00', 0, 1220.5), ('PROVA', 'O', 2026, 'A', 43, 1002, '2026-11-03 00:00:00', 1, 80)")
        ' Order 42 has two lines (11 and 9 pieces) and order 43 has one line of 4 pieces. These
        ' are the quantities that the size split tests divide, for example 11 into 3 5 3 and 4
        ' into 0 3 1.
        amb.Sql("INSERT INTO movord (codditt, mo_numord, mo_riga, mo_codart, mo_quant, mo_prezzo, mo_scont1, mo_valore) VALUES" &
                " ('PROVA', 42, 1, 'MAGLIA', 11, 12.3456, 10, 1220.5), ('PROVA', 42, 2, 'MAGLIA', 9, 0, 0, 0), ('PROVA', 43, 1, 'MAGLIA', 4, 12.3456, 0, 80)")
        Return amb
    End Function

    ' Genera con il modello strNome (testo strTesto) un file per documento in out\ ("M") o il file unico
    ' out\unico ("U"); ritorna il testo di ogni documento, nell'ordine di dttPubblica
    Private Function Genera(ByVal amb As Ambiente, ByVal strNome As String, ByVal strTesto As String, Optional ByVal strTipo As String = "M") As String()
        Dim strFileOut As String = amb.strDir & "out\" & IIf(strTipo = "U", "unico", "").ToString
        Dim strErr As String = ""
        ' The collected event messages are the assertion text, so a failed generation reports the
        ' reason it stopped.
        Assert.True(amb.oStwo.GeneraFileBnorconf(strTipo, amb.Modello(strNome, strTesto), strFileOut, False, "2026-12-15", False, "", "", False, False, strErr, False), amb.Messaggi())
        ' Each successful generation raises the PUBBLICA_ event, which asks the caller to publish
        ' dttPubblica.
        Assert.Contains("PUBBLICA_:", amb.Messaggi())
        ' Each file is read from the "File" column of dttPubblica, so the returned texts follow
        ' that table's row order, not the order the files were written in.
        Return amb.oStwo.dttPubblica.Rows.Cast(Of DataRow).Select(Function(r) File.ReadAllText(CStr(r("File")))).ToArray
    End Function

    ' Le righe di una tabella, una per riga con i valori separati da "|"
    Private Function Righe(ByVal dtt As DataTable) As String()
        ' Each value goes through NTSCStr and the values are joined with "|". The same helper
        ' serves both dttPubblica and the query results.
        Return dtt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) NTSCStr(o)))).ToArray
    End Function

    ' Le righe di allole scritte (chiavi del documento e file)
    Private Function Allegati(ByVal amb As Ambiente, Optional ByVal strAltre As String = "") As String()
        ' strAltre is pasted just before al_documento, so extra columns must end with ", " as in
        ' Bncrgsof. Rows are ordered by al_progr, which is the insertion order.
        Return Righe(amb.Tabella("SELECT al_nomprog, al_tipocod, al_tipork, al_anno, al_serie, al_numdoc, al_conto, " & strAltre & "al_documento, al_file FROM allole ORDER BY al_progr"))
    End Function

    Private Function Oggi() As String
        ' Document names embed today's date as yyyyMMdd followed by the company code. The expected
        ' names are therefore built at run time instead of being fixed strings.
        Return Now.ToString("yyyyMMdd") & Ambiente.DITTA
    End Function

#Region "Un programma per test"

    <Fact>
    Public Sub Bnorconf()
        ' Ordini clienti con Word: un documento per ordine, nome con data, ditta, numero e conto, la foto
        ' dell'articolo alta AltezzaGif e larga in proporzione, l'allegato in allole
        Using amb = Prepara("BNORCONF", ORDINI)
            ' The setting is stored under BSORCONF, the name that LeggiNomeProgr returns for
            ' BNORCONF. The expected image size 30x60 comes from this value.
            amb.Sql("INSERT INTO settbus VALUES ('BSORCONF', 'OPZIONI', '.', 'AltezzaGif', '30')")
            ' The "#MODELLO=" header line does not appear in the output. The {RIGHE}…{/RIGHE}
            ' block repeats once per select row. {td_conto.an_descr1} prints the description of
            ' the account, and {xx_datsta} is the date passed to the generator.
            Dim strDoc() As String = Genera(amb, "ordine.dot", "#MODELLO=BNORCONF" & vbLf & "Ordine {td_numord}/{td_serie} del {td_datord} - {td_conto.an_descr1}" & vbLf &
                                            "{RIGHE}" & vbLf & "{mo_riga} {mo_codart.ar_descr} {mo_quant} {ar_gif1}" & vbLf & "{/RIGHE}" & vbLf & "Stampato il {xx_datsta}" & vbLf)
            Dim strFoto As String = "[IMMAGINE " & amb.strDir & "foto.png 30x60]"
            ' Quantities print with one decimal ("11.0"). Dates use ToShortDateString, so the
            ' expected text follows the machine's culture.
            Assert.Equal("Ordine 42/A del " & #11/2/2026#.ToShortDateString & " - Rossi spa" & vbLf & "1 Maglia cotone 11.0 " & strFoto & vbLf &
                         "2 Maglia cotone 9.0 " & strFoto & vbLf & "Stampato il " & #12/15/2026#.ToShortDateString & vbLf, strDoc(0))
            Assert.StartsWith("Ordine 43/A", strDoc(1))

            ' Worked example of the name: template base "ordine", then "_A42", then Oggi(), then
            ' number 42 and series A, then account 1001 padded to seven digits as "0001001".
            Dim strFile As String = amb.strDir & "out\ordine_A42" & Oggi() & "42A0001001.doc"
            ' Each row starts with the account and the file and ends with the document keys (type
            ' O, series A, year 2026, number 42), then the send type and the address.
            Assert.Equal({"1001|" & strFile & "|0|0|O|A|2026|42||E|ufficio@prova.it", "1002|" & amb.strDir & "out\ordine_A43" & Oggi() & "43A0001002.doc|2|0|O|A|2026|43||E|ufficio@prova.it"},
                         Righe(amb.oStwo.dttPubblica))
            ' The allole columns are: program BSORCONF, type code, document type, year, series,
            ' number, account, "S" in al_documento, and the file.
            Assert.Equal("BSORCONF|O|O|2026|A|42|1001|S|" & strFile, Allegati(amb)(0))
            Assert.Equal(2, Allegati(amb).Length)
        End Using
    End Sub

    <Fact>
    Public Sub Bnorgsor()
        ' Ordini con OpenOffice (.ott): la foto con le misure del campo, l'allegato sotto BSORGSOR
        Using amb = Prepara("BNORGSOR", ORDINI)
            ' The ";IMG;40;30" options set the image size directly, so AltezzaGif plays no part
            ' here. An .ott template produces .odt files.
            Dim strDoc() As String = Genera(amb, "ordine.ott", "{td_numord} {td_conto.an_descr1}" & vbLf & "{RIGHE}" & vbLf & "{mo_riga} {mo_codart.ar_gif1;IMG;40;30}" & vbLf & "{/RIGHE}" & vbLf)
            Dim strFoto As String = "[IMMAGINE " & amb.strDir & "foto.png 40x30]"
            Assert.Equal({"42 Rossi spa" & vbLf & "1 " & strFoto & vbLf & "2 " & strFoto & vbLf, "43 Bianchi srl" & vbLf & "1 " & strFoto & vbLf}, strDoc)
            Dim strFile As String = amb.strDir & "out\ordine_A42.odt"
            ' The attachments are recorded under BSORGSOR, which is the name that LeggiNomeProgr
            ' gives for BNORGSOR.
            Assert.Equal({"BSORGSOR|O|O|2026|A|42|1001|S|" & strFile, "BSORGSOR|O|O|2026|A|43|1002|S|" & amb.strDir & "out\ordine_A43.odt"}, Allegati(amb))
            Assert.Equal("1001|" & strFile & "|0|0|O|A|2026|42||E|ufficio@prova.it", Righe(amb.oStwo.dttPubblica)(0))
        End Using
    End Sub

    <Fact>
    Public Sub Bnorscho()
        ' Schede per cliente e articolo: le quantita' di ogni riga divise nelle taglie dell'assortimento
        Using amb = Prepara("BNORSCHO", ORDINI)
            ' The xx_misuraN fields hold the quantity of each row split over the sizes of the
            ' article's assortment, and xx_desapprN hold the size names.
            Dim strDoc() As String = Genera(amb, "scheda.dot", "{td_conto.an_descr1} {mo_codart}" & vbLf & "{RIGHE}" & vbLf &
                                            "{mo_quant}: {xx_desappr1} {xx_misura1} {xx_desappr2} {xx_misura2} {xx_desappr3} {xx_misura3}" & vbLf & "{/RIGHE}" & vbLf)
            ' Worked split with three sizes: 11 becomes 3 5 3 (the remainder of 2 goes to the
            ' middle size), 9 becomes 3 3 3, and 4 becomes 0 3 1.
            Assert.Equal({"Rossi spa MAGLIA" & vbLf & "11.0: S 3.0 M 5.0 L 3.0" & vbLf & "9.0: S 3.0 M 3.0 L 3.0" & vbLf,
                          "Bianchi srl MAGLIA" & vbLf & "4.0: S 0.0 M 3.0 L 1.0" & vbLf}, strDoc)
            ' There is one document per account and article, named from the account and the
            ' article code. The attachment is again stored under BSORGSOR.
            Assert.Equal("BSORGSOR|O|O|2026|A|43|1002|S|" & amb.strDir & "out\scheda_1002MAGLIA.doc", Allegati(amb)(1))
            Assert.Equal("1002|" & amb.strDir & "out\scheda_1002MAGLIA.doc|2|0|O|A|2026|43||E|ufficio@prova.it", Righe(amb.oStwo.dttPubblica)(1))
        End Using
    End Sub

    <Fact>
    Public Sub Bncrgsof()
        ' Offerte: il file indicato in td_pathfile1 inserito nel testo, il percorso del documento scritto
        ' dalla query del chiamante, l'allegato con versione, potenziale, opportunita' e chiave
        Using amb = Prepara("BNCRGSOF", "SELECT testoff.*, mo_riga, mo_descr, mo_quant, le_descr1 FROM testoff JOIN movoff ON mo_numord = td_numord AND mo_vers = td_vers" &
                                        " JOIN leads ON le_codlead = td_codlead ORDER BY mo_riga")
            File.WriteAllText(amb.strDir & "condizioni.txt", "Condizioni generali di vendita")
            ' The lead column td_codlead points at lead 501. td_pathfile1 names the text file
            ' whose content replaces the {td_pathfile1} field.
            amb.Sql("INSERT INTO testoff (codditt, td_tipork, td_anno, td_serie, td_numord, td_vers, td_conto, td_codlead, td_codoppo, td_codchia, td_pathfile1)" &
                    " VALUES ('PROVA', '!', 2026, 'B', 7, 2, 1001, 501, 11, 3, @p0)", amb.strDir & "condizioni.txt")
            ' The movoff row of version 1 must not print. The select joins on mo_vers = td_vers,
            ' so only version 2's rows reach the template.
            amb.Sql("INSERT INTO movoff (codditt, mo_numord, mo_vers, mo_riga, mo_descr, mo_quant) VALUES ('PROVA', 7, 2, 1, 'Consulenza', 3), ('PROVA', 7, 2, 2, 'Installazione', 1), ('PROVA', 7, 1, 1, 'Vecchia', 1)")
            ' The generator runs this statement with the written document's path as @p0. The test
            ' then reads it back from td_pathword.
            amb.oStwo.strQueryWordTestoffPath = "UPDATE testoff SET td_pathword = @p0 WHERE td_numord = 7"
            Dim strDoc() As String = Genera(amb, "offerta.dot", "Offerta {td_numord}/{td_vers} per {td_codlead.le_descr1}" & vbLf & "{RIGHE}" & vbLf & "{mo_descr} {mo_quant}" & vbLf & "{/RIGHE}" & vbLf & "{td_pathfile1}" & vbLf)
            Assert.Equal({"Offerta 7/2 per Verdi snc" & vbLf & "Consulenza 3.0" & vbLf & "Installazione 1.0" & vbLf & "Condizioni generali di vendita" & vbLf}, strDoc)
            Dim strFile As String = amb.strDir & "out\offerta_B7.doc"
            Assert.Equal(strFile, amb.Tabella("SELECT td_pathword FROM testoff").Rows(0)(0))
            ' The attachment carries the version, the lead, the opportunity and the key taken from
            ' the testoff row.
            Assert.Equal({"BSCRGSOF|!|!|2026|B|7|1001|2|501|11|3|S|" & strFile}, Allegati(amb, "al_vers, al_codlead, al_codoppo, al_codchia, "))
            ' For offers, the first column holds the lead (501) instead of the account. A twelfth
            ' column, td_vers, carries the version.
            Assert.Equal({"501|" & strFile & "|0|0|!|B|2026|7||E|ufficio@prova.it|2"}, Righe(amb.oStwo.dttPubblica))
            Assert.Equal("td_vers", amb.oStwo.dttPubblica.Columns(11).ColumnName)
        End Using
    End Sub

    <Fact>
    Public Sub Bncsgsco()
        ' Contratti: un documento per contratto, tipo "§" e numero del contratto in dttPubblica, nessun allegato
        Using amb = Prepara("BNCSGSCO", "SELECT contratt.*, an_descr1 FROM contratt JOIN anagra ON an_conto = nnc_conto ORDER BY nnc_numcontr")
            amb.Sql("INSERT INTO contratt (codditt, nnc_numcontr, nnc_conto, nnc_descr) VALUES ('PROVA', 5, 1001, 'Assistenza annuale'), ('PROVA', 6, 1002, 'Noleggio')")
            Dim strDoc() As String = Genera(amb, "contratto.dot", "Contratto {nnc_numcontr}: {nnc_descr} - {nnc_conto.an_descr1}" & vbLf)
            Assert.Equal({"Contratto 5: Assistenza annuale - Rossi spa" & vbLf, "Contratto 6: Noleggio - Bianchi srl" & vbLf}, strDoc)
            ' Contracts use type "§" and the contract number in place of order number, with the
            ' series and year columns left empty.
            Assert.Equal("1002|" & amb.strDir & "out\contratto_6.doc|1|0|§|||6||E|ufficio@prova.it", Righe(amb.oStwo.dttPubblica)(1))
            Assert.Empty(Allegati(amb))
        End Using
    End Sub

    <Fact>
    Public Sub Bnpaboll()
        ' Parcelle: tipo documento a parole, netto a pagare, un documento per parcella, l'allegato BSPABOLL;
        ' inviate in PDF, ognuna con le chiavi e al destinatario suoi
        Using amb = Prepara("BNPABOLL", "SELECT testpar.*, mm_riga, mm_descr, mm_quant, mm_prezzo, mm_valore, an_descr1 FROM testpar" &
                                        " JOIN movpar ON mm_numdoc = tm_numdoc JOIN anagra ON an_conto = tm_conto ORDER BY tm_numdoc, mm_riga")
            amb.Sql("INSERT INTO testpar (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_totdoc, tm_ritenut, tm_altriprev) VALUES" &
                    " ('PROVA', '1', 2026, 'P', 15, 1001, 1000, 200, 40), ('PROVA', '1', 2026, 'P', 16, 1002, 300, 0, 0)")
            amb.Sql("INSERT INTO movpar (codditt, mm_numdoc, mm_riga, mm_descr, mm_quant, mm_prezzo, mm_valore) VALUES ('PROVA', 15, 1, 'Consulenza', 2, 400, 800), ('PROVA', 15, 2, 'Spese', 1, 200, 200)," &
                    " ('PROVA', 16, 1, 'Perizia', 1, 100, 100), ('PROVA', 16, 2, 'Sopralluogo', 1, 100, 100), ('PROVA', 16, 3, 'Spese', 1, 100, 100)")
            amb.Sql("UPDATE anagra SET an_email = 'conto' || an_conto || '@prova.it'")
            ' With strInviaA empty, the last column of dttPubblica is empty, and the mail goes to
            ' the address of the account.
            amb.oStwo.strInviaA = ""
            Dim strOut As String = amb.strDir & "out\", strErr As String = ""
            ' Type "1" prints as "Fattura". Worked value: {xx_totdoc} is tm_totdoc 1000 minus
            ' tm_ritenut 200 minus tm_altriprev 40, which gives 760.00. The later arguments (True,
            ' "S", "Parcella") ask for sending, and "Parcella" appears in the mail.
            Assert.True(amb.oStwo.GeneraFileBnorconf("M", amb.Modello("parcella.dot", "{xx_tipork} {tm_numdoc}/{tm_serie} - {tm_conto.an_descr1}" & vbLf & "{RIGHE}" & vbLf &
                                                     "{mm_descr} {mm_quant} x {mm_prezzo} = {mm_valore}" & vbLf & "{/RIGHE}" & vbLf & "Netto a pagare {xx_totdoc}" & vbLf),
                                                     strOut, False, "2026-12-15", True, "S", "Parcella", False, False, strErr, False, True), amb.Messaggi())
            ' Worked name: "parcella_" followed by company PROVA, account 1001, type 1, year 2026,
            ' series P and number 15.
            Dim strFile As String = amb.strDir & "out\parcella_PROVA10011" & "2026P15", strFile2 As String = amb.strDir & "out\parcella_PROVA10021" & "2026P16"
            Assert.Equal("Fattura 15/P - Rossi spa" & vbLf & "Consulenza 2.0 x 400.00 = 800.00" & vbLf & "Spese 1.0 x 200.00 = 200.00" & vbLf & "Netto a pagare 760.00" & vbLf, File.ReadAllText(strFile & ".doc"))
            Assert.Equal({"BSPABOLL|M|1|2026|P|15|1001|S|" & strFile & ".doc", "BSPABOLL|M|1|2026|P|16|1002|S|" & strFile2 & ".doc"}, Allegati(amb))
            ' dttPubblica points at the converted .PDF, while allole keeps the .doc that was
            ' generated.
            Assert.Equal({"1001|" & strFile & ".PDF|0|0|1|P|2026|15||E|", "1002|" & strFile2 & ".PDF|2|0|1|P|2026|16||E|"}, Righe(amb.oStwo.dttPubblica))
            Assert.Equal("", strErr)
            For Each strMail As String In CrmTest.Posta(amb)
                ' The mail addressed to account 1001 must carry the PDF of parcel 15, and the
                ' other mail the PDF of parcel 16, so each parcel reaches only its own recipient.
                Assert.Contains(If(strMail.Contains("conto1001@prova.it"), "2026P15.PDF", "2026P16.PDF"), strMail)
            Next
            Assert.Equal(2, CrmTest.Posta(amb).Length)
        End Using
    End Sub

    <Fact>
    Public Sub Bnpastss()
        ' Estratti conto: un documento per conto, la data di stampa da strPar5, nessuna chiave in dttPubblica
        Using amb = Prepara("BNPASTSS", "SELECT an_conto, an_descr1, sc_numpar FROM scaden JOIN anagra ON an_conto = sc_conto ORDER BY an_conto, sc_numpar")
            amb.Sql("INSERT INTO scaden (codditt, sc_conto, sc_numpar) VALUES ('PROVA', 1001, 15), ('PROVA', 1001, 27), ('PROVA', 1002, 31)")
            ' strPar5 is printed unchanged as {xx_datastampa}, with no date formatting.
            amb.oStwo.strPar5 = "15 dicembre 2026"
            Dim strDoc() As String = Genera(amb, "estratto.dot", "Estratto conto {an_descr1} al {xx_datastampa}" & vbLf & "{RIGHE}" & vbLf & "fattura {sc_numpar}" & vbLf & "{/RIGHE}" & vbLf)
            Assert.Equal({"Estratto conto Rossi spa al 15 dicembre 2026" & vbLf & "fattura 15" & vbLf & "fattura 27" & vbLf, "Estratto conto Bianchi srl al 15 dicembre 2026" & vbLf & "fattura 31" & vbLf}, strDoc)
            ' One document is made per an_conto: rows 15 and 27 of account 1001 share a file. The
            ' document key columns stay empty.
            Assert.Equal({"1001|" & amb.strDir & "out\estratto_1001.doc|0|0||||||E|ufficio@prova.it", "1002|" & amb.strDir & "out\estratto_1002.doc|2|0||||||E|ufficio@prova.it"},
                         Righe(amb.oStwo.dttPubblica))
            Assert.Empty(Allegati(amb))
        End Using
    End Sub

    <Fact>
    Public Sub Bncvgesc()
        ' Preventivi: tipo di preventivo e di riga a parole, quantita' e importi formattati, il potenziale come conto
        Using amb = Prepara("BNCVGESC", "SELECT testprev.*, cvm_riga, cvm_tiporiga, cvm_descr, cvm_quant, cvm_prezzo FROM testprev JOIN movprev ON cvm_idprev = cv_idprev ORDER BY cvm_riga")
            ' cv_tipopr 'C' prints as "A corpo". cv_codlead 501 takes the place of the account in
            ' dttPubblica.
            amb.Sql("INSERT INTO testprev (codditt, cv_idprev, cv_conto, cv_codlead, cv_descr1, cv_tipopr, cv_totdoc) VALUES ('PROVA', 9, 1001, 501, 'Impianto', 'C', 2440)")
            amb.Sql("INSERT INTO movprev (codditt, cvm_idprev, cvm_riga, cvm_tiporiga, cvm_descr, cvm_quant, cvm_prezzo) VALUES ('PROVA', 9, 1, 'A', 'Caldaia', 1, 1500), ('PROVA', 9, 2, 'L', 'Posa', 2, 250)")
            Dim strDoc() As String = Genera(amb, "preventivo.dot", "Preventivo {cv_idprev} {cv_descr1} ({cv_tipopr})" & vbLf & "{RIGHE}" & vbLf & "{cvm_tiporiga} {cvm_descr} {cvm_quant} x {cvm_prezzo}" & vbLf & "{/RIGHE}" & vbLf & "Totale {cv_totdoc}" & vbLf)
            ' The row types A and L print as "Articolo" and "Lavorazione". Amounts use a thousands
            ' separator and two decimals (1,500.00).
            Assert.Equal({"Preventivo 9 Impianto (A corpo)" & vbLf & "Articolo Caldaia 1.0 x 1,500.00" & vbLf & "Lavorazione Posa 2.0 x 250.00" & vbLf & "Totale 2,440.00" & vbLf}, strDoc)
            Assert.Equal({"501|" & amb.strDir & "out\preventivo_PROVA9.doc|0|0||||||E|ufficio@prova.it"}, Righe(amb.oStwo.dttPubblica))
            Assert.Empty(Allegati(amb))
        End Using
    End Sub

    <Fact>
    Public Sub GetDatiOrdEGetDatiParc()
        ' Le righe della select del chiamante; False se non ce ne sono
        Using amb = Prepara("BNORCONF", "SELECT td_numord FROM testord ORDER BY td_numord")
            amb.Sql("INSERT INTO testpar (codditt, tm_numdoc) VALUES ('PROVA', 15)")
            Dim dtt As DataTable = Nothing
            ' The result table is filled from strQuery. strSelectEx then holds the statement that
            ' ran.
            Assert.True(amb.oStwo.GetDatiOrd(dtt))
            Assert.Equal({"42", "43"}, Righe(dtt))
            Assert.Contains("testord", amb.oStwo.strSelectEx)
            amb.oStwo.strQuery = "SELECT tm_numdoc FROM testpar"
            Assert.True(amb.oStwo.GetDatiParc(dtt))
            Assert.Equal({"15"}, Righe(dtt))
            amb.oStwo.strQuery = "SELECT tm_numdoc FROM testpar WHERE tm_numdoc = 0"
            ' A select with no rows returns False. ControlliPrimaDellaStampa shows that, in a
            ' generation, this case ends with "Nessun documento da stampare".
            Assert.False(amb.oStwo.GetDatiParc(dtt))
            amb.oStwo.strQuery = "SELECT td_numord FROM testord WHERE td_numord = 0"
            Assert.False(amb.oStwo.GetDatiOrd(dtt))
        End Using
    End Sub

    <Fact>
    Public Sub RipartisciTaglieQuantitaRagg()
        ' Stampa raggruppata: le quantita' delle righe lette dalla select del chiamante (parametri @colonna
        ' dalla riga) sommate taglia per taglia; materiale, gestione varianti e totale dalla seconda select
        Using amb = Prepara("BNORSCHO", ORDINI)
            ' In grouped printing, quantities come from the two selects below, not from the
            ' current row.
            amb.oStwo.bStampaWordRaggruppata = True
            ' @mo_codart and @td_conto are filled from the columns of the same name in the current
            ' select row. For account 1001 the rows are 11 and 9, which sum to 20.
            amb.oStwo.strSQLRipartisciTaglieRagg = "SELECT mo_quant, mo_codart AS Materiale FROM movord JOIN testord ON td_numord = mo_numord WHERE mo_codart = @mo_codart AND td_conto = @td_conto"
            ' The column aliases are the names the generator reads: desmateriale, desMaterialeInt,
            ' GESVAR, Materiale and QUANTITA, which feed xx_materiale, xx_gesvar and xx_quantita.
            amb.oStwo.strSQLTaglieRagg = "SELECT ar_descr AS desmateriale, ' ' || ar_codappr AS desMaterialeInt, ar_gesvar AS GESVAR, ar_codart AS Materiale, SUM(mo_quant) AS QUANTITA" &
                                         " FROM movord JOIN testord ON td_numord = mo_numord JOIN artico ON ar_codart = mo_codart WHERE mo_codart = @mo_codart AND td_conto = @td_conto"
            Dim strDoc() As String = Genera(amb, "scheda.dot", "{xx_materiale} {xx_gesvar} {xx_quantita}: {xx_misura1} {xx_misura2} {xx_misura3}" & vbLf)
            ' Worked split: the sum of 20 over three sizes gives 6 8 6, and order 43's 4 pieces
            ' give 0 3 1.
            Assert.Equal({"MAGLIA Maglia cotone 3T Bianchi srl N 20.0: 6.0 8.0 6.0" & vbLf, "MAGLIA Maglia cotone 3T Bianchi srl N 4.0: 0.0 3.0 1.0" & vbLf}, strDoc)
            ' Due taglie: il resto di 4 o 5 pezzi da' alla prima taglia il resto meno 3
            amb.Sql("INSERT INTO tabappr VALUES ('PROVA', '2T', 'S M')")
            ' The number of sizes follows the assortment code, so after switching to '2T' the same
            ' quantities split over two sizes.
            amb.Sql("UPDATE artico SET ar_codappr = '2T'")
            strDoc = Genera(amb, "scheda.dot", "{xx_quantita}: {xx_misura1} {xx_misura2}" & vbLf)
            ' Worked example of the two-size rule: 4 gives 4 - 3 = 1 to the first size and 3 to
            ' the second. 20 gives 8 and 12.
            Assert.Equal({"20.0: 8.0 12.0" & vbLf, "4.0: 1.0 3.0" & vbLf}, strDoc)
        End Using
    End Sub

#End Region

#Region "Regole"

    <Fact>
    Public Sub ControlliPrimaDellaStampa()
        ' I controlli di TestPreElaboraBnorconf nel loro ordine: ogni caso passa i precedenti e si ferma
        ' al suo, con il suo messaggio e senza documenti; in fondo una select senza righe
        Using amb = Prepara("BNORCONF", "SELECT * FROM testord WHERE td_numord = 0")
            Dim strDot As String = amb.Modello("m.dot", "x"), strDotx As String = amb.Modello("m.dotx", "x")
            Dim strOut As String = amb.strDir & "out\", strManca As String = amb.strDir & "manca\"
            Dim strErr As String = ""
            ' The cases run in the order the checks run. Each case passes every earlier check and
            ' also breaks a later one that must not fire. Versions 11 and 12 are placed to sit on
            ' either side of the Word 2007 boundary.
            For Each strCaso As String() In {
                    ({"U", " ", strOut & "a.doc", "16", "Indicare il nome del modello di word da utilizzare"}),
                    ({"U", strManca & "m.dot", strOut & "a.doc", "16", "Modello di word inesistente o directory non raggiungibile"}),
                    ({"U", strDot, "", "16", "Inserire il nome del file da creare"}),
                    ({"M", strDot, strManca, "16", "Cartella per il nome del file da creare inesistente"}),
                    ({"U", strDot, strManca & "a.doc", "16", "Cartella per il nome del file da creare inesistente"}),
                    ({"M", strDot, amb.strDir & "out", "16", "Inserire la cartella per il nome del file da creare"}),
                    ({"U", strDotx, strOut & "a.doc", "11", "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007"}),
                    ({"U", strDot, strOut & "a.docx", "11", "Impossibile generare file docx se non si ha installato Microsoft Word 2007"}),
                    ({"U", strDotx, strOut & "a.doc", "12", "Impossibile impostare un modello dotx e generare file doc"}),
                    ({"U", strDot, strOut & "a.docx", "12", "Impossibile impostare un modello dot e generare file docx"}),
                    ({"U", strDot, strOut & "a.doc", "12", "Nessun documento da stampare"})}
                amb.lstEventi.Clear()
                ' The version is set before each call, so each case sees only its own value.
                amb.oStwo.dWordVersion = CDec(strCaso(3))
                Assert.False(amb.oStwo.GeneraFileBnorconf(strCaso(0), strCaso(1), strCaso(2), False, "2026-12-15", False, "", "", False, False, strErr, False), strCaso(4))
                ' Single requires exactly one event per failing case, so exactly one check fires.
                Assert.Equal(strCaso(4), amb.lstEventi.Single.Message)
            Next
            ' No failing case may leave a file in the output folder.
            Assert.Empty(Directory.GetFiles(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub FormatiDeiCampi()
        ' Importi, sconti, quantita' (con due decimali se bSuWordEsponiQta2Dec), prezzi con i decimali
        ' della valuta del documento, sconto globale; TrovaFmtPrz senza decimali
        Using amb = Prepara("BNORCONF", ORDINI)
            ' The global discount fields print as {xx_sworconto} (15.50) and {xx_swordesconto} in
            ' every document.
            amb.oStwo.dSworConto = 15.5D
            amb.oStwo.strSworDesConto = "Sconto fedelta'"
            Dim strModello As String = "{RIGHE}" & vbLf & "{td_valuta}: {mo_quant} x {mo_prezzo} -{mo_scont1}% = {mo_valore}" & vbLf & "{/RIGHE}" & vbLf & "{td_totdoc} {xx_swordesconto} {xx_sworconto}" & vbLf
            ' The price decimals follow td_valuta: 12.35 on order 42 and 12.346 on order 43.
            ' Quantities and discounts show one decimal, and amounts show two decimals with a
            ' separator.
            Assert.Equal({"0: 11.0 x 12.35 -10.0% = 1,220.50" & vbLf & "0: 9.0 x 0.00 -0.0% = 0.00" & vbLf & "1,220.50 Sconto fedelta' 15.50" & vbLf,
                          "1: 4.0 x 12.346 -0.0% = 80.00" & vbLf & "80.00 Sconto fedelta' 15.50" & vbLf}, Genera(amb, "ordine.dot", strModello))
            amb.oStwo.bSuWordEsponiQta2Dec = True
            ' With the flag set, quantities switch to two decimals while prices keep theirs.
            Assert.StartsWith("0: 11.00 x 12.35", Genera(amb, "ordine.dot", strModello)(0))

            amb.oApp.NDecPrzUn = 0
            amb.oApp.NDecPrzUnVal = 0
            ' Both decimal settings are zeroed, so the result does not depend on which one each
            ' currency reads.
            Assert.Equal({"#,##0", "#,##0"}, {amb.oStwo.TrovaFmtPrz(0), amb.oStwo.TrovaFmtPrz(1)})
        End Using
    End Sub

    <Fact>
    Public Sub RipartizioneTaglie()
        ' Taglie da 2 a 5 (e una sola): blocchi di 3 pezzi per taglia divisi in parti uguali, il resto
        ' distribuito a gruppi di al piu' 3 nell'ordine della regola di ogni numero di taglie
        Using amb = Prepara("BNORSCHO", ORDINI)
            Dim dtt As New DataTable
            dtt.Columns.Add("ar_codappr")
            dtt.Columns.Add("tb_desappr")
            ' Each case has the form "sizes:quantity=expected dMisura1..5". Worked example:
            ' "3:11=3 5 3" is one block of 3 per size, then a remainder of 2 that goes to the
            ' middle size. "1:7" gives everything to the single size.
            For Each strCaso As String In {"2:8=3 5 0 0 0", "2:10=4 6 0 0 0", "2:12=6 6 0 0 0",
                                           "3:11=3 5 3 0 0", "3:16=4 6 6 0 0", "3:5=0 3 2 0 0", "3:18=6 6 6 0 0",
                                           "4:14=3 3 5 3 0", "4:29=6 8 9 6 0", "4:20=3 6 6 5 0", "4:23=5 6 6 6 0",
                                           "5:17=3 3 5 3 3", "5:37=6 7 9 9 6", "5:28=4 6 6 6 6", "1:7=7 0 0 0 0"}
                ' Splitting on ':' and '=' yields the size count, the quantity and the expected
                ' text.
                Dim strParti() As String = strCaso.Split(":"c, "="c)
                ' Every row has the same five size names. The count therefore comes from the code
                ' (the case's number followed by "X"), just as '3T' and '2T' do above.
                amb.oStwo.RipartisciTaglieQuantita(CDec(strParti(1)), dtt.Rows.Add(strParti(0) & "X", "XS S M L XL"))
                With amb.oStwo
                    ' The five results are read back from the dMisura fields and formatted with
                    ' "0.##", so unused sizes print 0.
                    Assert.Equal(strCaso, strParti(0) & ":" & strParti(1) & "=" & String.Join(" ", { .dMisura1, .dMisura2, .dMisura3, .dMisura4, .dMisura5}.Select(Function(d) d.ToString("0.##"))))
                End With
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NomiDeiDocumentiBnorconf()
        ' Numerazione sequenziale (NomeDocWordNumero), documenti per conto (bckCliForn: senza numero
        ' d'ordine nel nome) e file unico (nessun allegato per BNORCONF)
        Using amb = Prepara("BNORCONF", ORDINI)
            ' With NomeDocWordNumero set, the name is the order number padded to nine digits
            ' followed by the series (000000042A).
            amb.Sql("INSERT INTO settbus VALUES ('BSORCONF', 'OPZIONI', '.', 'NomeDocWordNumero', '1')")
            Genera(amb, "ordine.dot", "{td_numord}" & vbLf)
            Assert.Equal({amb.strDir & "out\000000042A.doc", amb.strDir & "out\000000043A.doc"}, amb.oStwo.dttPubblica.Rows.Cast(Of DataRow).Select(Function(r) r("File")))
            amb.Sql("DELETE FROM settbus")
            ' Settings and attachments are cleared, so the next generation uses the default naming
            ' and its rows are counted alone.
            amb.Sql("DELETE FROM allole")

            ' With bckCliForn, one document collects all rows of an account, so order 42's two
            ' lines both print.
            amb.oStwo.bckCliForn = True
            Assert.Equal("42" & vbLf & "42" & vbLf, Genera(amb, "ordine.dot", "{RIGHE}" & vbLf & "{td_numord}" & vbLf & "{/RIGHE}" & vbLf)(0))
            ' Worked name: "ordine_" followed by account 1001 and series A, then Oggi(), then
            ' "0001001", with no order number.
            Assert.Equal(amb.strDir & "out\ordine_1001A" & Oggi() & "0001001.doc", amb.oStwo.dttPubblica.Rows(0)("File"))
            amb.Sql("DELETE FROM allole")

            ' In a single file, documents are separated by a form feed (Chr(12)) on its own line.
            Assert.Equal("42" & vbLf & Chr(12) & vbLf & "43" & vbLf, Genera(amb, "ordine.dot", "{td_numord}" & vbLf, "U")(0))
            Assert.Equal(amb.strDir & "out\unico.doc", amb.oStwo.dttPubblica.Rows(1)("File"))
            ' A single-file BNORCONF run writes no allole rows.
            Assert.Empty(Allegati(amb))
        End Using
    End Sub

#End Region

End Class
