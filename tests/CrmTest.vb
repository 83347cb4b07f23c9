' BN__LSEL (lettere alla lista di selezione con opportunita' e attivita' CRM) e BNCRSTAM (stampe CRM)
Public Class CrmTest

    Private strErr As String = ""

    ' Clienti 1001 (usa l'e-mail) e 1002, i loro lead 11 e 12, i tipi contatto 5 (e-mail, "E") e 6 (lettera, "F");
    ' oCleComm: la CLELBMENU che il chiamante crea e passa
    Private Function Prepara(ByVal strPrg As String) As Ambiente
        Dim amb As New Ambiente(strPrg)
        amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_usaem) VALUES ('PROVA', 1001, 'Rossi spa', 'C', 'S'), ('PROVA', 1002, 'Bianchi srl', 'C', 'N')")
        amb.Sql("INSERT INTO leads (codditt, le_codlead, le_descr1, le_contatt, le_usaem, le_email, le_conto) VALUES " &
                "('PROVA', 11, 'Rossi spa', 'Mario Rossi', 'S', 'mario@rossi.it', 1001), ('PROVA', 12, 'Bianchi srl', 'Anna Bianchi', 'N', '', 1002)")
        amb.Sql("INSERT INTO tabtaco (codditt, tb_codtaco, tb_destaco, tb_tipolc) VALUES ('PROVA', 5, 'E-mail', 'E'), ('PROVA', 6, 'Lettera', 'F')")
        Dim oComm As New CLELBMENU
        Assert.True(oComm.Init(amb.oApp, Nothing, False, "", ""))
        amb.oStwo.oCleComm = oComm
        Return amb
    End Function

    ' La chiamata di BN__LSEL: opportunita' "Fiera 2027" (art. ART1, incaricato 7, periodo 1, tipo 2, campagna 3),
    ' attivita' "Richiamare" (tipo 4, 10/01/2027 alle 9.5, incaricato 8), ruolo COMM
    Private Function Lsel(ByVal amb As Ambiente, ByVal strTipo As String, ByVal strModello As String, ByRef strOut As String, ByVal strTipocl As String,
                          ByVal bOpp As Boolean, ByVal bCract As Boolean, ByVal bScrivi As Boolean, Optional ByVal strSendTipo As String = " ",
                          Optional ByVal bRuolo As Boolean = False) As Boolean
        Return amb.oStwo.GeneraFileBn__lsel(strTipo, strModello, strOut, False, "2026-12-15", False, strSendTipo, "", False, False, strErr, bOpp, bCract, strTipocl,
                                            bRuolo, False, "Fiera 2027", "ART1", "7", 1, 2, 3, "Richiamare", 4, "2027-01-10", 9.5D, "8", 0, 0, bScrivi, "COMM", False, 0)
    End Function

    ' Le righe della SELECT: campi separati da " ", righe da "|"
    Friend Shared Function Righe(ByVal amb As Ambiente, ByVal strSQL As String) As String
        Return String.Join("|", amb.Tabella(strSQL).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(o) o.ToString))))
    End Function

    ' I messaggi e-mail depositati nella cartella di prelievo
    Friend Shared Function Posta(ByVal amb As Ambiente) As String()
        Return Directory.GetFiles(amb.oApp.MailPickupDir, "*.eml").Select(Function(f) File.ReadAllText(f)).ToArray
    End Function

    ' Ogni caso {tipo file, modello, file da creare, versione di Word, messaggio} ferma il job con il solo suo messaggio
    Friend Shared Sub VerificaControlli(ByVal amb As Ambiente, ByVal fnJob As Func(Of String, String, String, Boolean), ByVal strCasi As IEnumerable(Of String()))
        For Each strCaso As String() In strCasi
            amb.lstEventi.Clear()
            amb.oStwo.dWordVersion = CDec(strCaso(3))
            Assert.False(fnJob(strCaso(0), strCaso(1), strCaso(2)), strCaso(4))
            Assert.Equal(strCaso(4), amb.Messaggi())
        Next
    End Sub

    ' I controlli comuni dei TestPreElabora*, nel loro ordine; ogni caso viola anche un controllo successivo, che non scatta
    Friend Shared Function CasiComuni(ByVal amb As Ambiente, ByVal strFine As String) As List(Of String())
        Dim strDot As String = amb.Modello("m.dot", "x"), strDotx As String = amb.Modello("m.dotx", "x"), strNo As String = amb.strDir & "manca\"
        Return New List(Of String()) From {
            {New String() {"U", " ", "", "16", "Indicare il nome del modello di word da utilizzare"}},
            {New String() {"U", strNo & "m.dot", "", "16", "Modello di word inesistente o directory non raggiungibile"}},
            {New String() {"U", strDot, "", "11", "Inserire il nome del file da creare"}},
            {New String() {"U", strDot, strNo & "a.docx", "16", "Cartella per il nome del file da creare inesistente"}},
            {New String() {"M", strDot, strNo, "16", "Cartella per il nome del file da creare inesistente"}},
            {New String() {"M", strDotx, amb.strDir & "out", "11", "Inserire la cartella per il nome del file da creare"}},
            {New String() {"U", strDotx, amb.strDir & "a.docx", "11", "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007"}},
            {New String() {"U", strDot, amb.strDir & "a.docx", "11", "Impossibile generare file docx se non si ha installato Microsoft Word 2007"}},
            {New String() {"U", strDotx, amb.strDir & "a.doc", "16", "Impossibile impostare un modello dotx e generare file doc"}},
            {New String() {"U", strDot, amb.strDir & "a.docx", "16", "Impossibile impostare un modello dot e generare file docx"}}}.
            Select(Function(c) New String() {c(0), c(1), c(2), c(3), c(4) & strFine}).ToList
    End Function

    <Fact>
    Public Sub Bn__lselLettereAiClientiConOpportunitaEAttivita()
        Using amb = Prepara("BN__LSEL")
            amb.oStwo.strQuery = "SELECT an_conto, an_descr1, an_usaem FROM anagra WHERE codditt = 'PROVA'"
            Dim strOut As String = amb.strDir & "out\"
            Assert.True(Lsel(amb, "M", amb.Modello("lettera.dot", "Spett.le {an_descr1}" & vbLf & "cliente {an_conto}"), strOut, "C", True, True, True))

            ' Una lettera per cliente, registrata come allegato del cliente e del suo lead
            Dim strDoc As String = amb.strDir & "out\lettera_1001.doc"
            Assert.Equal("Spett.le Rossi spa" & vbLf & "cliente 1001" & vbLf, File.ReadAllText(strDoc))
            Assert.Contains("Spett.le Bianchi srl", File.ReadAllText(amb.strDir & "out\lettera_1002.doc"))
            Assert.Equal("BS--LSEL C 1001 11 " & strDoc & "|BS--LSEL C 1002 12 " & amb.strDir & "out\lettera_1002.doc",
                         Righe(amb, "SELECT al_nomprog, al_tipocod, al_conto, al_codlead, al_file FROM allole ORDER BY al_progr"))

            ' Opportunita' numerate con C9; per riga l'attivita' prevista (D) e quella eseguita (E), numerate con C7,
            ' del tipo contatto dell'invio del cliente (an_usaem S: e-mail 5, altrimenti lettera 6)
            Assert.Equal("1 11 Fiera 2027 ART1 7 1 2 3|2 12 Fiera 2027 ART1 7 1 2 3",
                         Righe(amb, "SELECT op_codoppo, op_codlead, op_oggetto, op_codart, op_opinc, op_codperv, op_codtopp, op_codcamp FROM opportun ORDER BY op_codoppo"))
            Assert.Equal("1 11 1 4 Richiamare Mario Rossi 8 D|2 11 1 5   8 E|3 12 2 4 Richiamare Anna Bianchi 8 D|4 12 2 6   8 E",
                         Righe(amb, "SELECT ca_codcract, ca_codlead, ca_codoppo, ca_codtaco, ca_oggetto, ca_persona, ca_opincpr, ca_status FROM cract ORDER BY ca_codcract"))
            Assert.Equal("C7 4|C9 2", Righe(amb, "SELECT tb_numtipo, tb_numprog FROM tabnuma ORDER BY tb_numtipo"))

            ' I documenti da pubblicare e l'evento che lo chiede
            Assert.Equal(2, amb.oStwo.dttPubblica.Rows.Count)
            Assert.Equal("PUBBLICA_:", amb.Messaggi())
        End Using
    End Sub

    <Fact>
    Public Sub Bn__lselLeadRuoloTipoInvioEOpzioniSpente()
        Using amb = Prepara("BN__LSEL")
            amb.Sql("INSERT INTO organig (codditt, og_conto, og_progr, og_descont, og_codlead, og_ruolo) VALUES ('PROVA', 0, 1, 'Luca Verdi', 11, 'COMM')")
            amb.oStwo.strQuery = "SELECT le_codlead, le_descr1, le_usaem FROM leads WHERE codditt = 'PROVA'"
            Dim strModello As String = amb.Modello("lettera.dot", "Spett.le {le_descr1}")
            Dim strOut As String = amb.strDir & "lettere"

            ' Lead: il lead dalla riga, il conto dal lead (allegato "R"); con il ruolo la persona e' il referente del ruolo;
            ' l'invio forzato a "S" fa e-mail (tipo 5) anche per il lead 12; senza opportunita' le attivita' non ne hanno
            Assert.True(Lsel(amb, "U", strModello, strOut, "L", False, True, True, "S", True))
            Assert.Equal(amb.strDir & "lettere.doc", strOut)
            Assert.Equal("Spett.le Rossi spa" & vbLf & Chr(12) & vbLf & "Spett.le Bianchi srl" & vbLf, File.ReadAllText(strOut))
            Assert.Equal("BS--LSEL R 1001 11 " & strOut & "|BS--LSEL R 1002 12 " & strOut,
                         Righe(amb, "SELECT al_nomprog, al_tipocod, al_conto, al_codlead, al_file FROM allole ORDER BY al_progr"))
            Assert.Equal("1 11 0 4 Luca Verdi D|2 11 0 5  E|3 12 0 4  D|4 12 0 5  E",
                         Righe(amb, "SELECT ca_codcract, ca_codlead, ca_codoppo, ca_codtaco, ca_persona, ca_status FROM cract ORDER BY ca_codcract"))
            Assert.Equal("", Righe(amb, "SELECT * FROM opportun"))
            Assert.Equal("C7 4", Righe(amb, "SELECT tb_numtipo, tb_numprog FROM tabnuma"))

            ' Tipo contatto senza riga in tabtaco: 0
            amb.Sql("DELETE FROM tabtaco")
            Assert.True(Lsel(amb, "U", strModello, strOut, "L", False, False, True, "S"))
            Assert.Equal("5 11 0 0 E|6 12 0 0 E", Righe(amb, "SELECT ca_codcract, ca_codlead, ca_codoppo, ca_codtaco, ca_status FROM cract WHERE ca_codcract > 4 ORDER BY ca_codcract"))

            ' Le tre opzioni CRM spente: le lettere e gli allegati ci sono, nessuna attivita' e nessun numero
            Assert.True(Lsel(amb, "U", strModello, strOut, "L", False, False, False))
            Assert.Equal(6, amb.Tabella("SELECT * FROM allole").Rows.Count)
            Assert.Equal(6, amb.Tabella("SELECT * FROM cract").Rows.Count)
            Assert.Equal("C7 6", Righe(amb, "SELECT tb_numtipo, tb_numprog FROM tabnuma"))
        End Using
    End Sub

    <Fact>
    Public Sub BncrstamStampaCrmInviataInPdfDallaPec()
        Using amb = Prepara("BNCRSTAM")
            amb.Sql("INSERT INTO opportun (codditt, op_codoppo, op_codlead, op_oggetto) VALUES ('PROVA', 50, 11, 'Fiera 2026')")
            amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1, an_usaem) VALUES ('PROVA', 11, 'Conto 11', 'N')")   ' non il lead 11
            amb.oStwo.strQuery = "SELECT le_codlead, le_descr1, le_contatt, le_usaem FROM leads WHERE codditt = 'PROVA'"
            amb.oStwo.strOp_Oggetto = "Fiera 2026"              ' nTipoQuery 0: solo i lead con un'opportunita' di quell'oggetto
            amb.oStwo.bUsaPec = True
            amb.oStwo.strPec = "pec@prova.it"
            Dim strOut As String = "stampe"
            Assert.True(amb.oStwo.GeneraFileBncrstam("U", amb.Modello("stampa.dot", "Gentile {le_contatt}"), strOut, False, "2026-12-15", True, " ", "Invito", False, False, strErr,
                                                     True, True, "L", False, False, "Fiera 2027", "ART1", "7", 1, 2, 3, "Richiamare", 4, "2027-01-10", 9.5D, "8", 0, 0, True, "", False, 0, True))

            ' Il nome relativo va nella cartella di Office; il documento del solo lead 11, allegato del lead e del suo conto
            Assert.Equal(amb.oApp.OfficeDir & "\stampe.doc", strOut)
            Assert.Equal("Gentile Mario Rossi" & vbLf, File.ReadAllText(strOut))
            Assert.Equal("BSCRSTAM R 1001 11 " & strOut, Righe(amb, "SELECT al_nomprog, al_tipocod, al_conto, al_codlead, al_file FROM allole"))
            ' "M": lead e persona dalla riga; l'invio col tipo del lead (e-mail) fa l'attivita' eseguita di tipo e-mail
            Assert.Equal("1 11 Fiera 2027|50 11 Fiera 2026", Righe(amb, "SELECT op_codoppo, op_codlead, op_oggetto FROM opportun ORDER BY op_codoppo"))
            Assert.Equal("1 11 1 4 Mario Rossi D|2 11 1 5  E", Righe(amb, "SELECT ca_codcract, ca_codlead, ca_codoppo, ca_codtaco, ca_persona, ca_status FROM cract ORDER BY ca_codcract"))

            ' Convertito in PDF (il lead riceve per e-mail) e inviato all'e-mail del lead dalla PEC; poi l'utente torna quello di prima
            Assert.Equal("", strErr)
            Assert.True(File.Exists(amb.oApp.OfficeDir & "\stampe.PDF"))
            Dim strMail As String = Posta(amb).Single
            Assert.Contains("mario@rossi.it", strMail)
            Assert.Contains("pec@prova.it", strMail)
            Assert.Contains("Invito", strMail)
            Assert.Contains("stampe.PDF", strMail)
            Assert.Equal("operatore@prova.it", amb.oApp.User.Nome)
            Assert.Equal("SEND_____: Inizio invio documenti" & vbLf & "PUBBLICA_:", amb.Messaggi())

            ' Il punto nel nome della cartella non e' l'estensione del file
            Directory.CreateDirectory(amb.strDir & "v1.0")
            strOut = amb.strDir & "v1.0\stampe"
            Assert.True(amb.oStwo.GeneraFileBncrstam("U", amb.strDir & "stampa.dot", strOut, False, "2026-12-15", False, " ", "", False, False, strErr, False, False, "L", False, False,
                                                     "", "", "", 0, 0, 0, "", 0, "", 0D, "", 0, 0, False, "", False, 0, False))
            Assert.Equal(amb.strDir & "v1.0\stampe.doc", strOut)
            Assert.True(File.Exists(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub TestPreElaboraBn__lselControlliInOrdine()
        Using amb = Prepara("BN__LSEL")
            VerificaControlli(amb, Function(t, m, o) Lsel(amb, t, m, o, "C", True, True, True), CasiComuni(amb, ""))
            Assert.Equal(0, amb.Tabella("SELECT * FROM tabnuma").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TestPreElaboraBncrstamControlliInOrdine()
        Using amb = Prepara("BNCRSTAM")
            VerificaControlli(amb, Function(t, m, o) amb.oStwo.GeneraFileBncrstam(t, m, o, False, "2026-12-15", False, " ", "", False, False, strErr, True, True, "L", False, False,
                                                                                  "", "", "", 0, 0, 0, "", 0, "", 0D, "", 0, 0, True, "", False, 0), CasiComuni(amb, ""))
            Assert.Equal(0, amb.Tabella("SELECT * FROM tabnuma").Rows.Count)
        End Using
    End Sub

End Class
