' Sostituto della classe base delle entity del framework (base di CLE__WORD e CLE__SEND):
' oggetto applicazione, Init ed evento RemoteEvent.
Public Class CLE__BASE

    Public oApp As CLE__APP                   ' Oggetto applicazione passato a Init

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScript As INT__SCRIPT, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        ' Memorizza l'oggetto applicazione (oScript e remoting non servono a questa entity base)
        oApp = App
        Return True
    End Function

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        ' Passa l'evento a chi ha agganciato RemoteEvent
        RaiseEvent RemoteEvent(Me, e)
    End Sub

End Class
