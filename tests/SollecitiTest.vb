' BNCGSTSC: le lettere di sollecito delle rate scadute (GeneraFileBncgstsc) e le regole su cui poggiano
Public Class SollecitiTest

    ''' <summary>
    ''' Lines between {RIGHE} and {/RIGHE} repeat once per rate of the account, and the rest is
    ''' filled once per letter. The expected outputs never contain the #MODELLO line, so that first
    ''' line is not copied into the document.
    ''' </summary>
    Private Const MODELLO As String = "#MODELLO=BNCGSTSC" & vbLf & "N. {xx_numprog} {sc_conto.an_descr1}" & vbLf & "{RIGHE}" & vbLf &
                                      "{sc_numpar} {sc_importoda} int {xx_impint}" & vbLf & "{/RIGHE}" & vbLf & "Interessi {xx_impinttot} totale {xx_totale}"
    ''' <summary>
    ''' Passed to every GeneraFileBncgstsc call; the PDF test expects it still empty after sending.
    ''' </summary>
    Private strSendErrors As String = ""

    ' Due clienti con indirizzo e-mail, 1001 (lingua 0) e 1002 (lingua 1); con bRate le loro tre rate scadute in dare
    Private Function Prepara(Optional ByVal bRate As Boolean = True) As Ambiente
        Dim amb As New Ambiente("BNCGSTSC")
        ' Both accounts have an address and an_usaem 'S', so in the send test each of them gets a
        ' message.
        amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_codling, an_email, an_usaem) VALUES " &
                "('PROVA', 1001, 'Rossi spa', 'C', 0, 'rossi@prova.it', 'S'), ('PROVA', 1002, 'Bianchi srl', 'C', 1, 'bianchi@prova.it', 'S')")
        If bRate Then
            ' Rate 15 is the only one with collection charges (2), which is why the totals in the
            ' tests exceed rates plus interest by 2.
            Rata(amb, 1001, 15, "2026-10-31", 1000, 2)
            Rata(amb, 1001, 27, "2026-11-30", 300, 0)
            Rata(amb, 1002, 31, "2026-11-15", 80, 0)
        End If
        ' Only an_descr1, an_tipo and an_codling are joined from anagra, and tb_iban is the
        ' constant 'IT99'. This is why {tabbanc.tb_iban} prints IT99 and {sc_conto.an_descr2} is
        ' reported as unknown.
        amb.oStwo.strQuery = "SELECT scaden.*, an_descr1, an_tipo, an_codling, 'IT99' AS tb_iban FROM scaden" &
                             " INNER JOIN anagra ON anagra.codditt = scaden.codditt AND an_conto = sc_conto"
        Return amb
    End Function

    Private Sub Rata(ByVal amb As Ambiente, ByVal lConto As Integer, ByVal nNumpar As Integer, ByVal strDatsca As String, ByVal dImporto As Decimal, ByVal dSpeins As Decimal,
                     Optional ByVal strDarave As String = "D", Optional ByVal nCodvalu As Integer = 0, Optional ByVal dImpvalda As Decimal = 0, Optional ByVal dCambio As Decimal = 0)
        ' Each rate is rata 1 of year 2026, starts at reminder count 0, and binds @p0 to @p8 in
        ' argument order; the date gets a midnight time appended.
        amb.Sql("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datsca, sc_importoda, sc_speins, sc_sollec, sc_darave," &
                " sc_codvalu, sc_impvalda, sc_cambio, sc_datreg) VALUES ('PROVA', @p0, 2026, ' ', @p1, 1, @p2, @p3, @p4, 0, @p5, @p6, @p7, @p8, '2026-10-01 00:00:00')",
                lConto, nNumpar, strDatsca & " 00:00:00", dImporto, dSpeins, strDarave, nCodvalu, dImpvalda, dCambio)
    End Sub

    ' La chiamata del programma chiamante: data di stampa 15/12/2026, interessi calcolati al 30/12/2026
    Private Function Genera(ByVal amb As Ambiente, ByVal strTipo As String, ByVal strModello As String, ByRef strOut As String, Optional ByVal nTipoModello As Integer = 0,
                            Optional ByVal bCalcInt As Boolean = False, Optional ByVal dPerc As Decimal = 0, Optional ByVal bSolo As Boolean = False, Optional ByVal nSolo As Integer = 0,
                            Optional ByVal bIncr As Boolean = False, Optional ByVal bApplica As Boolean = False, Optional ByVal bProtCost As Boolean = False,
                            Optional ByVal strProtCost As String = "", Optional ByVal nProtProg As Integer = 0, Optional ByVal strProt As String = "",
                            Optional ByVal bSend As Boolean = False, Optional ByVal bPdf As Boolean = False) As Boolean
        ' Both calls pass the same fixed print date 2026-12-15 and interest date 2026-12-30, so
        ' interest and dates in the expected texts do not depend on today. The PDF call differs
        ' only in the extra trailing bPdf argument.
        If Not bPdf Then Return amb.oStwo.GeneraFileBncgstsc(strTipo, strModello, strOut, nTipoModello, False, "2026-12-15", bCalcInt, "2026-12-30", bSolo, nSolo, bIncr,
                                                             bApplica, dPerc, bProtCost, strProtCost, nProtProg, strProt, bSend, "S", "Sollecito", False, False, strSendErrors, False)
        Return amb.oStwo.GeneraFileBncgstsc(strTipo, strModello, strOut, nTipoModello, False, "2026-12-15", bCalcInt, "2026-12-30", bSolo, nSolo, bIncr, bApplica, dPerc,
                                            bProtCost, strProtCost, nProtProg, strProt, bSend, "S", "Sollecito", False, False, strSendErrors, False, bPdf)
    End Function

    Private Shared Function I(ByVal d As Decimal) As String
        ' The result follows the current culture, and the tests put it beside hard-coded dot
        ' decimals such as "8.22", so they assume a dot decimal separator.
        Return Format(d, "#,##0.00")
    End Function

    Private Shared Function Sollec(ByVal amb As Ambiente) As String
        ' Reminder counters joined in the order of sc_numpar, for example "0,2,2" for rates 15, 27
        ' and 31.
        Return String.Join(",", amb.Tabella("SELECT sc_sollec FROM scaden ORDER BY sc_numpar").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Function

    ' Il nome che SetNomeFileDoc dà al documento di un conto: modello_conto_<data><ditta>
    Private Shared Function NomeDoc(ByVal amb As Ambiente, ByVal strBase As String, ByVal lConto As Integer, ByVal strExt As String) As String
        ' The date is today's, not the print date, and the company code follows it with no
        ' separator.
        Return amb.strDir & "out\" & strBase & "_" & lConto & "_" & Date.Now.ToString("yyyyMMdd") & Ambiente.DITTA & strExt
    End Function

    <Fact>
    Public Sub UnicoFileConInteressiProtocolloESolleciti()
        Using amb = Prepara()
            Dim strOut As String = amb.strDir & "solleciti.txt"
            ' bIncr raises each printed rate's reminder count, and nProtProg 100 with strProt "A"
            ' numbers the letters 100/A, 101/A and so on, one number per account.
            Assert.True(Genera(amb, "U", amb.Modello("sollecito.dot", MODELLO), strOut, bCalcInt:=True, dPerc:=5, bIncr:=True, nProtProg:=100, strProt:="A"))

            ' Un file .doc (dal modello .dot), le lettere separate dal salto pagina, interessi e totali per conto
            Assert.Equal(amb.strDir & "solleciti.doc", strOut)
            ' Simple interest at 5% up to 2026-12-30 works out as follows. Rate 15 gives 1000 ×
            ' 0.05 × 60/365 = 8.22, rate 27 gives 300 × 0.05 × 30/365 = 1.23, and 1000 + 300 + 2
            ' charges + 9.45 = 1311.45. Bianchi's rate gives 80 × 0.05 × 45/365 = 0.49.
            Assert.Equal("N. 100/A Rossi spa" & vbLf & "15 " & I(1000) & " int 8.22" & vbLf & "27 " & I(300) & " int 1.23" & vbLf &
                         "Interessi 9.45 totale " & I(1311.45D) & vbLf & Chr(12) & vbLf &
                         "N. 101/A Bianchi srl" & vbLf & "31 " & I(80) & " int 0.49" & vbLf & "Interessi 0.49 totale " & I(80.49D) & vbLf, File.ReadAllText(strOut))
            ' Every printed rate went from reminder 0 to 1.
            Assert.Equal("1,1,1", Sollec(amb))
        End Using
    End Sub

    <Fact>
    Public Sub FileMultipliSoloSollecitoConProtocolloCostante()
        Using amb = Prepara()
            ' Rates 27 and 31 are put at the first reminder, and rate 15 stays at 0.
            amb.Sql("UPDATE scaden SET sc_sollec = 1 WHERE sc_numpar IN (27, 31)")
            Dim strOut As String = amb.strDir & "out\"
            ' bSolo with nSolo 1 keeps only rates whose counter equals 1. bProtCost prints "P-7"
            ' on every letter instead of the progressive 100.
            Assert.True(Genera(amb, "M", amb.Modello("sollecito.dot", MODELLO), strOut, bSolo:=True, nSolo:=1, bIncr:=True, bProtCost:=True, strProtCost:="P-7", nProtProg:=100))

            ' Un documento per conto con le sole rate al primo sollecito, che passano al secondo
            Dim strRossi As String = File.ReadAllText(NomeDoc(amb, "sollecito", 1001, ".doc"))
            ' Rate 15 is left out, so the letter starts with 27, and without bCalcInt the interest
            ' is 0.00.
            Assert.StartsWith("N. P-7 Rossi spa" & vbLf & "27 " & I(300) & " int 0.00" & vbLf, strRossi)
            Assert.Contains("N. P-7 Bianchi srl", File.ReadAllText(NomeDoc(amb, "sollecito", 1002, ".doc")))
            ' One document per account and nothing else in the folder.
            Assert.Equal(2, Directory.GetFiles(amb.strDir & "out").Length)
            ' Only the selected rates were incremented, from 1 to 2.
            Assert.Equal("0,2,2", Sollec(amb))

            ' dttPubblica elenca i documenti generati, con il loro conto
            Assert.Equal({"1001 " & NomeDoc(amb, "sollecito", 1001, ".doc"), "1002 " & NomeDoc(amb, "sollecito", 1002, ".doc")},
                         amb.oStwo.dttPubblica.Rows.Cast(Of DataRow).Select(Function(r) r("Conto").ToString & " " & r("File").ToString).ToArray)
            ' Generating in multiple-file mode also emits a message starting with PUBBLICA_:.
            Assert.Contains("PUBBLICA_:", amb.Messaggi())
        End Using
    End Sub

    <Fact>
    Public Sub PerTipoModelloUnModelloPerLinguaDaModsoll()
        Using amb = Prepara()
            ' Account 1003 (language 2) has no modsoll row, and account 1004 (language 3) maps to
            ' a template of another program. Neither has an e-mail.
            amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_codling) VALUES ('PROVA', 1003, 'Verdi', 'C', 2), ('PROVA', 1004, 'Neri', 'C', 3)")
            Rata(amb, 1003, 40, "2026-11-01", 10, 0)
            Rata(amb, 1004, 41, "2026-11-01", 10, 0)
            ' Rows are keyed by tipo modello 1, language and reminder number 0.
            amb.Sql("INSERT INTO modsoll (codditt, md_codtpmo, md_codling, md_sollec, md_nomefile) VALUES ('PROVA', 1, 0, 0, 'soll_it.dot'), ('PROVA', 1, 1, 0, 'soll_en.dot'), ('PROVA', 1, 3, 0, 'altro.dot')")
            amb.Modello("soll_it.dot", "#MODELLO=BNCGSTSC" & vbLf & "Gentile {sc_conto.an_descr1}")
            ' This template has no #MODELLO line and is still used, while altro.dot below is
            ' refused for declaring a different one.
            amb.Modello("soll_en.dot", "Dear {sc_conto.an_descr1}")
            amb.Modello("altro.dot", "#MODELLO=BNORCONF" & vbLf & "Ordine")
            Dim strOut As String = amb.strDir & "out\"
            ' base.dot is never created: only its folder is used to find the language templates
            ' and its name to name the documents.
            Assert.True(Genera(amb, "P", amb.strDir & "base.dot", strOut, nTipoModello:=1))

            ' Il modello del conto, per lingua, nella cartella del modello base; il documento prende il nome di questo
            Assert.Equal("Gentile Rossi spa" & vbLf, File.ReadAllText(NomeDoc(amb, "base", 1001, ".doc")))
            ' The documents are named after base, not after soll_it or soll_en.
            Assert.Equal("Dear Bianchi srl" & vbLf, File.ReadAllText(NomeDoc(amb, "base", 1002, ".doc")))
            ' Senza modello per la lingua 2, o con un modello di un altro programma, il conto non ha documento
            Assert.Equal(2, Directory.GetFiles(amb.strDir & "out").Length)
            ' The message reports the tipo modello, language and reminder number that were
            ' searched, each between pipes.
            Assert.Contains("Impossibile trovare il modello di Microsoft Word corrispondente ai seguenti dati:" & vbCrLf &
                            "Codice Tipo modello: |1|" & vbCrLf & "Codice Lingua: |2|" & vbCrLf & "Numero Sollecito: |0|", amb.Messaggi())
            Assert.Contains("Il modello di word selezionato (|" & amb.strDir & "altro.dot|) non può essere utilizzato con questo programma.", amb.Messaggi())
        End Using
    End Sub

    <Fact>
    Public Sub InvioEmailConConversioneInPdf()
        Using amb = Prepara()
            Dim strOut As String = amb.strDir & "out\"
            ' With bSend and bPdf each document is converted to .PDF and mailed to the account's
            ' an_email.
            Assert.True(Genera(amb, "M", amb.Modello("sollecito.dot", MODELLO), strOut, bSend:=True, bPdf:=True))

            ' Ogni documento convertito in PDF e inviato al suo conto come allegato di un messaggio nella cartella di prelievo
            Dim strPdf As String = NomeDoc(amb, "sollecito", 1001, ".PDF")
            Assert.StartsWith("%PDF", File.ReadAllText(strPdf))
            Assert.Equal("", strSendErrors)
            ' Messages are written as .eml files into the pickup folder, one per account.
            Dim strPosta() As String = Directory.GetFiles(amb.oApp.MailPickupDir, "*.eml").Select(Function(f) File.ReadAllText(f)).ToArray
            Assert.Equal(2, strPosta.Length)
            Dim strRossi As String = strPosta.Single(Function(s) s.Contains("rossi@prova.it"))
            Assert.Contains("Sollecito", strRossi)
            ' The attachment name is the .PDF document name.
            Assert.Contains("sollecito_1001_" & Date.Now.ToString("yyyyMMdd") & Ambiente.DITTA & ".PDF", strRossi)

            ' dttPubblica: il PDF inviato e il riferimento della partita della prima rata
            Dim dtr As DataRow = amb.oStwo.dttPubblica.Rows(0)
            Assert.Equal(strPdf, dtr("File"))
            ' The reference of the first row is 2026/15/1001, which is sc_annpar, sc_numpar and
            ' sc_conto of Rossi's first rate.
            Assert.Equal("2026/15/1001", dtr("xx_anno").ToString & "/" & dtr("xx_numero").ToString & "/" & dtr("xx_contr").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub ModelloOttPassaDaOpenoffice()
        Using amb = Prepara()
            Dim strOut As String = amb.strDir & "solleciti"
            ' The output name has no extension, and an .ott template gives an .odt file.
            Assert.True(Genera(amb, "U", amb.Modello("sollecito.ott", "#MODELLO=BNCGSTSC" & vbLf & "{sc_conto.an_descr1}"), strOut))

            ' Documento OpenOffice (.odt)
            Assert.Equal(amb.strDir & "solleciti.odt", strOut)
            Assert.StartsWith("Rossi spa" & vbLf, File.ReadAllText(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub ControlliPreliminariNellOrdine()
        Using amb = Prepara()
            Dim strModello As String = amb.Modello("sollecito.dot", MODELLO)
            ' Starting state in which every check below fails.
            Dim strTipo As String = "P", strMod As String = "", strOut As String = "", nTipoMod As Integer = 0, dPerc As Decimal = 0
            ' Ogni passo corregge l'errore segnalato dal precedente: fallisce il controllo successivo, senza toccare le rate
            Dim Passo = Sub(strAtteso As String)
                            amb.lstEventi.Clear()
                            ' bApplica makes a zero percentage the first error, ahead of the
                            ' template type "P" without a nTipoModello.
                            Assert.False(Genera(amb, strTipo, strMod, strOut, nTipoModello:=nTipoMod, dPerc:=dPerc, bApplica:=True, bIncr:=True))
                            Assert.Equal(strAtteso, amb.Messaggi())
                        End Sub
            Passo("Indicare la percentuale di interesse da applicare")
            dPerc = 5
            Passo("Indicare il codice tipo modello da utilizzare")
            strTipo = "U"
            Passo("Indicare il nome del modello di word da utilizzare")
            strMod = amb.strDir & "manca.dot"
            Passo("Modello di word inesistente o directory non raggiungibile")
            strMod = strModello
            Passo("Inserire il nome del file da creare")
            ' In single-file mode (U) the folder of the output file must exist.
            strOut = amb.strDir & "manca\solleciti.doc"
            Passo("Cartella per il nome del file da creare inesistente")
            strTipo = "M"
            ' In multiple-file mode (M) the output is a folder, checked for existence.
            strOut = amb.strDir & "manca\"
            Passo("Cartella per il nome del file da creare inesistente")
            ' An existing folder without a trailing backslash is still refused.
            strOut = amb.strDir & "out"
            Passo("Inserire la cartella per il nome del file da creare")
            ' None of the failed calls touched the counters, even with bIncr.
            Assert.Equal("0,0,0", Sollec(amb))

            strOut &= "\"
            ' Only the trailing backslash was added, and nTipoModello 0 is accepted for M.
            Assert.True(Genera(amb, strTipo, strMod, strOut, dPerc:=dPerc, bApplica:=True, bIncr:=True))
            Assert.Equal(2, Directory.GetFiles(strOut).Length)
        End Using
    End Sub

    <Fact>
    Public Sub ControlliVersioneWord()
        Using amb = Prepara()
            Dim strDot As String = amb.Modello("sollecito.dot", MODELLO)
            Dim strDotx As String = amb.Modello("sollecito.dotx", MODELLO)
            ' Returns the call's result and the raised messages as one string, for example "False
            ' ...".
            Dim Prova = Function(strModello As String, strNome As String) As String
                            amb.lstEventi.Clear()
                            Dim strOut As String = amb.strDir & strNome
                            Return Genera(amb, "U", strModello, strOut) & " " & amb.Messaggi()
                        End Function

            ' Prima di Word 2007 niente modelli .dotx né file .docx
            amb.oStwo.dWordVersion = 11
            ' With version 11 a .dotx template and a .docx output are each refused.
            Assert.Equal("False Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007", Prova(strDotx, "s.doc"))
            Assert.Equal("False Impossibile generare file docx se non si ha installato Microsoft Word 2007", Prova(strDot, "s.docx"))

            ' Da Word 2007 il modello e il file devono essere dello stesso formato
            amb.oStwo.dWordVersion = 12
            ' With version 12 the template and the output must match, dot with doc and dotx with
            ' docx.
            Assert.Equal("False Impossibile impostare un modello dotx e generare file doc", Prova(strDotx, "s.doc"))
            Assert.Equal("False Impossibile impostare un modello dot e generare file docx", Prova(strDot, "s.docx"))
            Assert.StartsWith("True", Prova(strDotx, "s.docx"))
            ' With nProtProg 0 and no suffix the protocol prints as 0.
            Assert.Contains("N. 0 Rossi spa", File.ReadAllText(amb.strDir & "s.docx"))
        End Using
    End Sub

    <Fact>
    Public Sub InteressiETotaliDareAvereEValuta()
        ' No rates from Prepara, so only the four rates below are printed.
        Using amb = Prepara(False)
            amb.Sql("INSERT INTO tabvalu (tb_codvalu, tb_desvalu, tb_ndec, tb_nomvalu) VALUES (1, 'Dollaro', 2, 'USD')")
            Rata(amb, 1001, 15, "2026-10-31", 1000, 2)
            Rata(amb, 1001, 16, "2026-11-30", 200, 0, "A")          ' in avere: importo e interessi col segno opposto
            Rata(amb, 1001, 17, "2027-01-15", 50, 0)                ' non ancora scaduta alla data di calcolo: niente interessi
            ' This rate is in currency 1, with 100 in currency and exchange rate 1.5.
            Rata(amb, 1002, 31, "2026-11-15", 80, 2, "D", 1, 100, 1.5D)
            Dim strOut As String = amb.strDir & "solleciti.doc"
            ' Rossi's rates work out as follows. Rate 16 gives −200 × 0.05 × 30/365 = −0.82, and
            ' 8.22 − 0.82 = 7.40. Rates total 1000 − 200 + 50 = 850, and adding 2 charges and 7.40
            ' gives 859.40. For Bianchi in currency, 100 × 0.05 × 45/365 = 0.616, charges are 2 ×
            ' 1.5 = 3.000, 100 + 3 = 103.000, and 103.616 in all, printed with three decimals.
            Assert.True(Genera(amb, "U", amb.Modello("sollecito.dot", "#MODELLO=BNCGSTSC" & vbLf & "{RIGHE}" & vbLf & "{sc_numpar} {sc_importoda} {xx_impint}" & vbLf & "{/RIGHE}" & vbLf &
                                                     "{xx_impinttot} {xx_totale} {xx_totalerate} {xx_impintins} | {xx_impintv} {xx_speinsv} {xx_impintinsv} {xx_totalev}"),
                               strOut, bCalcInt:=True, dPerc:=5))

            ' Interessi semplici al 5% sui giorni di ritardo; le spese in valuta al cambio della rata
            Assert.Equal("15 " & I(1000) & " 8.22" & vbLf & "16 " & I(-200) & " -0.82" & vbLf & "17 " & I(50) & " 0.00" & vbLf &
                         "7.40 " & I(859.4D) & " " & I(850) & " 50.00 | 0.000 0.000 0.000 0.000" & vbLf & Chr(12) & vbLf &
                         "31 " & I(80) & " 0.49" & vbLf & "0.49 " & I(82.49D) & " " & I(80) & " 82.00 | 0.616 3.000 103.000 103.616" & vbLf, File.ReadAllText(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub FormatiDeiCampiECampoSconosciuto()
        Using amb = Prepara(False)
            Rata(amb, 1001, 15, "2026-10-31", 1234.5D, 0)
            ' sc_impval prints with three decimals. Payment type 2 prints as "R.B. o RIBA".
            ' '12345#X' splits at # into the account number, zero-padded to twelve digits, and X
            ' as xx_cin.
            amb.Sql("UPDATE scaden SET sc_impval = 1234.5, sc_tippaga = 2, sc_numcc = '12345#X'")
            Dim strOut As String = amb.strDir & "solleciti.doc"
            ' {xx_percint} is the percentage passed in (5.00), and {xx_datsta} and {xx_datacalc}
            ' are the two fixed dates. A field the row lacks is written as "[campo '…'
            ' sconosciuto]" with its full name.
            Assert.True(Genera(amb, "U", amb.Modello("sollecito.dot", "{sc_importoda}|{sc_impval}|{sc_datsca}|{xx_destippaga}|{sc_numcc}|{xx_cin}|{tabbanc.tb_iban}|" &
                                                     "{xx_percint}|{xx_datsta}|{xx_datacalc}|{pippo}|{sc_conto.an_descr2}"), strOut, dPerc:=5))

            ' Il campo che manca alla riga va nel testo con il suo nome intero
            Assert.Equal(I(1234.5D) & "|" & Format(1234.5D, "#,##0.000") & "|" & #10/31/2026#.ToShortDateString & "|R.B. o RIBA|000000012345|X|IT99|" & I(5) & "|" &
                         #12/15/2026#.ToShortDateString & "|" & #12/30/2026#.ToShortDateString & "|[campo 'pippo' sconosciuto]|[campo 'sc_conto.an_descr2' sconosciuto]" & vbLf,
                         File.ReadAllText(strOut))
        End Using
    End Sub

End Class
