' Splits the ordered quantity of a grouped-size item across per-size totals and reads the related
' material data. It also provides two loaders that fill a table with order or delivery data.
' RipartisciTaglieQuantitaRagg takes one item row and loads its movement rows through oCldStwo. It
' adds each row's quantity into the class fields dMisura1 to dMisura5 according to the size count,
' then fills strMateriale, strGesvar and dQuantita from a second query. Both loaders depend on
' strDittaCorrente, strQuery and strSelectEx being set before the call, and return False when no
' rows are found.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports System.IO.File


Partial Public Class CLE__STWO
  Inherits CLE__WORD

  ''' <summary>
  ''' The dMisura fields are shared with the rest of the class. They are zeroed at the start and
  ''' then accumulated over every movement row, so callers should read them only after this returns.
  ''' </summary>
  Public Overridable Sub RipartisciTaglieQuantitaRagg(ByRef dtr As DataRow)

    Try

      Dim dsMoveOrd As DataSet = Nothing
      Dim nQuant As Decimal
      Dim dsTaglieRagg As DataSet = Nothing
      Dim dsArticoVar As DataSet = Nothing
      Dim nIntMovimFor As Integer

      ' The size count is the first character of ar_codappr, converted implicitly because Option
      ' Strict is off. It selects the split rule below, and any value other than 2 to 5 leads to
      ' the single-size branch.
      nNumeroTaglie = Left(dtr("ar_codappr"), 1)
      ReDim strDesappr(nNumeroTaglie)

      ' Zeroing here keeps the totals of a previous item out of this one. dMisura6 is reset, but
      ' no rule below adds to it.
      dMisura1 = 0
      dMisura2 = 0
      dMisura3 = 0
      dMisura4 = 0
      dMisura5 = 0
      dMisura6 = 0

      'splitta appraisal...
      strDesappr = Split(NTSCStr(dtr("tb_desappr")), " ")

      ' Fills dsMoveOrd with the movement rows for this item. Their mo_quant values are summed per
      ' size in the loop.
      oCldStwo.RipartisciTaglieQuantitaRagg(strSQLRipartisciTaglieRagg, dtr, dsMoveOrd)

      For nIntMovimFor = 0 To dsMoveOrd.Tables("MOVORD").Rows.Count - 1

        nQuant = NTSCDec(dsMoveOrd.Tables("MOVORD").Rows(nIntMovimFor).Item("mo_quant"))

        Select Case nNumeroTaglie

          ' Each rule shares the full blocks of 3 per size equally, here blocks of 6 with 3 per
          ' size. It then hands the remainder out in steps of up to 3. Example: 10 has 6 in blocks
          ' and 4 left, so dMisura1 gets 3 + 1 = 4 and dMisura2 gets 3 + 3 = 6.
          Case 2
            'Da 3 a 6 taglie: 1^ taglia da 6 in 6; 1^ misura intera nel caso di multipli pari a 6; 
            'Ultima taglia da 6 a 3
            If nQuant Mod 6 <> 0 Then

              If nQuant - Fix(nQuant / 6) * 6 <= 6 And nQuant - Fix(nQuant / 6) * 6 > 3 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 6) * 6) / 2) + (nQuant - ((Fix(nQuant / 6) * 6)) - 3)
              ElseIf nQuant - Fix(nQuant / 6) * 6 > 6 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 6) * 6) / 2) + 3
              Else
                dMisura1 = dMisura1 + ((Fix(nQuant / 6) * 6) / 2)
              End If

            Else

              dMisura1 = dMisura1 + (nQuant / 2)

            End If

            ' A remainder under 3 goes wholly to dMisura2. For 8, dMisura2 gets 3 + 2 = 5 and
            ' dMisura1 gets 3.
            If nQuant Mod 6 <> 0 Then
              If nQuant - Fix(nQuant / 6) * 6 < 3 Then
                dMisura2 = dMisura2 + nQuant - (Fix(nQuant / 6) * 6) + (Fix(nQuant / 6) * 6 / 2)
              Else
                dMisura2 = dMisura2 + ((Fix(nQuant / 6) * 6) / 2) + 3

              End If
            Else
              dMisura2 = dMisura2 + (nQuant / 2)
            End If

          ' Blocks of 9, three per size. Example: 13 leaves a remainder of 4, giving dMisura1 3,
          ' dMisura2 3 + 3 = 6 and dMisura3 3 + 1 = 4, for a total of 13.
          Case 3
            If nQuant Mod 9 <> 0 Then

              If nQuant - Fix(nQuant / 9) * 12 < 9 And nQuant - Fix(nQuant / 9) * 9 > 6 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 9) * 9) / 3) + (nQuant - (Fix(nQuant / 9) * 9) - 6)
              ElseIf nQuant - Fix(nQuant / 9) * 9 > 6 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 9) * 9) / 3) + 3
              Else
                dMisura1 = dMisura1 + ((Fix(nQuant / 9) * 9) / 3)
              End If

            Else

              dMisura1 = dMisura1 + (nQuant / 3)

            End If

            If nQuant Mod 9 <> 0 Then
              If nQuant - Fix(nQuant / 9) * 9 < 3 Then
                dMisura2 = dMisura2 + (nQuant - (Fix(nQuant / 9) * 9)) + ((Fix(nQuant / 9) * 9) / 3)
              Else
                dMisura2 = dMisura2 + ((Fix(nQuant / 9) * 9) / 3) + 3
              End If
            Else
              dMisura2 = dMisura2 + (nQuant / 3)
            End If

            If nQuant Mod 9 <> 0 Then
              If nQuant - Fix(nQuant / 9) * 9 <= 6 And nQuant - Fix(nQuant / 9) * 9 > 3 Then
                dMisura3 = dMisura3 + ((Fix(nQuant / 9) * 9) / 3) + (nQuant - (Fix(nQuant / 9) * 9) - 3)
              ElseIf nQuant - Fix(nQuant / 9) * 9 > 6 Then
                dMisura3 = dMisura3 + ((Fix(nQuant / 9) * 9) / 3) + 3
              Else
                dMisura3 = dMisura3 + ((Fix(nQuant / 9) * 9) / 3)
              End If
            Else
              dMisura3 = dMisura3 + (nQuant / 3)
            End If

          ' Blocks of 12, three per size. The remainder fills dMisura3 first, then dMisura2,
          ' dMisura4 and dMisura1. Example: 29 has 24 in blocks (6 each) and a remainder of 5,
          ' giving 6, 8, 9 and 6 in size order, for a total of 29.
          Case 4
            'Da 4 a 7 taglie: 1^ taglia da 12 in 12; 1^ misura intera nel caso di multipli pari a 12; 
            'Penultima taglia sarà: ultima + 3 e ultima misura sarà: penultima taglia + 3
            '2^ taglia: quantita + quantita/4 e la 2^ misura intera sarà quantita/2
            If nQuant Mod 12 <> 0 Then

              If nQuant - Fix(nQuant / 12) * 12 < 12 And nQuant - Fix(nQuant / 12) * 12 > 9 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 12) * 12) / 4) + nQuant - (Fix(nQuant / 12) * 12) - 9
              ElseIf nQuant - Fix(nQuant / 12) * 12 > 9 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 12) * 12) / 4) + 3
              Else
                dMisura1 = dMisura1 + ((Fix(nQuant / 12) * 12) / 4)
              End If

            Else
              dMisura1 = dMisura1 + nQuant / 4
            End If

            If nQuant Mod 12 <> 0 Then
              If nQuant - Fix(nQuant / 12) * 12 <= 6 And nQuant - Fix(nQuant / 12) * 12 > 3 Then
                dMisura2 = dMisura2 + ((Fix(nQuant / 12) * 12) / 4) + nQuant - (Fix(nQuant / 12) * 12) - 3
              ElseIf nQuant - Fix(nQuant / 12) * 12 > 6 Then
                dMisura2 = dMisura2 + ((Fix(nQuant / 12) * 12) / 4) + 3
              Else
                dMisura2 = dMisura2 + ((Fix(nQuant / 12) * 12) / 4)
              End If
            Else
              dMisura2 = dMisura2 + nQuant / 4
            End If

            If nQuant Mod 12 <> 0 Then
              If nQuant - Fix(nQuant / 12) * 12 < 3 Then
                dMisura3 = dMisura3 + nQuant - (Fix(nQuant / 12) * 12) + ((Fix(nQuant / 12) * 12) / 4)
              Else
                dMisura3 = dMisura3 + (Fix(nQuant / 12) * 12) / 4 + 3
              End If
            Else
              dMisura3 = dMisura3 + nQuant / 4
            End If

            If nQuant Mod 12 <> 0 Then
              If nQuant - Fix(nQuant / 12) * 12 < 9 And nQuant - Fix(nQuant / 12) * 12 > 6 Then
                dMisura4 = dMisura4 + ((Fix(nQuant / 12) * 12) / 4) + nQuant - (Fix(nQuant / 12) * 12) - 6
              ElseIf nQuant - Fix(nQuant / 12) * 12 > 6 Then
                dMisura4 = dMisura4 + ((Fix(nQuant / 12) * 12) / 4) + 3
              Else
                dMisura4 = dMisura4 + ((Fix(nQuant / 12) * 12) / 4)
              End If
            Else
              dMisura4 = dMisura4 + (nQuant / 4)
            End If


          ' Blocks of 15, three per size. The remainder fills dMisura3 first, then dMisura4,
          ' dMisura2, dMisura5 and dMisura1. Example: 20 has 15 in blocks (3 each) and a remainder
          ' of 5, giving 3, 3, 6, 5 and 3 in size order, for a total of 20.
          Case 5
            'Da 4 a 8 taglie: 1^ taglia da 15 in 15; 1^ misura intera nel caso di multipli pari a 15; 
            'Penultima taglia sarà: ultima + 3 e ultima misura sarà: penultima taglia + 3
            '2^ taglia: quantita + quantita/5 e la 2^ misura intera sarà quantita/2
            If nQuant Mod 15 <> 0 Then

              If nQuant - Fix(nQuant / 15) * 15 < 15 And nQuant - Fix(nQuant / 15) * 15 > 12 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 15) * 15) / 5) + nQuant - (Fix(nQuant / 15) * 15) - 12
              ElseIf nQuant - Fix(nQuant / 15) * 15 > 12 Then
                dMisura1 = dMisura1 + ((Fix(nQuant / 15) * 15) / 5) + 3
              Else
                dMisura1 = dMisura1 + ((Fix(nQuant / 15) * 15) / 5)
              End If

            Else
              dMisura1 = dMisura1 + (nQuant / 5)
            End If

            If nQuant Mod 15 <> 0 Then
              If nQuant - Fix(nQuant / 15) * 15 < 9 And nQuant - Fix(nQuant / 15) * 15 > 6 Then
                dMisura2 = dMisura2 + ((Fix(nQuant / 15) * 15) / 5) + nQuant - (Fix(nQuant / 15) * 15) - 6
              ElseIf nQuant - Fix(nQuant / 15) * 15 > 6 Then
                dMisura2 = dMisura2 + ((Fix(nQuant / 15) * 15) / 5) + 3
              Else
                dMisura2 = dMisura2 + ((Fix(nQuant / 15) * 15) / 5)
              End If
            Else
              dMisura2 = dMisura2 + (nQuant / 5)
            End If

            If nQuant Mod 15 <> 0 Then
              If nQuant - Fix(nQuant / 15) * 15 < 3 Then
                dMisura3 = dMisura3 + nQuant - (Fix(nQuant / 15) * 15) + ((Fix(nQuant / 15) * 15) / 5)
              Else
                dMisura3 = dMisura3 + ((Fix(nQuant / 15) * 15) / 5) + 3
              End If
            Else
              dMisura3 = dMisura3 + (nQuant / 5)
            End If

            If nQuant Mod 15 <> 0 Then
              If nQuant - Fix(nQuant / 15) * 15 <= 6 And nQuant - Fix(nQuant / 15) * 15 > 3 Then
                dMisura4 = dMisura4 + ((Fix(nQuant / 15) * 15) / 5) + (nQuant - (Fix(nQuant / 15) * 15) - 3)
              ElseIf nQuant - Fix(nQuant / 15) * 15 > 6 Then
                dMisura4 = dMisura4 + ((Fix(nQuant / 15) * 15) / 5) + 3
              Else
                dMisura4 = dMisura4 + ((Fix(nQuant / 15) * 15) / 5)
              End If
            Else
              dMisura4 = dMisura4 + (nQuant / 5)
            End If

            If nQuant Mod 15 <> 0 Then
              If nQuant - Fix(nQuant / 15) * 15 < 12 And nQuant - Fix(nQuant / 15) * 15 > 9 Then
                dMisura5 = dMisura5 + ((Fix(nQuant / 15) * 15) / 5) + nQuant - (Fix(nQuant / 15) * 15) - 9
              ElseIf nQuant - Fix(nQuant / 15) * 15 > 9 Then
                dMisura5 = dMisura5 + ((Fix(nQuant / 15) * 15) / 5) + 3
              Else
                dMisura5 = dMisura5 + ((Fix(nQuant / 15) * 15) / 5)
              End If
            Else
              dMisura5 = dMisura5 + (nQuant / 5)
            End If

          ' Also reached for a count of 1 or any count above 5, so such items keep their whole
          ' quantity in dMisura1.
          Case Else
            'Taglia "singola"
            dMisura1 = dMisura1 + nQuant

        End Select

      Next

      ' Any failure in this block is ignored, so the size split above is kept. strMateriale,
      ' strGesvar and dQuantita start empty here, so a failing step leaves only what this call
      ' read, never the values of an earlier call.
      strMateriale = ""
      strGesvar = ""
      dQuantita = 0
      Try

        ' Loads the grouped material data. Rows(0) is read without checking the row count, so an
        ' empty result throws and the inner Catch absorbs it, leaving the three fields at their
        ' reset values.
        oCldStwo.TaglieQuantitaRagg(strSQLTaglieRagg, dtr, dsTaglieRagg)

        strMateriale = NTSCStr(dsTaglieRagg.Tables("MOVORD").Rows(0)("desmateriale")) + NTSCStr(dsTaglieRagg.Tables("MOVORD").Rows(0)("desMaterialeInt"))
        strGesvar = NTSCStr(dsTaglieRagg.Tables("MOVORD").Rows(0)("GESVAR"))

        ' Looks up the article whose code is in the Materiale column, to read its ar_gesvar flag
        ' and an_descr1.
        oCldStwo.GetArticoVar(strDittaCorrente, NTSCStr(dsTaglieRagg.Tables("MOVORD").Rows(0)("Materiale")), dsArticoVar)

        If dsArticoVar.Tables("ARTICO").Rows.Count > 0 Then

          ' When ar_gesvar is N, the description is rebuilt from three parts joined by spaces: the
          ' Materiale code from the first movement row, the joined material descriptions, and
          ' an_descr1.
          If NTSCStr(dsArticoVar.Tables("ARTICO").Rows(0)("ar_gesvar")) = "N" Then

            strMateriale = NTSCStr(dsMoveOrd.Tables("MOVORD").Rows(0)("Materiale")) + " " + strMateriale + _
             " " + NTSCStr(dsArticoVar.Tables("ARTICO").Rows(0)("an_descr1"))

          End If

        End If

        ' Read last, so a failure in any earlier step leaves dQuantita at 0 even when strMateriale
        ' was already filled.
        dQuantita = NTSCDec(dsTaglieRagg.Tables("MOVORD").Rows(0)("QUANTITA"))

      Catch ex As Exception

      End Try

    Catch ex As Exception

      ' Failures outside the inner block, such as a missing MOVORD table in dsMoveOrd, go to
      ' GestError with the error log file. The dMisura totals may then hold only the rows added
      ' before the failure.
      GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)

    End Try

  End Sub

  ''' <summary>
  ''' Fills dttScad through GetDataBnorconf using strQuery and strSelectEx. Returns True only when
  ''' the data call succeeds and at least one row comes back.
  ''' </summary>
  Public Overridable Function GetDatiOrd(ByRef dttScad As DataTable) As Boolean

    Try

      If Not oCldStwo.GetDataBnorconf(strDittaCorrente, strQuery, strSelectEx, dttScad) Then Return False

      If dttScad.Rows.Count = 0 Then Return False

      Return True

    Catch ex As Exception
      ' GestErrorCallThrow chooses between rethrowing as NTSException and raising a remote event.
      ' On the event path the function ends without a Return, so it yields False.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try

  End Function

  ''' <summary>
  ''' Same contract as GetDatiOrd, but the rows come from GetDataBnpaboll, with the same False
  ''' results for a failed call or an empty table.
  ''' </summary>
  Public Overridable Function GetDatiParc(ByRef dttScad As DataTable) As Boolean

    Try

      If Not oCldStwo.GetDataBnpaboll(strDittaCorrente, strQuery, strSelectEx, dttScad) Then Return False

      If dttScad.Rows.Count = 0 Then Return False

      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try

  End Function

End Class
