' BNMGLSAR e BNMGSTLI: gli elenchi di articoli (GeneraFileBnmglsar), ordinati, raggruppati e con la foto
Public Class ArticoliTest

    ''' <summary>
    ''' GeneraFileBnmglsar writes its send errors back into this field by reference. The tests pass
    ''' it along but never check it.
    ''' </summary>
    Private strSendErrors As String = ""

    ' Tre articoli in due gruppi (e sottogruppi); solo A3 ha la foto, un PNG di 2x1 pixel
    Private Function Prepara(ByVal strPrgParent As String, ByRef strFoto As String) As Ambiente
        ' Each Ambiente gets its own folder and database, so the articles inserted here are never
        ' seen by another test.
        Dim amb As New Ambiente(strPrgParent)
        strFoto = amb.strDir & "foto.png"
        ' Only A3 points at the photo, through the @p0 parameter. A1 and A2 keep ar_gif1 NULL, so
        ' their image field comes out empty.
        File.WriteAllBytes(strFoto, Convert.FromBase64String(Ambiente.PNG))
        ' A1 and A3 share group 1 and subgroup 10, while A2 is alone in group 2. The ar_conver
        ' values show up in the output formatted with the quantity format "#,##0.0".
        amb.Sql("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_gruppo, ar_sotgru, ar_conver, ar_gif1) VALUES ('PROVA', 'A1', 'Vite', 1, 10, 1, NULL)," &
                " ('PROVA', 'A2', 'Bullone', 2, 20, 1.5, NULL), ('PROVA', 'A3', 'Dado', 1, 10, 2, @p0)", strFoto)
        Return amb
    End Function

    ''' <summary>
    ''' Every other argument is fixed. The 1001 matches lsa_conto in the rows below and the Conto
    ''' expected in dttPubblica.
    ''' </summary>
    Private Function Genera(ByVal amb As Ambiente, ByVal strModello As String, ByRef strOut As String, ByVal nOrdinamento As Integer, ByVal nRaggruppamento As Integer,
                            Optional ByVal bSaltoPagina As Boolean = True) As Boolean
        Return amb.oStwo.GeneraFileBnmglsar(strModello, strOut, False, "2026-12-15", False, "S", "Listino", False, nOrdinamento, True, nRaggruppamento, bSaltoPagina, 1001,
                                            strSendErrors, False)
    End Function

    <Fact>
    Public Sub ListinoOrdinatoRaggruppatoConFoto()
        Dim strFoto As String = ""
        Using amb = Prepara("BNMGLSAR", strFoto)
            amb.Sql("INSERT INTO listabbo (codditt, lsa_conto, lsa_riga, lsa_codart, lsa_fase) VALUES ('PROVA', 1001, 1, 'A1', 'F1'), ('PROVA', 1001, 2, 'A2', 'F2'), ('PROVA', 1001, 3, 'A3', 'F3')")
            ' The rows of the document come from strQuery, so it must be set before Genera is
            ' called.
            amb.oStwo.strQuery = "SELECT artico.*, lsa_riga, lsa_fase FROM listabbo INNER JOIN artico ON artico.codditt = listabbo.codditt AND ar_codart = lsa_codart WHERE lsa_conto = 1001"
            ' A bare name with no folder. It is passed ByRef, and GeneraFileBnmglsar replaces it
            ' with the full path that the next assertion checks.
            Dim strOut As String = "listino.txt"
            ' Ordering 2 and grouping 1 give, in the expected text, Dado before Vite inside group
            ' 1. With bSaltoPagina left True, a Chr(12) separates the two group documents.
            Assert.True(Genera(amb, amb.Modello("listino.dot", "#MODELLO=BNMGLSAR" & vbLf & "Gruppo {ar_gruppo}" & vbLf & "{RIGHE}" & vbLf &
                                                 "{ar_codart} {ar_descr} {lsa_fase} {ar_conver} {ar_gif1}" & vbLf & "{/RIGHE}"), strOut, 2, 1))

            ' Un nome senza cartella va nella cartella di Office, con l'estensione del modello
            Assert.Equal(amb.strDir & "out\listino.doc", strOut)
            ' Un documento per gruppo, righe per descrizione, la foto alta 20 punti (AltezzaGif) e larga in proporzione
            Assert.Equal("Gruppo 1" & vbLf & "A3 Dado F3 " & Format(2D, "#,##0.0") & " [IMMAGINE " & strFoto & " 20x40]" & vbLf & "A1 Vite F1 " & Format(1D, "#,##0.0") & " " & vbLf &
                         Chr(12) & vbLf & "Gruppo 2" & vbLf & "A2 Bullone F2 " & Format(1.5D, "#,##0.0") & " " & vbLf, File.ReadAllText(strOut))
            ' dttPubblica: il file unico per il conto indicato
            Assert.Equal("1001 " & strOut, String.Join(";", amb.oStwo.dttPubblica.Rows.Cast(Of DataRow).Select(Function(r) r("Conto").ToString & " " & r("File").ToString)))
        End Using
    End Sub

    <Fact>
    Public Sub StampaArticoliPerProgressivoESottogruppo()
        Dim strFoto As String = ""
        Using amb = Prepara("BNMGSTLI", strFoto)
            amb.Sql("INSERT INTO stalist (codditt, sta_progr, sta_codart) VALUES ('PROVA', 1, 'A2'), ('PROVA', 2, 'A1'), ('PROVA', 3, 'A3')")
            amb.Sql("INSERT INTO tabsgme (codditt, tb_codsgme, tb_dessgme) VALUES ('PROVA', 10, 'Viteria'), ('PROVA', 20, 'Bulloneria')")
            ' AltezzaGif is read under BSMGSTLI here. It raises the photo height from 20 to 30, so
            ' the width follows to 60.
            amb.Sql("INSERT INTO settbus (sb_prog, sb_sezione, sb_sottosez, sb_chiave, sb_valore) VALUES ('BSMGSTLI', 'OPZIONI', '.', 'AltezzaGif', '30')")
            amb.oStwo.strQuery = "SELECT artico.*, sta_progr, tb_dessgme FROM stalist INNER JOIN artico ON artico.codditt = stalist.codditt AND ar_codart = sta_codart" &
                                 " LEFT JOIN tabsgme ON tabsgme.codditt = artico.codditt AND tb_codsgme = ar_sotgru"
            Dim strOut As String = amb.strDir & "articoli.doc"
            ' With bSaltoPagina False the groups follow each other with no Chr(12) between them.
            Assert.True(Genera(amb, amb.Modello("articoli.dot", "{ar_sotgru.tb_dessgme}" & vbLf & "{RIGHE}" & vbLf & "{sta_progr} {ar_codart} {ar_gif1}" & vbLf & "{/RIGHE}"),
                               strOut, 3, 1, False))

            ' Per BNMGSTLI l'ordinamento 3 è il progressivo di stampa e il raggruppamento 1 il sottogruppo
            Assert.Equal("Viteria" & vbLf & "2 A1 " & vbLf & "3 A3 [IMMAGINE " & strFoto & " 30x60]" & vbLf & "Bulloneria" & vbLf & "1 A2 " & vbLf, File.ReadAllText(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub FotoNeiModelliOpenoffice()
        Dim strFoto As String = ""
        Using amb = Prepara("BNMGLSAR", strFoto)
            ' Only A3 is selected, so the template yields a single line.
            amb.oStwo.strQuery = "SELECT * FROM artico WHERE ar_codart = 'A3'"
            ' No extension is given, so the output takes .odt from the .ott template.
            Dim strOut As String = amb.strDir & "listino"
            Assert.True(Genera(amb, amb.Modello("listino.ott", "{@ar_gif1@} {ar_gif1;IMG;10;30}"), strOut, 0, 0))

            ' Senza misure il campo prende l'altezza AltezzaGif anche come larghezza; con le misure, quelle
            Assert.Equal(amb.strDir & "listino.odt", strOut)
            ' InlineShape text is height then width. So ";IMG;10;30" sets height 10 and width 30,
            ' while the plain field gets 20 for both.
            Assert.Equal("[IMMAGINE " & strFoto & " 20x20] [IMMAGINE " & strFoto & " 10x30]" & vbLf, File.ReadAllText(strOut))
        End Using
    End Sub

    <Fact>
    Public Sub ControlliPreliminariNellOrdine()
        Dim strFoto As String = ""
        Using amb = Prepara("BNMGLSAR", strFoto)
            amb.oStwo.strQuery = "SELECT * FROM artico"
            Dim strModello As String = amb.Modello("listino.dot", "{ar_codart}")
            ' The events are cleared before each call, so Messaggi holds only that call's
            ' messages, joined after the returned Boolean.
            Dim Prova = Function(strMod As String, strOut As String) As String
                            amb.lstEventi.Clear()
                            Return Genera(amb, strMod, strOut, 0, 0) & " " & amb.Messaggi()
                        End Function

            ' Gli stessi controlli dei solleciti, senza percentuale, tipo modello né cartella per file multipli
            Assert.Equal("False Indicare il nome del modello di word da utilizzare", Prova(" ", ""))
            ' Each call gets past the checks before it and stops at the next one. Changing the
            ' order of the checks would change which message comes back.
            Assert.Equal("False Modello di word inesistente o directory non raggiungibile", Prova(amb.strDir & "manca.dot", ""))
            Assert.Equal("False Inserire il nome del file da creare", Prova(strModello, ""))
            Assert.Equal("False Cartella per il nome del file da creare inesistente", Prova(strModello, amb.strDir & "manca\listino.doc"))
            Assert.Equal("False Impossibile impostare un modello dot e generare file docx", Prova(strModello, amb.strDir & "listino.docx"))
            ' Version 11 makes the dotx template check fail. The setting stays for the rest of
            ' this test.
            amb.oStwo.dWordVersion = 11
            Assert.Equal("False Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007", Prova(amb.Modello("listino.dotx", "{ar_codart}"), amb.strDir & "l.doc"))
            ' A failed check leaves no output file behind.
            Assert.False(File.Exists(amb.strDir & "l.doc"))
        End Using
    End Sub

End Class
