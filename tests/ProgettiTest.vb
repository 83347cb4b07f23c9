' Project management: BNPMPROG (documenti delle commesse, protocollo GetNumProt/AggNumProt), BNPMGCOM (stampa del
' preventivo di commessa) e BNPMDOTA (documenti dei task inviati ai referenti)
Public Class ProgettiTest

    Private strErr As String = ""

    ' Il cliente 1001 con la commessa 7; nel preventivo (istanza 1) e nei task (istanza 2) delle tabelle di lavoro
    Private Function Prepara(ByVal strPrg As String) As Ambiente
        Dim amb As New Ambiente(strPrg)
        amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo) VALUES ('PROVA', 1001, 'Rossi spa', 'C')")
        amb.Sql("INSERT INTO commess (codditt, co_comme, co_descr1, co_conto, co_tipocomm, co_stato) VALUES ('PROVA', 7, 'Capannone', 1001, 'A', 1)")
        amb.Sql("INSERT INTO ttprevent (instid, codditt, pre_comme, pre_prevnum, pre_prevrev, pre_varid, pre_descr, pre_totale) VALUES (1, 'PROVA', 7, 3, 0, 0, 'Preventivo', 1500)")
        With amb.oStwo
            .lComm = 7 : .lPrev = 3 : .lInstidTTprevent = 1 : .lInstidTTTasks = 2
        End With
        Return amb
    End Function

    Private Sub Task(ByVal amb As Ambiente, ByVal nInstid As Integer, ByVal lTask As Integer, ByVal strDescr As String, ByVal strGrup As String, ByVal strFlevas As String,
                     ByVal strTipo As String, ByVal nPosiz As Integer, ByVal dValore As Decimal)
        amb.Sql("INSERT INTO tttasks (instid, codditt, tsk_comme, tsk_taskid, tsk_descr, tsk_prevgrup, tsk_flevas, tsk_rilasciato, tsk_tipotask, tsk_posiz0, tsk_valore)" &
                " VALUES (@p0, 'PROVA', 7, @p1, @p2, @p3, @p4, 'S', @p5, @p6, @p7)", nInstid, lTask, strDescr, strGrup, strFlevas, strTipo, nPosiz, dValore)
    End Sub

    Private Function Prog(ByVal amb As Ambiente, ByVal strTipo As String, ByVal strModello As String, ByRef strOut As String, ByVal lNumero As Integer) As Boolean
        ' Cliente 1001, tipo commessa A, solo lo stato 1
        Return amb.oStwo.GeneraFileBnpmprog(strTipo, strModello, strOut, False, "2026-12-15", 0, 0, 1001, "A", False, True, False, False, False,
                                            "", False, False, False, False, False, False, 2026, lNumero, "A", "2026-12-15")
    End Function

    Private Function Gcom(ByVal amb As Ambiente, ByVal strDot As String, ByVal strDoc As String, ByVal bStampa As Boolean) As Boolean
        ' Task non evasi e rilasciati, solo dei tipi 1 e 2; protocollo 2026/A/4
        Return amb.oStwo.GeneraFileBnpmgcom("NON EVASI", "RILASCIATO", True, True, False, False, False, False, False, False, False, False, False, False, False,
                                            strDot, strDoc, False, bStampa, #12/15/2026#, True, 2026, 4, "A")
    End Function

    Private Function Dota(ByVal amb As Ambiente, ByVal strMod As String, ByVal strDoc As String) As Boolean
        amb.oStwo.strMod = strMod
        amb.oStwo.strDoc = strDoc
        Return amb.oStwo.GeneraFileBnpmdota(False, False, False, #12/15/2026#, strErr)
    End Function

    <Fact>
    Public Sub BnpmprogDocumentoProtocollato()
        Using amb = Prepara("BNPMPROG")
            amb.Sql("INSERT INTO commess (codditt, co_comme, co_descr1, co_conto, co_tipocomm, co_stato) VALUES ('PROVA', 8, 'Uffici', 1001, 'A', 2), ('PROVA', 9, 'Magazzino', 1001, 'B', 1)")

            ' Il protocollo (numerazione PD per serie e anno): il prossimo numero, poi registrato in tabnuma
            Dim strMsg As String = ""
            Assert.Equal(1, amb.oStwo.GetNumProt("A", 2026))
            Assert.Equal(1, amb.oStwo.AggNumProt("A", 2026, 1, strMsg))
            Assert.Equal("PD A 2026 1", CrmTest.Righe(amb, "SELECT tb_numtipo, tb_numserie, tb_numcodl, tb_numprog FROM tabnuma"))
            Assert.Equal(2, amb.oStwo.GetNumProt("A", 2026))

            ' Solo le commesse del cliente, del tipo e dello stato scelti, con codice documento e protocollo
            amb.oStwo.strQuery = "SELECT commess.*, an_descr1 FROM commess LEFT JOIN anagra ON anagra.codditt = commess.codditt AND an_conto = co_conto"
            amb.oStwo.stredCodprog = "OFF"
            Dim strOut As String = amb.strDir & "commesse.txt"
            Assert.True(Prog(amb, "U", amb.Modello("commesse.dot", "Prot. {xx_anno}/{xx_serie}/{xx_numero} doc {tb_codprog}" & vbLf &
                                                   "{RIGHE}" & vbLf & "{co_comme} {co_descr1} {an_descr1}" & vbLf & "{/RIGHE}"), strOut, 1))
            Assert.Equal(amb.strDir & "commesse.doc", strOut)
            Assert.Equal("Prot. 2026/A/1 doc OFF" & vbLf & "7 Capannone Rossi spa" & vbLf, File.ReadAllText(strOut))

            ' "M": il file unico nella cartella, con il nome del modello
            Dim strCartella As String = amb.strDir & "out\"
            Assert.True(Prog(amb, "M", amb.strDir & "commesse.dot", strCartella, 2))
            Assert.Equal("Prot. 2026/A/2 doc OFF" & vbLf & "7 Capannone Rossi spa" & vbLf, File.ReadAllText(strCartella & "commesse.doc"))

            ' Il punto nel nome della cartella non e' l'estensione del file
            Directory.CreateDirectory(amb.strDir & "v1.0")
            strOut = amb.strDir & "v1.0\commesse"
            Assert.True(Prog(amb, "U", amb.strDir & "commesse.dot", strOut, 3))
            Assert.Equal(amb.strDir & "v1.0\commesse.doc", strOut)
            Assert.True(File.Exists(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub BnpmgcomPreventivoStampato()
        Using amb = Prepara("BNPMGCOM")
            Task(amb, 2, 1, "Scavo", "A", "C", "1", 2, 1000)
            Task(amb, 2, 2, "Progetto", "A", "C", "2", 1, 500)
            Task(amb, 2, 3, "Gruppo", "F", "C", "1", 3, 0)          ' gruppo F: mai
            Task(amb, 2, 4, "Collaudo", "A", "S", "1", 4, 0)        ' evaso
            Task(amb, 2, 5, "Opzione", "A", "C", "3", 5, 0)         ' tipo 3 escluso
            Task(amb, 9, 6, "Altra istanza", "A", "C", "1", 0, 0)
            Directory.CreateDirectory(amb.oApp.PrinterDir)

            Assert.True(Gcom(amb, amb.Modello("prev.dot", "{co_conto.an_descr1} preventivo {pre_prevnum} prot. {xx_numero}/{xx_serie}" & vbLf &
                                               "{RIGHE}" & vbLf & "{tsk_descr} {tsk_valore}" & vbLf & "{/RIGHE}" & vbLf & "Totale {pre_totale}"), amb.strDir & "prev", True))
            ' I task nell'ordine delle posizioni, importi nel formato degli importi; il documento va anche in stampa
            Dim strF As String = amb.oApp.FormatImporti
            Assert.Equal("Rossi spa preventivo 3 prot. 4/A" & vbLf & "Progetto " & 500D.ToString(strF) & vbLf & "Scavo " & 1000D.ToString(strF) & vbLf &
                         "Totale " & 1500D.ToString(strF) & vbLf, File.ReadAllText(amb.strDir & "prev.doc"))
            Assert.True(File.Exists(amb.oApp.PrinterDir & "\prev.doc"))

            ' Nessun task che passi i filtri
            amb.oStwo.lInstidTTTasks = 5
            Assert.False(Gcom(amb, amb.strDir & "prev.dot", amb.strDir & "vuoto", False))
            Assert.Equal("Nessuna riga da stampare per il preventivo selezionato.", amb.Messaggi())
        End Using
    End Sub

    <Fact>
    Public Sub BnpmdotaDocumentoDelTaskInviatoAiReferenti()
        Using amb = Prepara("BNPMDOTA")
            Task(amb, 2, 1, "Scavo", "A", "C", "1", 1, 0)
            ' Destinatari: 1 per e-mail, 2 per fax, 3 escluso ("A")
            amb.Sql("INSERT INTO ttdocumtas (instid, codditt, doc_comme, doc_taskid, doc_progr, doc_oggetto, doc_coddest1, doc_usaem1, doc_coddest2, doc_usaem2," &
                    " doc_coddest3, doc_usaem3, doc_codcc1, doc_codcc2, doc_codcc3, doc_codcc4) VALUES (3, 'PROVA', 7, 1, 1, 'Verbale di consegna', 1, 'S', 2, 'F', 3, 'A', 0, 0, 0, 0)")
            amb.Sql("INSERT INTO organig (codditt, og_conto, og_progr, og_descont, og_email, og_fax) VALUES ('PROVA', 1001, 1, 'Mario Rossi', 'mario@rossi.it', '')," &
                    " ('PROVA', 1001, 2, 'Ufficio', '', '011555'), ('PROVA', 1001, 3, 'Archivio', 'arch@rossi.it', '')")
            amb.Sql("INSERT INTO ttvaltask (instid, codditt, vt_comme, vt_taskid, vt_progr, vt_campo1) VALUES (4, 'PROVA', 7, 1, 1, 'Via Roma 1')")
            With amb.oStwo
                .lTask = 1 : .lProgr = 1 : .lInstidTTDocumtas = 3 : .lInstidTTValtask = 4 : .lInstidTTCampispw = 5
            End With

            Assert.True(Dota(amb, amb.Modello("verbale.dot", "{co_conto.an_descr1}: consegna in {csp_campo1} a {doc_coddest1.og_email}"), amb.strDir & "verbale"))

            ' I valori dei campi del task copiati in ttcampispw e stampati nel documento
            Assert.Equal("5 7 1 1 Via Roma 1", CrmTest.Righe(amb, "SELECT instid, csp_comme, csp_taskid, csp_progr, csp_campo1 FROM ttcampispw"))
            Assert.Equal(amb.strDir & "verbale.doc", amb.oStwo.strDoc)
            Assert.Equal("Rossi spa: consegna in Via Roma 1 a mario@rossi.it" & vbLf, File.ReadAllText(amb.oStwo.strDoc))

            ' Inviato per e-mail al destinatario 1 (oggetto del documento) e per fax al 2
            Assert.Equal("", strErr)
            Dim strMail As String = CrmTest.Posta(amb).Single
            Assert.Contains("mario@rossi.it", strMail)
            Assert.Contains("Verbale di consegna", strMail)
            Assert.True(File.Exists(amb.oApp.FaxDir & "\011555\verbale.doc"))
        End Using
    End Sub

    <Fact>
    Public Sub TestPreElaboraBnpmprogControlliInOrdine()
        Using amb = Prepara("BNPMPROG")
            amb.oStwo.strQuery = "SELECT * FROM commess WHERE co_comme = 0"
            Dim strCasi As List(Of String()) = CrmTest.CasiComuni(amb, "")
            ' "P" non chiede il modello: il job arriva all'estrazione
            strCasi.Insert(0, New String() {"P", " ", "", "16", "Nessun documento da stampare"})
            CrmTest.VerificaControlli(amb, Function(t, m, o) Prog(amb, t, m, o, 1), strCasi)
        End Using
    End Sub

    <Fact>
    Public Sub TestPreElaboraBnpmgcomControlliInOrdine()
        Using amb = Prepara("BNPMGCOM")
            ' Il job controlla sempre come "U"
            CrmTest.VerificaControlli(amb, Function(t, m, o) Gcom(amb, m, o, False), CrmTest.CasiComuni(amb, ".").Where(Function(c) c(0) = "U"))
        End Using
    End Sub

    <Fact>
    Public Sub TestPreElaboraBnpmdotaControlliInOrdine()
        Using amb = Prepara("BNPMDOTA")
            ' Solo i controlli sulla versione di Word (gli ultimi quattro comuni)
            CrmTest.VerificaControlli(amb, Function(t, m, o) Dota(amb, m, o), CrmTest.CasiComuni(amb, ".").Skip(6))
            Assert.Equal(0, amb.Tabella("SELECT * FROM ttcampispw").Rows.Count)
        End Using
    End Sub

End Class
