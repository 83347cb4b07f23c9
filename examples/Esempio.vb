' Esempio: la parte del programma chiamante BNCGSTSC. Fa il database della ditta dallo schema di src/
' con qualche riga, prepara CLE__APP e CLE__STWO, scrive un modello di sollecito, genera le lettere in un
' file unico e ne stampa i messaggi e il testo.
Module Esempio

    Sub Main()
        Dim strDir As String = "\\tmp\stwo-esempio\"
        ' Deleting the folder recursively first makes every run start without a database file, so
        ' the schema script and the fixed inserts below never find earlier rows.
        If Directory.Exists(strDir) Then Directory.Delete(strDir, True)
        Directory.CreateDirectory(strDir)

        Dim oApp As New CLE__APP
        ' The database, office, server and net folders all point to the one scratch folder, so
        ' every file the run writes ends up there.
        oApp.DbFile = strDir & "ditta.db"
        oApp.OfficeDir = strDir
        oApp.ServerDir = strDir
        oApp.NetDir = strDir
        oApp.User.Nome = "operatore@prova.it"
        oApp.FormatImporti = "#,##0.00"
        oApp.FormatImpVal = "#,##0.00"

        ' Il database della ditta PROVA: due clienti e tre rate scadute
        Dim oDb As New CLD__BASE
        oDb.Init(oApp)
        ' The schema script is read from the executable's folder and must run before the inserts
        ' that fill its tables.
        oDb.Esegui(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BD__STWO.sql")))
        oDb.Esegui("INSERT INTO tabanaz (codditt, tb_azrags) VALUES ('PROVA', 'Prova srl')")
        ' The trailing arguments fill @p0, @p1 and so on in order, the same pattern used
        ' throughout the data layer.
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_descr1, an_indir, an_citta, an_tipo, an_codling) VALUES ('PROVA', @p0, @p1, @p2, @p3, 'C', 0)", 1001, "Rossi spa", "Via Roma 1", "Torino")
        oDb.Esegui("INSERT INTO anagra (codditt, an_conto, an_descr1, an_indir, an_citta, an_tipo, an_codling) VALUES ('PROVA', @p0, @p1, @p2, @p3, 'C', 0)", 1002, "Bianchi srl", "Corso Italia 5", "Milano")
        ' All three rates start at reminder level 0. Account 1001 gets two rates with collection
        ' costs 2, and 1002 gets one rate with 0.
        oDb.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_numpar, sc_datsca, sc_importoda, sc_speins, sc_sollec, sc_codvalu, sc_darave) VALUES ('PROVA', @p0, @p1, @p2, @p3, 2, 0, 0, 'D')", 1001, 15, "2026-10-31 00:00:00", 1200.5)
        oDb.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_numpar, sc_datsca, sc_importoda, sc_speins, sc_sollec, sc_codvalu, sc_darave) VALUES ('PROVA', @p0, @p1, @p2, @p3, 2, 0, 0, 'D')", 1001, 27, "2026-11-30 00:00:00", 300)
        oDb.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_numpar, sc_datsca, sc_importoda, sc_speins, sc_sollec, sc_codvalu, sc_darave) VALUES ('PROVA', @p0, @p1, @p2, @p3, 0, 0, 0, 'D')", 1002, 31, "2026-11-15 00:00:00", 80)

        Dim oStwo As New CLE__STWO
        ' The handler is attached before any call on oStwo, so every message it raises is written
        ' to the console.
        AddHandler oStwo.RemoteEvent, AddressOf Messaggio
        ' If Init fails, the program ends without generating anything.
        If Not oStwo.Init(oApp, Nothing, False, "", "") Then Return
        oStwo.PrgParent = "BNCGSTSC"
        oStwo.LeggiDatiDitta("PROVA")
        ' The empty tb_iban column gives each row that field without joining any bank table.
        oStwo.strQuery = "SELECT scaden.*, an_descr1, an_indir, an_citta, an_tipo, an_codling, '' AS tb_iban" &
                         " FROM scaden INNER JOIN anagra ON anagra.codditt = scaden.codditt AND an_conto = sc_conto" &
                         " WHERE scaden.codditt = 'PROVA'"

        Dim strModello As String = strDir & "sollecito.dot"
        ' The template's header line names the same caller set in PrgParent. Lines are joined with
        ' vbLf only.
        File.WriteAllText(strModello, "#MODELLO=BNCGSTSC" & vbLf &
                                      "Spett.le {sc_conto.an_descr1}" & vbLf & "{sc_conto.an_indir} - {sc_conto.an_citta}" & vbLf & vbLf &
                                      "Vi ricordiamo le seguenti rate scadute:" & vbLf &
                                      "{RIGHE}" & vbLf & "  fattura {sc_numpar} scaduta il {sc_datsca}: {sc_importoda}" & vbLf & "{/RIGHE}" & vbLf &
                                      "Totale dovuto, spese incluse: {xx_totale}" & vbLf)

        Dim strFileOut As String = strDir & "solleciti"
        Dim strErrori As String = ""
        ' The output file is read back and printed only when generation returns True.
        If oStwo.GeneraFileBncgstsc("U", strModello, strFileOut, 0, False, "2026-12-15", False, "2026-12-15", False, 0, False, False, 0,
                                    False, "", 0, "", False, " ", "", False, False, strErrori, False) Then
            Console.WriteLine("--- " & strFileOut)
            Console.WriteLine(File.ReadAllText(strFileOut))
        End If
    End Sub

    ''' <summary>
    ''' The handler takes e ByRef to match the event's signature.
    ''' </summary>
    Private Sub Messaggio(ByVal sender As Object, ByRef e As NTSEventArgs)
        Console.WriteLine("[evento] " & e.TipoEvento & e.Message)
    End Sub

End Module
