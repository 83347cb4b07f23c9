' Sostituto dell'NTSEventArgs del framework: l'argomento degli eventi RemoteEvent delle entity.
Public Class NTSEventArgs
    Inherits EventArgs

    Public TipoEvento As String = ""          ' Tipo dell'evento (comandi separati da "|")
    Public Message As String = ""             ' Testo del messaggio

    Public Sub New(ByVal strTipoEvento As String, ByVal strMessaggio As String)
        TipoEvento = strTipoEvento
        Message = strMessaggio
    End Sub
End Class
