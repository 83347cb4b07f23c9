' Supplies the value of a named field, filling one field here and passing every other field to the
' base class's SostituisciCampo.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop

Partial Public Class CLE__STWO
	Inherits CLE__WORD

    Public Overridable Function SostituisciCampoBnpastss(ByRef dtr As DataRow, _
                                                   ByVal strCampo As String, _
                                                   ByRef strValore As String) As Boolean
        Try
            Select Case strCampo
                ' Only this field name is resolved locally: strValore takes strPar5 and the
                ' function returns True.
                Case "xx_datastampa" : strValore = strPar5
                Case Else
                    ' Any other name returns the base lookup's result and whatever value it writes
                    ' into strValore.
                    Return MyBase.SostituisciCampo(dtr, strCampo, strValore)
            End Select
            Return True
        Catch Err As Exception
            ' Errors are either rethrown as NTSException or raised as a remote event; in the
            ' second case the function ends without a Return and yields False.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
	
End Class
