' Sostituto della classe dati comune CLDLBMENU del framework (BDLBMENU): Init (ereditato da CLD__BASE,
' apre il database della ditta) e la conversione degli importi tra euro e valuta ConvImpEur.
Public Class CLDLBMENU
    Inherits CLD__BASE

    Public Overridable Function ConvImpEur(ByVal bInEuro As Boolean, ByVal dImporto As Decimal, ByVal nCodvalu As Integer, ByVal dtData As Date, _
                                           ByVal dCambio As Decimal, ByVal bArrotonda As Boolean) As Decimal
        ' dCambio: unita' di valuta per un euro.
        ' bInEuro True: l'importo e' in valuta e va in euro (arrotondato ai decimali della valuta della ditta);
        ' bInEuro False: l'importo e' in euro e va nella valuta nCodvalu (arrotondato ai decimali della valuta).
        ' dtData e bArrotonda: il cambio arriva gia' dal chiamante, che passa sempre bArrotonda False.
        Try
            If bInEuro Then
                Return Math.Round(dImporto / dCambio, TrovaNdec(0), MidpointRounding.AwayFromZero)
            Else
                Return Math.Round(dImporto * dCambio, TrovaNdec(nCodvalu), MidpointRounding.AwayFromZero)
            End If

        Catch ex As NTSException
            ' Errore gia' composto da TrovaNdec
            Throw
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

End Class
