' Avvio di CLE__STWO (Init, PrgParent / LeggiNomeProgr, eventi), dati della ditta e controlli dei codici,
' percorsi dei documenti, e-mail dell'operatore, conto del lead, nome del file; gli errori di questi membri.
Public Class AvvioTest

    ' Programma chiamante, tipologia data da PrgParent e nome ritornato da LeggiNomeProgr
    Private Const PROGRAMMI As String = "BNCGSTSC S BSCGSTSC,BNMGLSAR A BSMGLSAR,BN__LSEL C BS--LSEL,BNORCONF O BSORCONF," &
        "BNORGSOR R BSORGSOR,BNORSCHO H BSORSCHO,BNMGSTLI L BSMGSTLI,BNCRSTAM M BSCRSTAM,BNCRGSOF G BSCRGSOF,BNCVGESC @ BNCVGESC," &
        "BNCSGSCO W BNCSGSCO,BNPMPROG P BNPMPROG,BNPABOLL 1 BNPABOLL,BNPASTSS 2 BNPASTSS,BNPMGCOM 3 BNPMGCOM,BNPMDOTA 4 BNPMDOTA"

    <Fact>
    Public Sub Avvio_ProgrammaChiamanteEdEventoApriWmai()
        Using amb As New Ambiente("BNCVGESC")
            Dim oStwo As CLE__STWO = amb.oStwo
            Assert.Equal("@", oStwo.strTipork)
            Assert.Equal("BNCVGESC", oStwo.LeggiNomeProgr)
            ' Init ha aperto anche il data layer comune sul database della ditta
            Assert.Equal("Prova srl", oStwo.oCldComm.ApriTabella("SELECT tb_azrags FROM tabanaz").Rows(0)(0))
            For Each strProg As String In PROGRAMMI.Split(","c)
                oStwo.PrgParent = strProg.Substring(0, 8)
                Assert.Equal(strProg, oStwo.PrgParent & " " & oStwo.strTipork & " " & oStwo.LeggiNomeProgr)
            Next
            ' Programma sconosciuto: eccezione; il nome resta, la tipologia e' quella di prima
            Dim ex As NTSException = Assert.Throws(Of NTSException)(Sub() oStwo.PrgParent = "BNXXXXXX")
            Assert.Contains("'BNXXXXXX'", ex.Message)
            Assert.Equal("BNXXXXXX", oStwo.PrgParent)
            Assert.Equal("BNPMDOTA", oStwo.LeggiNomeProgr)

            ' Le e-mail da aprire nel client di posta: dttWmai prende la tabella EMAILS di oSend e
            ' l'evento (anche come secondo comando, con testo dopo i due punti) passa al chiamante
            oStwo.oSend = New CLE__SEND
            Assert.True(oStwo.oSend.Init(amb.oApp))
            oStwo.oSend.dsWmai.Tables("EMAILS").Rows.Add(1001, "operatore@prova.it", "rossi@prova.it", "Offerta", "", "offerta.pdf", False)
            Dim e As New NTSEventArgs("SEND_____:|APRIWMAI_:1", "E-mail da inviare: 1")
            oStwo.GestisciEventiEntity(oStwo.oSend, e)
            Assert.Same(oStwo.oSend.dsWmai.Tables("EMAILS"), oStwo.dttWmai)
            Assert.Equal("rossi@prova.it", oStwo.dttWmai.Rows(0)("Destinatario"))
            Assert.Same(e, amb.lstEventi.Single)
        End Using
    End Sub

    <Fact>
    Public Sub Codici_NotiDannoLaDescrizione_VuotiLaCancellano()
        Using amb As New Ambiente("BN__LSEL")
            Codici(amb)
            Assert.Equal({"True|Sollecito|?", "True|Rossi spa|?", "True|Direzione|?", "True|Vite|?", "True|Mario Bianchi|?",
                          "True|Nuovo cliente|?", "True|Fiera|?", "True|Primavera|?", "True|Telefonata|?", "True|Mario Bianchi|?"},
                         Controlla(amb.oStwo, "edTipmodel", 1, "edConto", 1001, "edCodruolo", "DIR", "edOp_Codart", "A1", "edOp_Opinc", "5",
                                   "edOp_Codtopp", 2, "edOp_Codperv", 3, "edOp_Codcamp", 4, "edCa_Codtaco", 6, "edCa_Opincpr", "5"))
            ' Codice vuoto (999 per il tipo modello): accettato senza ricerca, descrizione vuota
            Assert.All(Controlla(amb.oStwo, "edTipmodel", 0, "edTipmodel", 999, "edConto", 0, "edCodruolo", "0", "edOp_Codart", "",
                                 "edOp_Opinc", "0", "edOp_Codtopp", 0, "edOp_Codperv", 0, "edOp_Codcamp", 0, "edCa_Codtaco", 0, "edCa_Opincpr", "0"),
                       Sub(strEsito) Assert.Equal("True||?", strEsito))
            Assert.Empty(amb.lstEventi)
        End Using
    End Sub

    <Fact>
    Public Sub Codici_SconosciutiDannoIlTestoDiErrore()
        Using amb As New Ambiente("BN__LSEL")
            Codici(amb)
            Assert.Equal({"False||Codice tipo modello non corretto", "False|?|Cliente/Fornitore inesistente.",
                          "False|?|Il conto non può far parte dei sottoconti.", "False|?|Codice ruolo aziendale inesistente.",
                          "False|?|Codice ruolo aziendale inesistente.", "False|?|Codice articolo inesistente.",
                          "False|?|Codice operatore incaricato inesistente.", "False|?|Codice tipo opportunità inesistente.",
                          "False|?|Codice modalità di acquisizione inesistente.", "False|?|Codice campagna commerciale inesistente.",
                          "False|?|Codice tipo attività/contatto inesistente.",
                          "False|?|Il tipo attività/contatto (generazione nuova Attività) indicato" & vbCrLf & "deve essere di tipo 'Previsionale'.",
                          "False|?|Codice oper. incaricato previsto inesistente."},
                         Controlla(amb.oStwo, "edTipmodel", 9, "edConto", 1009, "edConto", 1002, "edCodruolo", "XX", "edCodruolo", "",
                                   "edOp_Codart", "ZZ", "edOp_Opinc", "9", "edOp_Codtopp", 9, "edOp_Codperv", 9, "edOp_Codcamp", 9,
                                   "edCa_Codtaco", 9, "edCa_Codtaco", 7, "edCa_Opincpr", "9"))
            ' Dopo LeggiDatiDitta i controlli cercano nella nuova ditta (anche se non e' in tabanaz)
            Assert.True(amb.oStwo.LeggiDatiDitta("ALTRA"))
            Assert.Equal({"False||Codice tipo modello non corretto", "False|?|Codice operatore incaricato inesistente."},
                         Controlla(amb.oStwo, "edTipmodel", 1, "edOp_Opinc", "5"))
            Assert.Empty(amb.lstEventi)
        End Using
    End Sub

    <Fact>
    Public Sub Percorsi_DalleImpostazioniOppureDalModello()
        Using amb As New Ambiente("BN__LSEL")
            Dim oStwo As CLE__STWO = amb.oStwo
            Dim strModello As String = amb.strDir & "modelli\lettera.dot"
            ' Nessuna impostazione: cartella documenti di Office; documenti e modelli nella cartella del modello
            Assert.True(oStwo.LeggiPercorsi())
            Assert.Equal(amb.oApp.OfficeDir & "\", oStwo.strCartella_per_documenti)
            Assert.Equal(amb.strDir & "modelli\", oStwo.GetPathDaGenerare(strModello))
            Assert.Equal(amb.strDir & "modelli\", oStwo.GetPathModello(strModello))
            Assert.Equal(amb.oApp.OfficeDir & "\", oStwo.GetPathDaGenerare("\lettera.dot"))
            ' Prima l'impostazione dell'utente (OPZIONIUT), poi la generale; "opnome" e' il nome dell'operatore
            amb.Sql("INSERT INTO settbus VALUES ('BS--AOLE', 'OPZIONI', '.', 'Cartella_per_documenti', '\\srv\doc')," &
                    " ('BS--LSEL', 'OPZIONIUT', '.', 'Nomesottocartella', 'OpNome'), ('BS--LSEL', 'OPZIONI', '.', 'Nomesottocartella', 'generati')," &
                    " ('BS--LSEL', 'OPZIONI', '.', 'NomesottocartellaIn', 'modelli')")
            Assert.True(oStwo.LeggiPercorsi())
            Assert.Equal("\\srv\doc\operatore@prova.it\", oStwo.GetPathDaGenerare(strModello))
            Assert.Equal("\\srv\doc\modelli\", oStwo.GetPathModello(strModello))
            Assert.Empty(amb.lstEventi)
        End Using
    End Sub

    <Fact>
    Public Sub EmailOperatore_ContoDelLead_PercorsoENomeDelFile()
        Using amb As New Ambiente("BN__LSEL")
            Dim oStwo As CLE__STWO = amb.oStwo
            amb.Sql("INSERT INTO operat VALUES ('PROVA', 'mario', 'mario@prova.it'), ('ALTRA', 'anna', 'anna@altra.it')")
            amb.Sql("INSERT INTO leads (codditt, le_codlead, le_conto) VALUES ('PROVA', 10, 1001), ('PROVA', 11, NULL), ('ALTRA', 12, 2002)")
            Dim strEmail As String = "?"
            Assert.True(oStwo.GetEmailOperatFromUser("mario", strEmail))
            Assert.Equal("mario@prova.it", strEmail)
            Assert.False(oStwo.GetEmailOperatFromUser("anna", strEmail))     ' operatore di un'altra ditta
            Assert.Equal("mario@prova.it", strEmail)
            ' Il conto del lead; 0 per un lead senza conto o di un'altra ditta
            Assert.Equal({1001, 0, 0}, {oStwo.CercaContoDaLead(10), oStwo.CercaContoDaLead(11), oStwo.CercaContoDaLead(12)})
            ' Divide all'ultimo "\", "/" o ":"; senza separatori la cartella e' quella corrente
            Assert.Equal({"C:\doc\out|rep.doc", "C:|rep.doc", CurDir() & "|rep.doc"},
                         {Separa(oStwo, "C:\doc\out/rep.doc"), Separa(oStwo, "C:rep.doc"), Separa(oStwo, "rep.doc")})
            Assert.Empty(amb.lstEventi)
        End Using
    End Sub

    <Fact>
    Public Sub Errori_SegnalatiAlChiamanteConUnEvento()
        Using amb As New Ambiente("BNCGSTSC")
            Dim oStwo As CLE__STWO = amb.oStwo
            ' Init in remoto: il data layer non si crea, Init ritorna False e lo dice
            Dim oAltro As New CLE__STWO
            Dim lstAltro As New List(Of NTSEventArgs)
            AddHandler oAltro.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) lstAltro.Add(e)
            Assert.False(oAltro.Init(amb.oApp, Nothing, True, "server", "8080"))
            Assert.Null(oAltro.oCldStwo)
            Assert.StartsWith("ERRORE in fase di creazione Dal:" & vbCrLf & "|", lstAltro.Single.Message)
            ' APRIWMAI_: senza oSend: errore al chiamante, l'evento non passa
            oStwo.GestisciEventiEntity(Nothing, New NTSEventArgs("APRIWMAI_:", "E-mail da inviare: 1"))
            UltimoErrore(amb, 1, "")
            ' Operatore incaricato senza oCleComm del chiamante
            Assert.False(oStwo.edOp_Opinc_Validated("5", "", ""))
            UltimoErrore(amb, 2, "")
            ' Errori del database: la ditta corrente resta quella di prima, nessun conto per il lead
            amb.Sql("DROP TABLE tabanaz")
            amb.Sql("DROP TABLE leads")
            Assert.False(oStwo.LeggiDatiDitta("ALTRA"))
            UltimoErrore(amb, 3, "tabanaz")
            Assert.Equal(Ambiente.DITTA, oStwo.strDittaCorrente)
            Assert.Equal(0, oStwo.CercaContoDaLead(10))
            UltimoErrore(amb, 4, "")
        End Using
    End Sub

    ' Le righe dei codici della ditta PROVA e l'oCleComm (una CLELBMENU) che il chiamante passa per l'organigramma
    Private Sub Codici(ByVal amb As Ambiente)
        amb.Sql("INSERT INTO tabtpmo VALUES ('PROVA', 1, 'Sollecito')")
        amb.Sql("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo) VALUES ('PROVA', 1001, 'Rossi spa', 'C'), ('PROVA', 1002, 'Crediti', 'S')")
        amb.Sql("INSERT INTO tabruaz VALUES ('PROVA', 'DIR', 'Direzione')")
        amb.Sql("INSERT INTO artico (codditt, ar_codart, ar_descr) VALUES ('PROVA', 'A1', 'Vite')")
        amb.Sql("INSERT INTO organig (codditt, og_conto, og_progr, og_descont) VALUES ('PROVA', 0, 5, 'Mario Bianchi')")
        amb.Sql("INSERT INTO tabtopp VALUES ('PROVA', 2, 'Nuovo cliente')")
        amb.Sql("INSERT INTO tabperv VALUES ('PROVA', 3, 'Fiera')")
        amb.Sql("INSERT INTO tabcamp VALUES ('PROVA', 4, 'Primavera')")
        amb.Sql("INSERT INTO tabtaco VALUES ('PROVA', 6, 'Telefonata', 'S', ''), ('PROVA', 7, 'Visita', 'N', '')")
        Dim oComm As New CLELBMENU
        Assert.True(oComm.Init(amb.oApp, Nothing, False, "", ""))
        amb.oStwo.oCleComm = oComm
    End Sub

    ' Chiama i controlli <nome>_Validated con i codici dati a coppie (nome, codice), descrizione ed errore
    ' iniziali "?": per ciascuno "esito|descrizione|errore"
    Private Function Controlla(ByVal oStwo As CLE__STWO, ByVal ParamArray aProve() As Object) As String()
        Dim lstEsiti As New List(Of String)
        For i As Integer = 0 To aProve.Length - 1 Step 2
            Dim aArg() As Object = {aProve(i + 1), "?", "?"}
            Dim bOk As Boolean = CBool(GetType(CLE__STWO).GetMethod(aProve(i) & "_Validated").Invoke(oStwo, aArg))
            lstEsiti.Add(bOk & "|" & CStr(aArg(1)) & "|" & CStr(aArg(2)))
        Next
        Return lstEsiti.ToArray
    End Function

    Private Function Separa(ByVal oStwo As CLE__STWO, ByVal strPercorso As String) As String
        Dim strCartella As String = "", strFile As String = ""
        oStwo.SeparatePathAndFileName(strPercorso, strCartella, strFile)
        Return strCartella & "|" & strFile
    End Function

    ' L'evento numero nEventi e' l'ultimo ed e' un errore di CLE__STWO (che contiene strTesto)
    Private Sub UltimoErrore(ByVal amb As Ambiente, ByVal nEventi As Integer, ByVal strTesto As String)
        Assert.Equal(nEventi, amb.lstEventi.Count)
        Assert.StartsWith("Errore in CLE__STWO: ", amb.lstEventi.Last.Message)
        Assert.Contains(strTesto, amb.lstEventi.Last.Message)
    End Sub

End Class
