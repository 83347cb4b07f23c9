Imports SytaVan.CLN__STD
Imports System.IO
Imports Microsoft.Office

Partial Public Class CLE__STWO
    Inherits CLE__WORD

    ''' <summary>
    ''' Runs once for each row read. For "S" it updates the interest and totals for the current
    ''' document. For "C" and "M" it assigns opportunity, CRM activity, lead and contact-type
    ''' numbers into the xx_ columns of the row.
    ''' </summary>
    Public Overrides Sub StampaWordAfterReadRow(ByRef dttTable As DataTable, ByVal nRow As Integer)
        Dim dtrRow As DataRow
        Dim strTipocl As String
        Dim strTipoAtt As String
        Dim dttLead As New DataTable
        Dim dsCract As DataSet = Nothing
        Dim dsTabtaco As DataSet = Nothing
        Dim bIsInteressi As Boolean
        Dim lCodStawck As Integer
        Dim lCodLead As Integer
        Dim lCodTaco As Integer
        Dim strPerson As String = ""

        bIsInteressi = False
        Try
            dtrRow = dttTable.Rows(nRow)
            If (dttTable.Columns.Contains("an_tipo") And dttTable.Columns.Contains("sc_darave")) Then
                If (NTSCStr(dtrRow("an_tipo")) = "C" And NTSCStr(dtrRow("sc_darave")) = "A") Or (NTSCStr(dtrRow("an_tipo")) = "F" And NTSCStr(dtrRow("sc_darave")) = "D") Then
                    bIsInteressi = True
                End If
            End If

            If strTipork = "S" Then
                'Questa funzione va bene per entrambi i casi ma setta anche delle variabili statiche che rimangono impostate
                'anche nei cicli successivi, quindi verrebbero aggiunti piu volte gli interessi nel caso di SOLLECITATI e MULTIPLI
                'anche se in realtà stampa bene la pagina. Verrebbe falsata la variabile $INTERESSI che serve perchè viene utilizzan
                'in varie pagine del report.
                If nDocOld <> NumeroDocumento Then
                    nDocOld = NumeroDocumento
                    lProg = lProg + 1
                    dInteressi = 0
                    dTotale = 0
                    dTotaleInt = 0
                    dTotaleIns = 0
                    dInteressiVal = 0
                    dTotaleVal = 0
                    dTotaleIntVal = 0
                    dSpeinsoVal = 0
                    dTotaleInsVal = 0
                    dTotaleRate = 0
                    dTotaleRateVal = 0
                End If
                If bCalcolaInteressi Then
                    ' Reset for each row, so a row that is not overdue does not carry the previous
                    ' row's interest into the totals.
                    dInteressi = 0
                    ' Interest accrues only when the calculation date is after the due date. On or
                    ' before the due date the row's interest stays 0.
                    If (DateDiff("d", NTSCDate(dttTable.Rows(nRow)("sc_datsca")), dtStswDataCalc) > 0) Then
                        If bIsInteressi Then
                            ' Simple interest on the overdue amount: amount times days late times
                            ' annual percentage, divided by 36500 (365 days times 100). For
                            ' example, 1000 at 5% and 30 days late gives 1000 * 30 * 5 / 36500 =
                            ' 4.11, rounded to the decimals from TrovaNdec(0). Customer rows in
                            ' avere and supplier rows in dare have their sign flipped, so they
                            ' accrue positive interest.
                            dInteressi = Math.Round(((NTSCDec(dtrRow("sc_importoda")) * -1 * (DateDiff("d", NTSCDate(dtrRow("sc_datsca")), dtStswDataCalc))) * dStswPercInt / 36500), oCldStwo.TrovaNdec(0))
                        Else
                            dInteressi = Math.Round(((NTSCDec(dtrRow("sc_importoda")) * (DateDiff("d", NTSCDate(dtrRow("sc_datsca")), dtStswDataCalc))) * dStswPercInt / 36500), oCldStwo.TrovaNdec(0))
                        End If
                    End If
                End If
                If bIsInteressi Then
                    ' dTotale runs across all rows of the same document: amount plus collection
                    ' fees plus interest, with the same sign rule as the interest.
                    dTotale = dTotale + (NTSCDec(dtrRow("sc_importoda")) * -1 + NTSCDec(dtrRow("sc_speins")) * -1 + dInteressi)
                    dTotaleRate = dTotaleRate + (NTSCDec(dtrRow("sc_importoda")) * -1)
                Else
                    dTotale = dTotale + (NTSCDec(dtrRow("sc_importoda")) + NTSCDec(dtrRow("sc_speins")) + dInteressi)
                    dTotaleRate = dTotaleRate + NTSCDec(dtrRow("sc_importoda"))
                End If

                ' dTotaleInt sums the interest of every row of the document, while dTotaleIns is
                ' overwritten and holds only the current row's amount plus fees.
                dTotaleInt = dTotaleInt + dInteressi
                If bIsInteressi Then
                    dTotaleIns = NTSCDec(dtrRow("sc_importoda")) * -1 + NTSCDec(dtrRow("sc_speins")) * -1
                Else
                    dTotaleIns = NTSCDec(dtrRow("sc_importoda")) + NTSCDec(dtrRow("sc_speins"))
                End If

                ' Currency totals move only for rows with a currency code. Otherwise they keep the
                ' zero set when the document changed.
                If NTSCInt(dttTable.Rows(nRow)("sc_codvalu")) <> 0 Then
                    If bCalcolaInteressi Then
                        dInteressiVal = 0
                        If (DateDiff("d", NTSCDate(dttTable.Rows(nRow)("sc_datsca")), dtStswDataCalc) > 0) Then
                            If bIsInteressi Then
                                ' The currency interest uses the same formula as the domestic
                                ' interest on sc_impvalda but is left unrounded.
                                dInteressiVal = (NTSCDec(dtrRow("sc_impvalda")) * -1 * (DateDiff("d", NTSCDate(dtrRow("sc_datsca")), dtStswDataCalc))) * dStswPercInt / 36500
                            Else
                                dInteressiVal = (NTSCDec(dtrRow("sc_impvalda")) * (DateDiff("d", NTSCDate(dtrRow("sc_datsca")), dtStswDataCalc))) * dStswPercInt / 36500
                            End If
                        End If
                    End If
                    dTotaleIntVal = dTotaleIntVal + dInteressiVal
                    If bIsInteressi Then
                        ' The collection fees are converted with the row's currency, registration
                        ' date and exchange rate before being added to the currency total.
                        dSpeinsoVal = oCldComm.ConvImpEur(False, NTSCDec(dtrRow("sc_speins")) * -1, NTSCInt(dtrRow("sc_codvalu")), NTSCDate(dtrRow("sc_datreg")), NTSCDec(dtrRow("sc_cambio")), False)
                        dTotaleInsVal = NTSCDec(dtrRow("sc_impvalda")) * -1 + dSpeinsoVal
                        dTotaleVal = dTotaleVal + (NTSCDec(dtrRow("sc_impvalda")) * -1 + dSpeinsoVal + dInteressiVal)
                        dTotaleRateVal = dTotaleRateVal + NTSCDec(dtrRow("sc_impvalda")) * -1
                    Else
                        dSpeinsoVal = oCldComm.ConvImpEur(False, NTSCDec(dtrRow("sc_speins")), NTSCInt(dtrRow("sc_codvalu")), NTSCDate(dtrRow("sc_datreg")), NTSCDec(dtrRow("sc_cambio")), False)
                        dTotaleInsVal = NTSCDec(dtrRow("sc_impvalda")) + dSpeinsoVal
                        dTotaleVal = dTotaleVal + (NTSCDec(dtrRow("sc_impvalda")) + dSpeinsoVal + dInteressiVal)
                        dTotaleRateVal = dTotaleRateVal + NTSCDec(dtrRow("sc_impvalda"))
                    End If
                End If
            End If
            If strTipork = "C" Or strTipork = "M" Then
                ' Set before any early return, so every CRM row has a value in xx_lcodoppo.
                dttTable.Rows(nRow)("xx_lcodoppo") = 0
                ' With all three CRM options off, no numbers are assigned and the row keeps only
                ' xx_lcodoppo = 0.
                If Not bStawGeneraOpportunStwo And Not bStawGeneraCractStwo And Not bStawScriviCractStwo Then
                    Return
                End If
                ' Not binds only to the first comparison, so "M" always takes the lead from the
                ' row, and "C" looks the lead up from the account only when strElseTipocl is "C".
                If Not strElseTipocl = "C" Or strTipork = "M" Then
                    'daGio lo facciamo puntare sempre sul Conto e non sul Lead. L'ho fatto per gli utenti che peravano sull'
                    'aggancio per LEAD, per cui anche impostando Tipo NTS e Tipo OFF avrebbero associato tutto ad un Lead anche se presente anche il CONTO a monte.
                    'Se uno vuole farlo per Lead gli basta lasciare libero il CONTO ed impostare nel Barcode del Lead il Codice del LEAD stesso.
                    lCodLead = NTSCInt(dttTable.Rows(nRow)("le_codlead"))
                Else
                    lCodLead = oCldStwo.CercaLeadDaConto(strDittaCorrente, "C", NTSCInt(dttTable.Rows(nRow)("an_conto")),
                                                   0, lModuliDittaDittStwo, lModuliExtDittaDittStwo, lModuliSupDittaDittStwo)
                End If
                lCodTaco = 0

                ' Only when the recipient-role check is on without the contact-with-role check is
                ' the contact name taken from og_descont.
                If bStawckRuolodestStwo And Not bStawckDestconruoloStwo Then
                    strPerson = NTSCStr(dttTable.Rows(nRow)("og_descont"))
                Else
                    If (strTipork = "C") Then
                        oCldStwo.GetLeads(strDittaCorrente, lCodLead, dttLead)
                        If dttLead.Rows.Count > 0 Then
                            strPerson = NTSCStr(dttLead.Rows(0)("le_contatt"))
                        End If
                    Else
                        strPerson = NTSCStr(dttTable.Rows(nRow)("le_contatt"))
                    End If
                End If
                If bStawGeneraOpportunStwo Then
                    'Aggiorno il campo del LEG_NUMA (Prossimo numero opportunità)
                    'se è da rieseguire, anticipo l'aggiornamento e lo ritorno, altrimenti rimane in sqlite pendente
                    'ed il numero si salta.
                    'Anche l'aggiornamento del leg_numa lo faccio con la transazione fissa
                    lCodStawck = oCldStwo.LegNuma(strDittaCorrente, "C9", " ", 0, True)
                    lCodStawck = oCldStwo.AggNuma(strDittaCorrente, "C9", " ", 0, lCodStawck, True, True, "", Nothing)
                    dttTable.Rows(nRow)("xx_lcodoppo") = lCodStawck
                    dttTable.Rows(nRow)("xx_lcodlead") = lCodLead
                End If
                If bStawGeneraCractStwo Then
                    'Aggiorno il campo del LEG_NUMA (Prossimo numero contatti crm)
                    'se è da rieseguire, anticipo l'aggiornamento e lo ritorno, altrimenti rimane in sqlite pendente
                    'ed il numero si salta.
                    'Anche l'aggiornamento del leg_numa lo faccio con la transazione fissa
                    lCodStawck = oCldStwo.LegNuma(strDittaCorrente, "C7", " ", 0, True)
                    lCodStawck = oCldStwo.AggNuma(strDittaCorrente, "C7", " ", 0, lCodStawck, True, True, "", Nothing)
                    dttTable.Rows(nRow)("xx_lcodcract") = lCodStawck
                    dttTable.Rows(nRow)("xx_persona") = strPerson
                    dttTable.Rows(nRow)("xx_lcodlead") = lCodLead
                End If
                If Not bStawScriviCractStwo Then
                    Return
                End If
                lCodStawck = 0
                'MODELLO DI LETTERA
                'se c'è uno lcodcrac proviamo a reperirlo ma se è da eseguire?
                'non posso ritornare lo stesso valore sempre sennò mi duplica i record del carrello
                'lo devo ritornare solo una volta anche se devo ri-eseguire lo script. (altrimenti continua ad aggiungere sul carrello per ogni azione menu')
                'Questo codice dovrebbe garantire anche se non viene sbiancata la tabella temporanea del carrello.
                If strElseTipocl = "C" Then
                    strTipocl = NTSCStr(dttTable.Rows(nRow)("an_usaem"))
                Else
                    strTipocl = NTSCStr(dttTable.Rows(nRow)("le_usaem"))
                End If
                ' A single space means no forced send type, so the recipient's own flag from the
                ' account or the lead decides.
                If strSendTipoStwo = " " Then
                    strTipoAtt = strTipocl
                Else
                    strTipoAtt = strSendTipoStwo
                End If
                ' "S" maps to "E". Every other value, including a blank one, maps to "F".
                strTipoAtt = NTSCStr(IIf(strTipoAtt = "S", "E", "F"))
                ' "-1" marks the row as undecided until it is set to "1" (new activity number) or
                ' "0".
                dttTable.Rows(nRow)("xx_bnewcract") = "-1"
                strTipocl = strTipoAtt
                Dim cStawsta As String = "D"
                If Not lCodStawck = 0 Then
                    oCldStwo.GetCract(strDittaCorrente, lCodStawck, dsCract)
                    If dsCract.Tables("CRACT").Rows.Count > 0 Then
                        strTipocl = NTSCStr(dsCract.Tables("CRACT").Rows(0)("tb_tipolc"))
                        cStawsta = NTSCStr(dsCract.Tables("CRACT").Rows(0)("CA_STATUS"))
                    Else
                        strTipocl = strTipoAtt
                        cStawsta = "D"
                    End If
                End If
                ' The first TABTACO row for the activity type supplies the contact type. With no
                ' row, the contact type is 0.
                oCldStwo.GetTabtaco(strDittaCorrente, strTipoAtt, dsTabtaco)
                If dsTabtaco.Tables("TABTACO").Rows.Count > 0 Then
                    lCodTaco = NTSCInt(dsTabtaco.Tables("TABTACO").Rows(0)("tb_codtaco"))
                Else
                    lCodTaco = 0
                End If
                If cStawsta <> "D" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128529964570856705, "Mail già inviata (o ordine già emesso) a fronte dell'attività indicata in testata!")))
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128532461870942179, "Attenzione ! non è stato possibile registrare l'attività CRM per il lead |" & lCodLead & "|")))
                    Return
                End If
                If strTipoAtt <> strTipocl Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128529965095169745, "Tipo attività non compatibile con il contesto ..... di registrazione automatica attività!")))
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128532588163644867, "Attenzione ! non è stato possibile registrare l'attività CRM per il lead |" & lCodLead & "|")))
                    Return
                End If
                'se lo stawck è vuoto aggiorno il leg_numa e aggiungo il progressivo del crm
                If lCodStawck = 0 Then
                    'Aggiorno il campo del LEG_NUMA (Prossimo numero contatti crm)
                    'se è da rieseguire, anticipo l'aggiornamento e lo ritorno, altrimenti rimane in sqlite pendente
                    'ed il numero si salta.
                    'Anche l'aggiornamento del leg_numa lo faccio con la transazione fissa
                    lCodStawck = oCldStwo.LegNuma(strDittaCorrente, "C7", " ", 0, True)
                    lCodStawck = oCldStwo.AggNuma(strDittaCorrente, "C7", " ", 0, lCodStawck, True, True, "", Nothing)
                    dttTable.Rows(nRow)("xx_bnewcract") = "1"
                Else
                    dttTable.Rows(nRow)("xx_bnewcract") = "0"
                End If
                dttTable.Rows(nRow)("xx_lcodcrac") = lCodStawck
                dttTable.Rows(nRow)("xx_lcodlead") = lCodLead
                dttTable.Rows(nRow)("xx_lcodtaco") = lCodTaco
            End If
        Catch ex As Exception
            ' Any error is rethrown wrapped in an NTSException, so the caller's row loop stops.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Sub
    ''' <summary>
    ''' Returns the Word template for the row. For "S" it picks the template by template type
    ''' (strParams(0)), language (an_codling) and reminder number (strParams(1)), checks it and
    ''' returns "" when it cannot be used.
    ''' </summary>
    Public Overrides Function SetNomeFileDot(ByVal strFileDotDefault As String, ByRef dttTable As DataTable, ByVal nRow As Integer, ByRef strParams() As String) As String
        Dim strOutPut As String = strFileDotDefault
        Dim dttDotProp As New DataTable
        Dim i As Integer = 0
        Dim strDotDir As String = oApp.OfficeDir

        Try

            ' Reduces the default template path to its folder. For example,
            ' "C:\Dot\Base\lettera.dot" gives "C:\Dot\Base". The default is expected to be a full
            ' path that contains at least one backslash.
            If strFileDotDefault.Trim <> "" Then
                strDotDir = strFileDotDefault.Trim
                If Right(strDotDir, 1) = "\" Then strDotDir = strDotDir.Substring(0, strDotDir.Length - 1)
                Do While Not (Right(strDotDir, 1) = "\")
                    strDotDir = strDotDir.Substring(0, strDotDir.Length - 1)
                Loop
                strDotDir = strDotDir.Substring(0, strDotDir.Length - 1)
            End If


            If strTipork = "S" Then
                'caso sollecito o comunicazione (ctrl+O)
                If strParams IsNot Nothing Then
                    If Not (oCldStwo.BncgstscGetNomeFileModello(strDittaCorrente, NTSCInt(strParams(0)), NTSCInt(dttTable.Rows(nRow)("an_codling").ToString), NTSCInt(strParams(1)), strOutPut)) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260318802316000, "Impossibile trovare il modello di Microsoft Word corrispondente ai seguenti dati:" & vbCrLf & "Codice Tipo modello: |" & strParams(0) & "|" & vbCrLf & "Codice Lingua: |" & dttTable.Rows(nRow)("an_codling").ToString & "|" & vbCrLf & "Numero Sollecito: |" & strParams(1) & "|")))
                        ' An empty result tells the caller no template is available for this row.
                        Return ""
                    Else
                        ' A bare file name, with no drive colon and no UNC "\\", is placed in the
                        ' template folder. For example, "sollecito.dot" becomes
                        ' "C:\Dot\Base\sollecito.dot".
                        If (strOutPut <> "") And (InStr(strOutPut, ":") = 0) And (InStr(strOutPut, "\\") = 0) Then
                            strOutPut = strDotDir & "\" & strOutPut
                        End If
                        If Not (File.Exists(strOutPut)) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738054015775966, "Impossibile trovare il modello di Microsoft Word |" & strOutPut & "| corrispondente ai seguenti dati:" & vbCrLf & "Codice Tipo modello: |" & strParams(0) & "|" & vbCrLf & "Codice Lingua: |" & dttTable.Rows(nRow)("an_codling").ToString & "|" & vbCrLf & "Numero Sollecito: |" & strParams(1) & "|")))
                            Return ""
                        End If
                    End If
                End If
                ' A template whose MODELLO property is not BNCGSTSC (case-insensitive) is refused.
                ' A template with no MODELLO property passes.
                GetProprietaDot(strOutPut, dttDotProp)
                For i = 0 To dttDotProp.Rows.Count - 1
                    If dttDotProp.Rows(i)("Codice").ToString = "MODELLO" Then
                        If dttDotProp.Rows(i)("valore").ToString.ToUpper <> "BNCGSTSC" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738053308716046, "Il modello di word selezionato (|" & strOutPut & "|) non può essere utilizzato con questo programma.")))
                            Return ""
                        End If
                    End If
                Next
                Return strOutPut
            End If

            ' Other report types keep the default template unchanged.
            Return strOutPut
        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error either propagates or is only reported,
            ' and the default template is returned.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return strFileDotDefault
        End Try
    End Function
End Class
