' Ambiente di prova: una cartella propria, il database della ditta fatto dallo schema di src/ e un
' CLE__STWO preparato come lo prepara il programma chiamante (CLE__APP, Init, PrgParent, LeggiDatiDitta).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Ambiente
    Implements IDisposable

    Public Const DITTA As String = "PROVA"
    ' Un'immagine PNG di 2x1 pixel (larga il doppio che alta)
    Public Const PNG As String = "iVBORw0KGgoAAAANSUhEUgAAAAIAAAABCAIAAAB7QOjdAAAADUlEQVR4nGP4z8AARAAI/gH/xp559wAAAABJRU5ErkJggg=="
    Public strDir As String                         ' Cartella della prova, scritta come percorso UNC
    Public oApp As New CLE__APP
    Public oStwo As New CLE__STWO
    Public lstEventi As New List(Of NTSEventArgs)   ' Eventi ricevuti dal chiamante

    Public Sub New(ByVal strPrgParent As String)
        strDir = "\\tmp\stwo-test\" & Guid.NewGuid.ToString("N") & "\"
        Directory.CreateDirectory(strDir & "out")
        oApp.DbFile = strDir & "ditta.db"
        oApp.OfficeDir = strDir & "out"
        oApp.ServerDir = strDir
        oApp.NetDir = strDir
        oApp.MailPickupDir = strDir & "posta"
        oApp.FaxDir = strDir & "fax"
        oApp.PrinterDir = strDir & "stampante"
        Directory.CreateDirectory(oApp.MailPickupDir)
        oApp.Ditta = DITTA
        oApp.User.Nome = "operatore@prova.it"
        oApp.FormatImporti = "#,##0.00"
        oApp.FormatImpVal = "#,##0.000"
        oApp.FormatQta = "#,##0.0"
        oApp.FormatSconti = "0.0"
        oApp.FormatPrzUn = "#,##0.00"
        oApp.NDecPrzUn = 2
        oApp.NDecPrzUnVal = 3

        Dim oDb As New CLD__BASE
        oDb.Init(oApp)
        oDb.Esegui(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BD__STWO.sql")))
        oDb.Esegui("INSERT INTO tabanaz (codditt, tb_azrags) VALUES (@p0, 'Prova srl')", DITTA)

        AddHandler oStwo.RemoteEvent, AddressOf Evento
        Assert.True(oStwo.Init(oApp, Nothing, False, "", ""))
        oStwo.PrgParent = strPrgParent
        oStwo.LeggiDatiDitta(DITTA)
    End Sub

    Private Sub Evento(ByVal sender As Object, ByRef e As NTSEventArgs)
        lstEventi.Add(e)
    End Sub

    ' Esegue un'istruzione sul database della ditta (righe di prova)
    Public Sub Sql(ByVal strSQL As String, ByVal ParamArray oParam() As Object)
        oStwo.oCldStwo.Esegui(strSQL, oParam)
    End Sub

    Public Function Tabella(ByVal strSQL As String, ByVal ParamArray oParam() As Object) As DataTable
        Return oStwo.oCldStwo.ApriTabella(strSQL, oParam)
    End Function

    ' Scrive un modello nella cartella della prova e ne ritorna il percorso
    Public Function Modello(ByVal strNome As String, ByVal strTesto As String) As String
        File.WriteAllText(strDir & strNome, strTesto)
        Return strDir & strNome
    End Function

    ' I messaggi degli eventi ricevuti, uno per riga
    Public Function Messaggi() As String
        Return String.Join(vbLf, lstEventi.Select(Function(e) e.TipoEvento & e.Message))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(strDir, True)
        Catch
        End Try
    End Sub

End Class
