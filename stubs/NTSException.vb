' Sostituto dell'NTSException del framework: l'eccezione che le entity rilanciano con il messaggio di GestError.
Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessaggio As String)
        MyBase.New(strMessaggio)
    End Sub
End Class
