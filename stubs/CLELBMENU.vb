' Sostituto dell'entity comune CLELBMENU del framework (l'oCleComm che il programma chiamante passa a
' CLE__STWO): lettura dell'organigramma della ditta (LegOrgaDitt) e registrazione dei documenti generati
' come allegati (ScriviAllole). Il chiamante la crea e chiama Init come per le altre entity.
Public Class CLELBMENU
    Inherits CLE__BASE

    Public oCldComm As CLDLBMENU                    ' Accesso al database della ditta

    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScript As INT__SCRIPT, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Try
            MyBase.Init(App, oScript, bRemoting, strRemoteServer, strRemotePort)
            oCldComm = New CLDLBMENU
            Return oCldComm.Init(oApp)

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    Public Overridable Function LegOrgaDitt(ByVal strDitta As String, ByVal strCodice As String, ByVal bPar As Boolean, ByRef strDescr As String, ByRef strErr As String) As Boolean
        ' La persona dell'organigramma della ditta (organig senza conto ne' lead) con quel codice:
        ' il nome in strDescr (bPar: i chiamanti passano sempre False, qui senza effetto)
        Dim dttOrga As DataTable
        Try
            dttOrga = oCldComm.ApriTabella("SELECT og_descont FROM organig WHERE codditt = @p0 AND og_conto = 0 AND COALESCE(og_codlead, 0) = 0 AND og_progr = @p1", strDitta, strCodice)
            If dttOrga.Rows.Count = 0 Then
                strDescr = ""
                strErr = oApp.Tr(Me, 639013771408852261, "Codice " & strCodice & " inesistente nell'organigramma della ditta")
                Return False
            End If
            strDescr = CLN__STD.NTSCStr(dttOrga.Rows(0)("og_descont"))
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    Public Overridable Function ScriviAllole(ByVal strDitta As String, ByVal strNomProg As String, ByVal strTipoCod As String, ByVal strTipoAll As String, _
                                             ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nVers As Integer, _
                                             ByVal lConto As Integer, ByVal lRiga As Integer, ByVal strCodart As String, ByVal lCodcomm As Integer, ByVal lCodtask As Integer, _
                                             ByVal strDescr As String, ByVal strNote As String, ByVal bDocumento As Boolean, ByVal strFile As String, _
                                             ByVal lCodlead As Integer, ByVal lCodoppo As Integer, ByVal lCodchia As Integer, ByVal lCodcract As Integer) As Boolean
        ' Registra il documento generato come allegato del suo record: una riga di allole con i valori
        ' ricevuti, al_progr il progressivo successivo della ditta
        Try
            oCldComm.Esegui("INSERT INTO allole (codditt, al_progr, al_nomprog, al_tipocod, al_tipoall, al_tipork, al_anno, al_serie, al_numdoc, al_vers," & _
                            " al_conto, al_riga, al_codart, al_codcomm, al_codtask, al_descr, al_note, al_documento, al_file, al_codlead, al_codoppo, al_codchia, al_codcract)" & _
                            " SELECT @p0, COALESCE(MAX(al_progr), 0) + 1, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17," & _
                            " @p18, @p19, @p20, @p21 FROM allole WHERE codditt = @p0", _
                            strDitta, strNomProg, strTipoCod, strTipoAll, strTipork, nAnno, strSerie, lNumdoc, nVers, lConto, lRiga, strCodart, lCodcomm, lCodtask, _
                            strDescr, strNote, IIf(bDocumento, "S", "N"), strFile, lCodlead, lCodoppo, lCodchia, lCodcract)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

End Class
