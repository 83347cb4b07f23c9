' Builds the number format used to show unit prices, and splits a quantity across the sizes of an
' article. TrovaFmtPrz returns its result, but RipartisciTaglieQuantita writes its results into
' class fields: nNumeroTaglie, strDesappr and dMisura1 to dMisura6. Callers read those fields only
' after the Sub has run. Both members are Overridable, so a derived class can replace the format
' rule or the size split.
Imports SytaVan.CLN__STD

Partial Public Class CLE__STWO
    Inherits CLE__WORD

#Region " PROC pubbliche che le estensioni posso modificare "
    ''' <summary>
    ''' Appends one "0" per decimal place after "#,##0". When nCodvalu is 0 the count is
    ''' oApp.NDecPrzUn; any other value uses oApp.NDecPrzUnVal. E.g. 2 decimals gives "#,##0.00",
    ''' and 0 decimals gives "#,##0" with no point.
    ''' </summary>
    Public Overridable Function TrovaFmtPrz(Optional ByVal nCodvalu As Integer = 0) As String
        Try
            TrovaFmtPrz = "#,##0"
            If nCodvalu = 0 Then
                ' The point is added only when there is at least one decimal, so a zero count
                ' keeps an integer format; the loop below then runs no times.
                If oApp.NDecPrzUn > 0 Then TrovaFmtPrz = TrovaFmtPrz & "."
                For i As Integer = 1 To oApp.NDecPrzUn
                    TrovaFmtPrz = TrovaFmtPrz & "0"
                Next
            Else
                If oApp.NDecPrzUnVal > 0 Then
                    TrovaFmtPrz = TrovaFmtPrz & "."
                    For i As Integer = 1 To oApp.NDecPrzUnVal
                        TrovaFmtPrz = TrovaFmtPrz & "0"
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors go through GestError and are rethrown wrapped in NTSException, so the caller
            ' sees the failure instead of getting a partial format.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Splits dQuant over the article's sizes into dMisura1 to dMisura5. Every full block gives 3
    ''' units to each size, and the leftover is handed out up to 3 at a time in a fixed order of
    ''' sizes.
    ''' </summary>
    Public Overridable Sub RipartisciTaglieQuantita(ByVal dQuant As Decimal, ByRef dtr As DataRow)
        Try
            ' The size count is the first character of ar_codappr read as an integer. Only the
            ' values 2 to 5 get a split; any other value falls to Case Else.
            nNumeroTaglie = NTSCInt(Left(NTSCStr(dtr("ar_codappr")), 1))
            ReDim strDesappr(nNumeroTaglie)

            ' Reset all six so that sizes the chosen case does not set read as zero, not as values
            ' left by an earlier call.
            dMisura1 = 0
            dMisura2 = 0
            dMisura3 = 0
            dMisura4 = 0
            dMisura5 = 0
            dMisura6 = 0

            ' strDesappr is replaced by the words of tb_desappr split on single spaces, so its
            ' length follows that text, not nNumeroTaglie.
            strDesappr = Split(NTSCStr(dtr("tb_desappr")), " ")

            ' Each case works in blocks of 3 times the size count (6, 9, 12, 15). Fix(dQuant /
            ' block) * block is the part made of whole blocks, and the remainder r is what is left
            ' below one block. When dQuant is an exact multiple, each size gets dQuant divided by
            ' the count.
            Select Case nNumeroTaglie
                Case Is = 2
                    ' Two sizes: size 2 takes the first 3 units of r and size 1 takes the rest.
                    ' E.g. 10 has one block of 6, giving 3 each, and r = 4, so size 2 = 6 and size
                    ' 1 = 4. With r = 3 exactly, all 3 go to size 2.
                    If (dQuant Mod 6) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 6) * 6))) <= 6) And ((dQuant - ((Fix(dQuant / 6) * 6))) > 3) Then
                            dMisura1 = ((Fix(dQuant / 6) * 6) / 2) + (dQuant - ((Fix(dQuant / 6) * 6)) - 3)
                        ElseIf ((dQuant - ((Fix(dQuant / 6) * 6))) > 6) Then
                            dMisura1 = ((Fix(dQuant / 6) * 6) / 2) + 3
                        Else
                            dMisura1 = (Fix(dQuant / 6) * 6) / 2
                        End If
                    Else
                        dMisura1 = dQuant / 2
                    End If
                    If (dQuant Mod 6) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 6) * 6)))) < 3 Then
                            dMisura2 = (dQuant - ((Fix(dQuant / 6) * 6))) + ((Fix(dQuant / 6) * 6) / 2)
                        Else
                            dMisura2 = ((Fix(dQuant / 6) * 6) / 2) + 3
                        End If
                    Else
                        dMisura2 = dQuant / 2
                    End If
                Case Is = 3
                    ' Three sizes: r fills size 2, then size 3, then size 1, each by up to 3. E.g.
                    ' 16 gives base 3 and r = 7, so sizes 2 and 3 get 6 and size 1 gets 4, for a
                    ' total of 16.
                    If (dQuant Mod 9) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 9) * 12)))) < 9 And ((dQuant - ((Fix(dQuant / 9) * 9))) > 6) Then
                            dMisura1 = ((Fix(dQuant / 9) * 9) / 3) + (dQuant - (((Fix(dQuant / 9) * 9))) - 6)
                        ElseIf ((dQuant - ((Fix(dQuant / 9) * 9))) > 6) Then
                            dMisura1 = ((Fix(dQuant / 9) * 9) / 3) + 3
                        Else
                            dMisura1 = (Fix(dQuant / 9) * 9) / 3
                        End If
                    Else
                        dMisura1 = dQuant / 3
                    End If
                    If (dQuant Mod 9) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 9) * 9)))) < 3 Then
                            dMisura2 = (dQuant - ((Fix(dQuant / 9) * 9))) + ((Fix(dQuant / 9) * 9) / 3)
                        Else
                            dMisura2 = ((Fix(dQuant / 9) * 9) / 3) + 3
                        End If
                    Else
                        dMisura2 = dQuant / 3
                    End If
                    If (dQuant Mod 9) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 9) * 9)))) <= 6 And ((dQuant - ((Fix(dQuant / 9) * 9))) > 3) Then
                            dMisura3 = ((Fix(dQuant / 9) * 9) / 3) + (dQuant - ((Fix(dQuant / 9) * 9)) - 3)
                        ElseIf ((dQuant - ((Fix(dQuant / 9) * 9))) > 6) Then
                            dMisura3 = ((Fix(dQuant / 9) * 9) / 3) + 3
                        Else
                            dMisura3 = (Fix(dQuant / 9) * 9) / 3
                        End If
                    Else
                        dMisura3 = dQuant / 3
                    End If
                Case Is = 4
                    ' Four sizes: r fills sizes 3, 2, 4 and 1 in that order. E.g. 23 gives base 3
                    ' and r = 11, so sizes 3, 2 and 4 get 6 and size 1 gets 5. With r = 9 exactly,
                    ' size 4 takes the full 3 through the ElseIf.
                    If (dQuant Mod 12) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 12) * 12)))) < 12 And ((dQuant - ((Fix(dQuant / 12) * 12))) > 9) Then
                            dMisura1 = ((Fix(dQuant / 12) * 12) / 4) + dQuant - ((Fix(dQuant / 12) * 12)) - 9
                        ElseIf ((dQuant - ((Fix(dQuant / 12) * 12))) > 9) Then
                            dMisura1 = ((Fix(dQuant / 12) * 12) / 4) + 3
                        Else
                            dMisura1 = (Fix(dQuant / 12) * 12) / 4
                        End If
                    Else
                        dMisura1 = dQuant / 4
                    End If
                    If (dQuant Mod 12) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 12) * 12)))) <= 6 And ((dQuant - ((Fix(dQuant / 12) * 12))) > 3) Then
                            dMisura2 = ((Fix(dQuant / 12) * 12) / 4) + dQuant - ((Fix(dQuant / 12) * 12)) - 3
                        ElseIf ((dQuant - ((Fix(dQuant / 12) * 12))) > 6) Then
                            dMisura2 = ((Fix(dQuant / 12) * 12) / 4) + 3
                        Else
                            dMisura2 = (Fix(dQuant / 12) * 12) / 4
                        End If
                    Else
                        dMisura2 = dQuant / 4
                    End If
                    If (dQuant Mod 12) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 12) * 12)))) < 3 Then
                            dMisura3 = (dQuant - ((Fix(dQuant / 12) * 12))) + ((Fix(dQuant / 12) * 12) / 4)
                        Else
                            dMisura3 = ((Fix(dQuant / 12) * 12) / 4) + 3
                        End If
                    Else
                        dMisura3 = dQuant / 4
                    End If
                    If (dQuant Mod 12) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 12) * 12)))) < 9 And ((dQuant - ((Fix(dQuant / 12) * 12))) > 6) Then
                            dMisura4 = ((Fix(dQuant / 12) * 12) / 4) + dQuant - ((Fix(dQuant / 12) * 12)) - 6
                        ElseIf ((dQuant - ((Fix(dQuant / 12) * 12))) > 6) Then
                            dMisura4 = ((Fix(dQuant / 12) * 12) / 4) + 3
                        Else
                            dMisura4 = (Fix(dQuant / 12) * 12) / 4
                        End If
                    Else
                        dMisura4 = dQuant / 4
                    End If
                Case Is = 5
                    ' Five sizes: r fills sizes 3, 4, 2, 5 and 1 in that order, up to 3 each. E.g.
                    ' 31 has two blocks, giving base 6, and r = 1, so size 3 gets 7 and the other
                    ' four get 6.
                    If (dQuant Mod 15) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 15) * 15)))) < 15 And ((dQuant - ((Fix(dQuant / 15) * 15))) > 12) Then
                            dMisura1 = ((Fix(dQuant / 15) * 15) / 5) + dQuant - ((Fix(dQuant / 15) * 15)) - 12
                        ElseIf ((dQuant - ((Fix(dQuant / 15) * 15))) > 12) Then
                            dMisura1 = ((Fix(dQuant / 15) * 15) / 5) + 3
                        Else
                            dMisura1 = (Fix(dQuant / 15) * 15) / 5
                        End If
                    Else
                        dMisura1 = dQuant / 5
                    End If
                    If (dQuant Mod 15) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 15) * 15)))) < 9 And ((dQuant - ((Fix(dQuant / 15) * 15))) > 6) Then
                            dMisura2 = ((Fix(dQuant / 15) * 15) / 5) + dQuant - ((Fix(dQuant / 15) * 15)) - 6
                        ElseIf ((dQuant - ((Fix(dQuant / 15) * 15))) > 6) Then
                            dMisura2 = ((Fix(dQuant / 15) * 15) / 5) + 3
                        Else
                            dMisura2 = (Fix(dQuant / 15) * 15) / 5
                        End If
                    Else
                        dMisura2 = dQuant / 5
                    End If
                    If (dQuant Mod 15) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 15) * 15)))) < 3 Then
                            dMisura3 = (dQuant - ((Fix(dQuant / 15) * 15))) + ((Fix(dQuant / 15) * 15) / 5)
                        Else
                            dMisura3 = ((Fix(dQuant / 15) * 15) / 5) + 3
                        End If
                    Else
                        dMisura3 = dQuant / 5
                    End If
                    If (dQuant Mod 15) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 15) * 15)))) <= 6 And ((dQuant - ((Fix(dQuant / 15) * 15))) > 3) Then
                            dMisura4 = ((Fix(dQuant / 15) * 15) / 5) + (dQuant - ((Fix(dQuant / 15) * 15)) - 3)
                        ElseIf ((dQuant - ((Fix(dQuant / 15) * 15))) > 6) Then
                            dMisura4 = ((Fix(dQuant / 15) * 15) / 5) + 3
                        Else
                            dMisura4 = (Fix(dQuant / 15) * 15) / 5
                        End If
                    Else
                        dMisura4 = dQuant / 5
                    End If
                    If (dQuant Mod 15) <> 0 Then
                        If ((dQuant - ((Fix(dQuant / 15) * 15)))) < 12 And ((dQuant - ((Fix(dQuant / 15) * 15))) > 9) Then
                            dMisura5 = ((Fix(dQuant / 15) * 15) / 5) + dQuant - ((Fix(dQuant / 15) * 15)) - 9
                        ElseIf ((dQuant - ((Fix(dQuant / 15) * 15))) > 9) Then
                            dMisura5 = ((Fix(dQuant / 15) * 15) / 5) + 3
                        Else
                            dMisura5 = (Fix(dQuant / 15) * 15) / 5
                        End If
                    Else
                        dMisura5 = dQuant / 5
                    End If
                ' Any other count, including 1, puts the whole quantity in size 1 and leaves the
                ' other sizes at zero.
                Case Else
                    dMisura1 = dQuant
            End Select
        Catch ex As Exception
            ' The error is logged to oApp.ErrorLogFile and this Catch does not rethrow it. The
            ' dMisura fields may then hold a partly computed split.
            GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Sub
#End Region

End Class
