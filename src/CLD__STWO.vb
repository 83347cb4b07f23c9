' Strato dati BD__STWO di CLE__STWO: le estrazioni dei programmi chiamanti (GetData*), le scritture del
' CRM (opportunita' e attivita'), i solleciti, le tabelle di lavoro del project management e le letture
' di supporto. Init, ValCodiceDb, GetSettingBus, LegNuma, AggNuma e TrovaNdec sono di CLD__BASE.
Public Class CLD__STWO
    Inherits CLD__BASE

#Region "Estrazioni dei programmi chiamanti"

    '-------------------------------------------------------------
    '--- BNCGSTSC: le rate della query del chiamante, solo quelle al livello di sollecito nSollec
    '--- (nSollec >= 0), con le righe di ogni conto una dopo l'altra
    '-------------------------------------------------------------
    Public Overridable Function GetDataBncgstsc(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByVal nSollec As Integer, ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Try
            strSQL = "SELECT * FROM (" & strQuery & ") AS q"
            If nSollec >= 0 Then strSQL &= " WHERE q.sc_sollec = @p0"
            strSQL &= " ORDER BY q.sc_conto, q.sc_datsca"

            strSelectEx = strSQL
            dttRis = ApriTabella(strSQL, nSollec)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNMGLSAR/BNMGSTLI: le righe del chiamante ordinate per strOrdinamento e, prima, per
    '--- strRaggruppamento quando si raggruppa
    '-------------------------------------------------------------
    Public Overridable Function GetDataBnmglsar(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByVal strOrdinamento As String, _
                                                ByVal strRaggruppamento As String, ByVal bRaggruppa As Boolean, ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Dim strOrderBy As String = ""
        Try
            ' I nomi delle colonne vengono dalle liste fisse dell'entity (RitornaOrdinamento/RitornaRaggruppamento)
            If bRaggruppa And strRaggruppamento.Trim <> "" Then strOrderBy = "q." & strRaggruppamento.Trim
            If strOrdinamento.Trim <> "" Then strOrderBy &= IIf(strOrderBy <> "", ", ", "").ToString & "q." & strOrdinamento.Trim

            strSQL = "SELECT * FROM (" & strQuery & ") AS q"
            If strOrderBy <> "" Then strSQL &= " ORDER BY " & strOrderBy

            strSelectEx = strSQL
            dttRis = ApriTabella(strSQL)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BN__LSEL: i clienti (strElseTipocl "C", an_conto) o i lead (le_codlead) della query del
    '--- chiamante, solo quelli della lista di selezione strCodLSel se indicata, con i referenti del
    '--- ruolo, le anagrafiche aggiuntive e le colonne di lavoro del CRM
    '-------------------------------------------------------------
    Public Overridable Function GetDataBn__lsel(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByVal bRuolodest As Boolean, _
                                                ByVal bDestconruolo As Boolean, ByVal strElseTipocl As String, ByVal bGestAnaExtAnagra As Boolean, _
                                                ByVal bGestAnaExtLeads As Boolean, ByVal strCodLSel As String, ByVal strCodruolo As String, ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Dim bLead As Boolean = (strElseTipocl <> "C")
        Dim strChiave As String = IIf(bLead, "le_codlead", "an_conto").ToString
        Dim dicParam As New Dictionary(Of String, Object)
        Try
            dicParam.Add("@ditta", strDitta)
            strSQL = SelectDestinatari(strQuery, bLead, bRuolodest, bDestconruolo, bGestAnaExtAnagra, bGestAnaExtLeads, strCodruolo, dicParam)

            ' Solo i destinatari della lista di selezione
            If CLN__STD.NTSCStr(strCodLSel).Trim <> "" Then
                strSQL &= " WHERE q." & strChiave & " IN (SELECT " & IIf(bLead, "ls_codlead", "ls_conto").ToString & _
                          " FROM listsel WHERE codditt = @ditta AND ls_codlsel = @codlsel)"
                dicParam.Add("@codlsel", strCodLSel)
            End If
            strSQL &= " ORDER BY q." & strChiave

            strSelectEx = strSQL
            dttRis = ApriTabellaPar(strSQL, dicParam)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNCRSTAM: i lead della query del chiamante, con referenti del ruolo, anagrafiche aggiuntive e
    '--- colonne di lavoro del CRM. nTipoQuery 0: la query filtra i destinatari (lead) e strOp_Oggetto,
    '--- se indicato, tiene quelli con un'opportunita' di quell'oggetto; altrimenti la query filtra le
    '--- attivita' (righe con ca_oggetto e le_codlead) e strCa_Oggetto, se indicato, tiene quelle di
    '--- quell'oggetto
    '-------------------------------------------------------------
    Public Overridable Function GetDataBncrstam(ByVal strDitta As String, ByRef strSelectEx As String, ByVal bRuolodest As Boolean, ByVal bDestconruolo As Boolean, _
                                                ByVal bGestAnaExtAnagra As Boolean, ByVal bGestAnaExtLeads As Boolean, ByVal strCodruolo As String, _
                                                ByVal nTipoQuery As Integer, ByVal strQuery As String, ByVal strOp_Oggetto As String, ByVal strCa_Oggetto As String, _
                                                ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Dim dicParam As New Dictionary(Of String, Object)
        Try
            dicParam.Add("@ditta", strDitta)
            strSQL = SelectDestinatari(strQuery, True, bRuolodest, bDestconruolo, bGestAnaExtAnagra, bGestAnaExtLeads, strCodruolo, dicParam)

            If nTipoQuery = 0 Then
                ' Destinatari: quelli con un'opportunita' dell'oggetto indicato
                If CLN__STD.NTSCStr(strOp_Oggetto).Trim <> "" Then
                    strSQL &= " WHERE EXISTS (SELECT 1 FROM opportun WHERE opportun.codditt = @ditta AND opportun.op_codlead = q.le_codlead" & _
                              " AND opportun.op_oggetto = @oggetto)"
                    dicParam.Add("@oggetto", strOp_Oggetto)
                End If
            Else
                ' Attivita': quelle dell'oggetto indicato
                If CLN__STD.NTSCStr(strCa_Oggetto).Trim <> "" Then
                    strSQL &= " WHERE q.ca_oggetto = @oggetto"
                    dicParam.Add("@oggetto", strCa_Oggetto)
                End If
            End If
            strSQL &= " ORDER BY q.le_codlead"

            strSelectEx = strSQL
            dttRis = ApriTabellaPar(strSQL, dicParam)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- SELECT comune di BN__LSEL e BNCRSTAM sulla query del chiamante (alias q), senza WHERE:
    '--- referenti (organig) del ruolo se bRuolodest (solo i destinatari che ne hanno uno se
    '--- bDestconruolo), campi delle anagrafiche aggiuntive di conto e lead, colonne di lavoro del CRM
    '--- scritte da StampaWordAfterReadRow e lette da GeneraOpportunCract e ScriviCract
    '-------------------------------------------------------------
    Public Overridable Function SelectDestinatari(ByVal strQuery As String, ByVal bLead As Boolean, ByVal bRuolodest As Boolean, ByVal bDestconruolo As Boolean, _
                                                     ByVal bGestAnaExtAnagra As Boolean, ByVal bGestAnaExtLeads As Boolean, ByVal strCodruolo As String, _
                                                     ByVal dicParam As Dictionary(Of String, Object)) As String
        Dim strCampi As String = "q.*"
        Dim strJoin As String = ""

        If bRuolodest Then
            strCampi &= ", og.og_descont"
            strJoin &= IIf(bDestconruolo, " INNER JOIN", " LEFT JOIN").ToString & " organig og ON og.codditt = @ditta AND og.og_ruolo = @codruolo AND " & _
                       IIf(bLead, "og.og_codlead = q.le_codlead", "og.og_conto = q.an_conto").ToString
            dicParam.Add("@codruolo", strCodruolo)
        End If

        ' Anagrafica aggiuntiva del conto: per un lead e' quella del conto a cui il lead e' legato
        If bGestAnaExtAnagra Then
            strCampi &= ", anx.anx_campo1, anx.anx_campo2, anx.anx_campo3"
            strJoin &= " LEFT JOIN anagext anx ON anx.codditt = @ditta AND anx.anx_conto = " & _
                       IIf(bLead, "(SELECT le_conto FROM leads WHERE leads.codditt = @ditta AND leads.le_codlead = q.le_codlead)", "q.an_conto").ToString
        End If

        ' Anagrafica aggiuntiva del lead: per un cliente e' quella del lead legato al conto
        If bGestAnaExtLeads Then
            strCampi &= ", lex.lex_campo1, lex.lex_campo2, lex.lex_campo3"
            strJoin &= " LEFT JOIN leadext lex ON lex.codditt = @ditta AND lex.lex_codlead = " & _
                       IIf(bLead, "q.le_codlead", "(SELECT MIN(le_codlead) FROM leads WHERE leads.codditt = @ditta AND leads.le_conto = q.an_conto)").ToString
        End If

        strCampi &= ", 0 AS xx_lcodoppo, 0 AS xx_lcodlead, 0 AS xx_lcodcract, '' AS xx_persona, '' AS xx_bnewcract, 0 AS xx_lcodcrac, 0 AS xx_lcodtaco"

        Return "SELECT " & strCampi & " FROM (" & strQuery & ") AS q" & strJoin
    End Function

    '-------------------------------------------------------------
    '--- Ordini, contratti, estratti conto e preventivi (tutti i programmi di GeneraFileBnorconf
    '--- tranne BNCRGSOF e BNPABOLL): le righe della query del chiamante
    '-------------------------------------------------------------
    Public Overridable Function GetDataBnorconf(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Try
            strSQL = "SELECT * FROM (" & strQuery & ") AS q"

            strSelectEx = strSQL
            dttRis = ApriTabella(strSQL)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNCRGSOF: le righe delle offerte della query del chiamante
    '-------------------------------------------------------------
    Public Overridable Function GetDataBncrgsof(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByRef dttRis As DataTable) As Boolean
        Return GetDataBnorconf(strDitta, strQuery, strSelectEx, dttRis)
    End Function

    '-------------------------------------------------------------
    '--- BNPABOLL: le righe delle parcelle della query del chiamante
    '-------------------------------------------------------------
    Public Overridable Function GetDataBnpaboll(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByRef dttRis As DataTable) As Boolean
        Return GetDataBnorconf(strDitta, strQuery, strSelectEx, dttRis)
    End Function

    '-------------------------------------------------------------
    '--- BNPMPROG: le righe delle commesse della query del chiamante (co_comme, co_conto, co_tipocomm,
    '--- co_stato e, con il project management (bModPm), pre_tipoprev e pre_stato), filtrate dai
    '--- parametri indicati; ogni riga riporta il codice documento (tb_codprog) e il protocollo
    '--- (xx_anno, xx_serie, xx_numero, xx_datcomp) da stampare
    '-------------------------------------------------------------
    Public Overridable Function GetDataBnpmprog(ByVal strDitta As String, ByVal strQuery As String, ByRef strSelectEx As String, ByRef dttRis As DataTable, _
                                                ByVal bModPm As Boolean, ByVal lDacomm As Integer, ByVal lAcomm As Integer, ByVal lCliente As Integer, _
                                                ByVal strTipocomm As String, ByVal bStatocomm0 As Boolean, ByVal bStatocomm1 As Boolean, ByVal bStatocomm2 As Boolean, _
                                                ByVal bStatocomm3 As Boolean, ByVal bStatocomm4 As Boolean, ByVal strTipoprev As String, ByVal bStatoprev0 As Boolean, _
                                                ByVal bStatoprev1 As Boolean, ByVal bStatoprev2 As Boolean, ByVal bStatoprev3 As Boolean, ByVal bStatoprev4 As Boolean, _
                                                ByVal bStatoprev5 As Boolean, ByVal strCodprog As String, ByVal nAnno As Integer, ByVal lNumero As Integer, _
                                                ByVal strSerie As String, ByVal strDataComp As String) As Boolean
        Dim strSQL As String
        Dim strWhere As String = ""
        Dim dicParam As New Dictionary(Of String, Object)
        Try
            dicParam.Add("@codprog", strCodprog)
            dicParam.Add("@anno", nAnno)
            dicParam.Add("@serie", strSerie)
            dicParam.Add("@numero", lNumero)
            dicParam.Add("@datcomp", IIf(CLN__STD.NTSCStr(strDataComp).Trim = "", Nothing, CLN__STD.NTSCDate(strDataComp)))

            ' Intervallo di commesse (0 = estremo aperto) e cliente (0 = tutti)
            If lDacomm <> 0 Then
                strWhere &= " AND q.co_comme >= @dacomm"
                dicParam.Add("@dacomm", lDacomm)
            End If
            If lAcomm <> 0 Then
                strWhere &= " AND q.co_comme <= @acomm"
                dicParam.Add("@acomm", lAcomm)
            End If
            If lCliente <> 0 Then
                strWhere &= " AND q.co_conto = @cliente"
                dicParam.Add("@cliente", lCliente)
            End If
            If CLN__STD.NTSCStr(strTipocomm).Trim <> "" Then
                strWhere &= " AND q.co_tipocomm = @tipocomm"
                dicParam.Add("@tipocomm", strTipocomm)
            End If
            ' Stati della commessa: solo quelli con il flag impostato
            strWhere &= " AND " & CondizioneStati("q.co_stato", New Boolean() {bStatocomm0, bStatocomm1, bStatocomm2, bStatocomm3, bStatocomm4})

            ' Tipo e stati del preventivo: solo con il project management
            If bModPm Then
                If CLN__STD.NTSCStr(strTipoprev).Trim <> "" Then
                    strWhere &= " AND q.pre_tipoprev = @tipoprev"
                    dicParam.Add("@tipoprev", strTipoprev)
                End If
                strWhere &= " AND " & CondizioneStati("q.pre_stato", New Boolean() {bStatoprev0, bStatoprev1, bStatoprev2, bStatoprev3, bStatoprev4, bStatoprev5})
            End If

            strSQL = "SELECT q.*, @codprog AS tb_codprog, @anno AS xx_anno, @serie AS xx_serie, @numero AS xx_numero, @datcomp AS xx_datcomp" & _
                     " FROM (" & strQuery & ") AS q WHERE " & strWhere.Substring(5)

            strSelectEx = strSQL
            dttRis = ApriTabellaPar(strSQL, dicParam)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Condizione sugli stati con il flag impostato (il flag n e' lo stato n), es. "q.co_stato IN (0, 2)";
    '--- nessun flag: nessuna riga
    '-------------------------------------------------------------
    Public Overridable Function CondizioneStati(ByVal strCampo As String, ByVal bStati() As Boolean) As String
        Dim strStati As String = ""
        For i As Integer = 0 To bStati.Length - 1
            If bStati(i) Then strStati &= IIf(strStati <> "", ", ", "").ToString & i.ToString
        Next
        If strStati = "" Then Return "1 = 0"
        Return strCampo & " IN (" & strStati & ")"
    End Function

    '-------------------------------------------------------------
    '--- BNPMGCOM: righe del preventivo (commessa con la ragione sociale del cliente, preventivo e task
    '--- delle tabelle di lavoro) con il WHERE e l'ORDER BY composti dall'entity; descrizioni del tipo
    '--- contatto del task (tabcont) se bGestTabcont; anno, serie, numero di protocollo e data di
    '--- competenza (xx_anno, xx_serie, xx_numero, xx_datcomp) in ogni riga
    '-------------------------------------------------------------
    Public Overridable Function GetDataBnpmgcom(ByVal strWhere As String, ByVal strOrderBy As String, ByVal bGestTabcont As Boolean, ByVal nAnno As Integer, _
                                                ByVal strSerie As String, ByVal lNumero As Integer, ByVal dtDataComp As Date, ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Try
            strSQL = "SELECT commess.*, anagra.an_descr1, ttprevent.*, tttasks.*"
            If bGestTabcont Then
                strSQL &= ", tabcont.tb_descont, tabcont.tb_descont2"
            Else
                strSQL &= ", '' AS tb_descont, '' AS tb_descont2"
            End If
            strSQL &= ", @p0 AS xx_anno, @p1 AS xx_serie, @p2 AS xx_numero, @p3 AS xx_datcomp" & _
                      " FROM commess" & _
                      " LEFT JOIN anagra ON anagra.codditt = commess.codditt AND anagra.an_conto = commess.co_conto" & _
                      " INNER JOIN ttprevent ON ttprevent.codditt = commess.codditt AND ttprevent.pre_comme = commess.co_comme" & _
                      " INNER JOIN tttasks ON tttasks.codditt = commess.codditt AND tttasks.tsk_comme = commess.co_comme"
            If bGestTabcont Then
                strSQL &= " LEFT JOIN tabcont ON tabcont.codditt = commess.codditt AND tabcont.tb_codcont = tttasks.tsk_codcont"
            End If
            strSQL &= " WHERE " & strWhere & " " & strOrderBy

            dttRis = ApriTabella(strSQL, nAnno, strSerie, lNumero, dtDataComp)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNPMDOTA: righe del documento del task (commessa con la ragione sociale del cliente, preventivo,
    '--- task, documento e, se il WHERE la nomina, la copia dei campi ttcampispw) con il WHERE
    '--- dell'entity; per i sette destinatari n = 2..8 (doc_coddest1..3, doc_codcc1..4: referenti del
    '--- cliente della commessa) og_email_n e og_fax_n, e con bGestTabcont le descrizioni del loro tipo
    '--- contatto tb_descont_n e tb_descont2_n (altrimenti vuote)
    '-------------------------------------------------------------
    Public Overridable Function GetDataBnpmdota(ByVal strWhere As String, ByVal bGestTabcont As Boolean, ByRef dttRis As DataTable) As Boolean
        Dim strSQL As String
        Dim strJoin As String = ""
        Dim strDest() As String = New String() {"doc_coddest1", "doc_coddest2", "doc_coddest3", "doc_codcc1", "doc_codcc2", "doc_codcc3", "doc_codcc4"}
        Dim bCampispw As Boolean = strWhere.ToLower.Contains("ttcampispw")
        Dim n As Integer
        Try
            strSQL = "SELECT commess.*, anagra.an_descr1, ttprevent.*, tttasks.*, ttdocumtas.*" & IIf(bCampispw, ", ttcampispw.*", "").ToString

            For i As Integer = 0 To strDest.Length - 1
                n = i + 2
                strSQL &= ", og" & n & ".og_email AS og_email_" & n & ", og" & n & ".og_fax AS og_fax_" & n
                strJoin &= " LEFT JOIN organig og" & n & " ON og" & n & ".codditt = commess.codditt AND og" & n & ".og_conto = commess.co_conto" & _
                           " AND og" & n & ".og_progr = ttdocumtas." & strDest(i)
                If bGestTabcont Then
                    strSQL &= ", tc" & n & ".tb_descont AS tb_descont_" & n & ", tc" & n & ".tb_descont2 AS tb_descont2_" & n
                    strJoin &= " LEFT JOIN tabcont tc" & n & " ON tc" & n & ".codditt = commess.codditt AND tc" & n & ".tb_codcont = og" & n & ".og_codcont"
                Else
                    strSQL &= ", '' AS tb_descont_" & n & ", '' AS tb_descont2_" & n
                End If
            Next

            strSQL &= " FROM commess" & _
                      " LEFT JOIN anagra ON anagra.codditt = commess.codditt AND anagra.an_conto = commess.co_conto" & _
                      " INNER JOIN ttprevent ON ttprevent.codditt = commess.codditt AND ttprevent.pre_comme = commess.co_comme" & _
                      " INNER JOIN tttasks ON tttasks.codditt = commess.codditt AND tttasks.tsk_comme = commess.co_comme" & _
                      " INNER JOIN ttdocumtas ON ttdocumtas.codditt = commess.codditt AND ttdocumtas.doc_comme = tttasks.tsk_comme" & _
                      " AND ttdocumtas.doc_taskid = tttasks.tsk_taskid"
            If bCampispw Then
                strSQL &= " INNER JOIN ttcampispw ON ttcampispw.codditt = commess.codditt AND ttcampispw.csp_comme = ttdocumtas.doc_comme" & _
                          " AND ttcampispw.csp_taskid = ttdocumtas.doc_taskid AND ttcampispw.csp_progr = ttdocumtas.doc_progr"
            End If
            strSQL &= strJoin & " WHERE " & strWhere & " ORDER BY ttdocumtas.doc_progr"

            dttRis = ApriTabella(strSQL)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNPMDOTA: copia i valori dei campi del documento del task (ttvaltask, istanza lInstidValtask)
    '--- in ttcampispw sotto l'istanza lInstidCampispw; bTabcont True se ha copiato almeno una riga
    '-------------------------------------------------------------
    Public Overridable Function RiempiTTCampispw(ByVal strDitta As String, ByVal lInstidValtask As Integer, ByVal lComm As Integer, ByVal lTask As Integer, _
                                                 ByVal lProgr As Integer, ByVal lInstidCampispw As Integer, ByRef bTabcont As Boolean) As Boolean
        Dim nRighe As Integer
        Try
            ' La copia precedente dello stesso documento nell'istanza viene sostituita
            Esegui("DELETE FROM ttcampispw WHERE instid = @p0 AND codditt = @p1 AND csp_comme = @p2 AND csp_taskid = @p3 AND csp_progr = @p4", _
                   lInstidCampispw, strDitta, lComm, lTask, lProgr)

            nRighe = Esegui("INSERT INTO ttcampispw (instid, codditt, csp_comme, csp_taskid, csp_progr, csp_campo1, csp_campo2, csp_campo3, csp_campo4, csp_campo5)" & _
                            " SELECT @p0, codditt, vt_comme, vt_taskid, vt_progr, vt_campo1, vt_campo2, vt_campo3, vt_campo4, vt_campo5 FROM ttvaltask" & _
                            " WHERE instid = @p1 AND codditt = @p2 AND vt_comme = @p3 AND vt_taskid = @p4 AND vt_progr = @p5", _
                            lInstidCampispw, lInstidValtask, strDitta, lComm, lTask, lProgr)

            bTabcont = (nRighe > 0)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function
#End Region

#Region "Solleciti"

    '-------------------------------------------------------------
    '--- Incrementa di uno il livello di sollecito delle rate della query del chiamante (solo quelle
    '--- al livello nSollec se nSollec >= 0); le rate si riconoscono da conto, partita, rata e scadenza
    '-------------------------------------------------------------
    Public Overridable Function BncgstscIncrementaSollecito(ByVal strDitta As String, ByVal strQuery As String, ByVal nSollec As Integer) As Boolean
        Dim strSQL As String
        Try
            ' IS confronta anche i valori nulli (rate senza partita)
            strSQL = "UPDATE scaden SET sc_sollec = sc_sollec + 1 WHERE codditt = @p0" & _
                     " AND EXISTS (SELECT 1 FROM (" & strQuery & ") AS q WHERE q.sc_conto IS scaden.sc_conto AND q.sc_annpar IS scaden.sc_annpar" & _
                     " AND q.sc_alfpar IS scaden.sc_alfpar AND q.sc_numpar IS scaden.sc_numpar AND q.sc_numrata IS scaden.sc_numrata" & _
                     " AND q.sc_datsca IS scaden.sc_datsca)"
            If nSollec >= 0 Then strSQL &= " AND sc_sollec = @p1"

            Esegui(strSQL, strDitta, nSollec)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Il file del modello impostato per tipo modello, lingua e numero sollecito; False se non c'e'
    '-------------------------------------------------------------
    Public Overridable Function BncgstscGetNomeFileModello(ByVal strDitta As String, ByVal nTipoModello As Integer, ByVal nLingua As Integer, ByVal nSollec As Integer, _
                                                           ByRef strFile As String) As Boolean
        Dim dttModello As DataTable
        Try
            dttModello = ApriTabella("SELECT md_nomefile FROM modsoll WHERE codditt = @p0 AND md_codtpmo = @p1 AND md_codling = @p2 AND md_sollec = @p3", _
                                     strDitta, nTipoModello, nLingua, nSollec)
            If dttModello.Rows.Count = 0 Then Return False
            If CLN__STD.NTSCStr(dttModello.Rows(0)("md_nomefile")).Trim = "" Then Return False

            strFile = CLN__STD.NTSCStr(dttModello.Rows(0)("md_nomefile")).Trim
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Come il conto, o con bLead il lead, riceve i documenti (an_usaem / le_usaem: "S" e-mail); "" se non esiste
    '-------------------------------------------------------------
    Public Overridable Function GetTipoSend(ByVal strDitta As String, ByVal lConto As Integer, Optional ByVal bLead As Boolean = False) As String
        Dim dttConto As DataTable
        Try
            If bLead Then
                dttConto = ApriTabella("SELECT le_usaem FROM leads WHERE codditt = @p0 AND le_codlead = @p1", strDitta, lConto)
            Else
                dttConto = ApriTabella("SELECT an_usaem FROM anagra WHERE codditt = @p0 AND an_conto = @p1", strDitta, lConto)
            End If
            If dttConto.Rows.Count = 0 Then Return ""
            Return CLN__STD.NTSCStr(dttConto.Rows(0)(0))

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return ""
        End Try
    End Function
#End Region

#Region "CRM"

    '-------------------------------------------------------------
    '--- Nuova opportunita'; lCodlstn riceve il codice dell'opportunita' scritta
    '-------------------------------------------------------------
    Public Overridable Function InsertIntoOpportun(ByVal strDitta As String, ByVal lCodoppo As Integer, ByVal lCodlead As Integer, ByVal strOggetto As String, _
                                                   ByVal strCodart As String, ByVal strOpinc As String, ByVal nCodperv As Integer, ByVal nCodtopp As Integer, _
                                                   ByVal nCodcamp As Integer, ByRef lCodlstn As Integer) As Boolean
        Try
            Esegui("INSERT INTO opportun (codditt, op_codoppo, op_codlead, op_oggetto, op_codart, op_opinc, op_codperv, op_codtopp, op_codcamp)" & _
                   " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", _
                   strDitta, lCodoppo, lCodlead, strOggetto, strCodart, CLN__STD.NTSCInt(strOpinc), nCodperv, nCodtopp, nCodcamp)
            lCodlstn = lCodoppo
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Nuova attivita' CRM prevista (da eseguire, "D"); lCodlstn riceve il codice dell'attivita' scritta
    '-------------------------------------------------------------
    Public Overridable Function InsertIntoCract(ByVal strDitta As String, ByVal lCodcract As Integer, ByVal lCodlead As Integer, ByVal lCodoppo As Integer, _
                                                ByVal strOggetto As String, ByVal nCodtaco As Integer, ByVal strDataprev As String, ByVal dOraprev As Decimal, _
                                                ByVal strOpincpr As String, ByVal strPersona As String, ByRef lCodlstn As Integer) As Boolean
        Try
            Esegui("INSERT INTO cract (codditt, ca_codcract, ca_codlead, ca_codoppo, ca_oggetto, ca_codtaco, ca_dataprev, ca_oraprev, ca_opincpr, ca_persona, ca_status)" & _
                   " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)", _
                   strDitta, lCodcract, lCodlead, lCodoppo, strOggetto, nCodtaco, IIf(CLN__STD.NTSCStr(strDataprev).Trim = "", Nothing, CLN__STD.NTSCDate(strDataprev)), _
                   dOraprev, CLN__STD.NTSCInt(strOpincpr), strPersona, "D")
            lCodlstn = lCodcract
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Nuova attivita' CRM eseguita ("E", oggi, dall'operatore lCodorgaOperat) che registra la
    '--- lettera inviata
    '-------------------------------------------------------------
    Public Overridable Function InsertCract(ByVal strDitta As String, ByVal lCodcrac As Integer, ByVal lCodlead As Integer, ByVal lCodoppo As Integer, _
                                            ByVal lCodtaco As Integer, ByVal lCodorgaOperat As Integer, ByVal strOpincpr As String) As Boolean
        Try
            Esegui("INSERT INTO cract (codditt, ca_codcract, ca_codlead, ca_codoppo, ca_codtaco, ca_codorga, ca_opincpr, ca_status, ca_dataese)" & _
                   " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", _
                   strDitta, lCodcrac, lCodlead, lCodoppo, lCodtaco, lCodorgaOperat, CLN__STD.NTSCInt(strOpincpr), "E", Date.Today)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- L'attivita' CRM esistente lCodcrac segnata come eseguita ("E", oggi, dall'operatore lCodorgaOperat)
    '-------------------------------------------------------------
    Public Overridable Function UpdateCract(ByVal strDitta As String, ByVal lCodorgaOperat As Integer, ByVal lCodcrac As Integer, ByVal strOpincpr As String) As Boolean
        Try
            Esegui("UPDATE cract SET ca_status = @p0, ca_codorga = @p1, ca_opincpr = @p2, ca_dataese = @p3 WHERE codditt = @p4 AND ca_codcract = @p5", _
                   "E", lCodorgaOperat, CLN__STD.NTSCInt(strOpincpr), Date.Today, strDitta, lCodcrac)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Tabella "CRACT": l'attivita' con il suo stato (ca_status) e il tb_tipolc del suo tipo
    '-------------------------------------------------------------
    Public Overridable Function GetCract(ByVal strDitta As String, ByVal lCodcract As Integer, ByRef dsRis As DataSet) As Boolean
        Try
            dsRis = CreaDataSet(ApriTabella("SELECT cract.*, tabtaco.tb_tipolc FROM cract" & _
                                            " LEFT JOIN tabtaco ON tabtaco.codditt = cract.codditt AND tabtaco.tb_codtaco = cract.ca_codtaco" & _
                                            " WHERE cract.codditt = @p0 AND cract.ca_codcract = @p1", strDitta, lCodcract), "CRACT")
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Tabella "TABTACO": i tipi attivita'/contatto del genere strTipoAtt (tb_tipolc), per codice
    '-------------------------------------------------------------
    Public Overridable Function GetTabtaco(ByVal strDitta As String, ByVal strTipoAtt As String, ByRef dsRis As DataSet) As Boolean
        Try
            dsRis = CreaDataSet(ApriTabella("SELECT * FROM tabtaco WHERE codditt = @p0 AND tb_tipolc = @p1 ORDER BY tb_codtaco", strDitta, strTipoAtt), "TABTACO")
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Il lead legato al conto lConto di tipo strTipo ("C" cliente), 0 se non c'e'
    '--- (lX e i moduli della ditta non cambiano la ricerca)
    '-------------------------------------------------------------
    Public Overridable Function CercaLeadDaConto(ByVal strDitta As String, ByVal strTipo As String, ByVal lConto As Integer, ByVal lX As Integer, _
                                                 ByVal lModuli As Integer, ByVal lModuliExt As Integer, ByVal lModuliSup As Integer) As Integer
        Dim dttLead As DataTable
        Try
            dttLead = ApriTabella("SELECT MIN(leads.le_codlead) AS le_codlead FROM leads" & _
                                  " INNER JOIN anagra ON anagra.codditt = leads.codditt AND anagra.an_conto = leads.le_conto" & _
                                  " WHERE leads.codditt = @p0 AND leads.le_conto = @p1 AND anagra.an_tipo = @p2", strDitta, lConto, strTipo)
            Return CLN__STD.NTSCInt(dttLead.Rows(0)("le_codlead"))

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return 0
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Tabella "LEADS": il conto (le_conto) a cui e' legato il lead
    '-------------------------------------------------------------
    Public Overridable Function CercaContoDaLead(ByVal strDitta As String, ByVal lLead As Integer, ByRef dsRis As DataSet) As Boolean
        Try
            dsRis = CreaDataSet(ApriTabella("SELECT le_codlead, le_conto FROM leads WHERE codditt = @p0 AND le_codlead = @p1", strDitta, lLead), "LEADS")
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- La riga del lead
    '-------------------------------------------------------------
    Public Overridable Function GetLeads(ByVal strDitta As String, ByVal lLead As Integer, ByRef dttRis As DataTable) As Boolean
        Try
            dttRis = ApriTabella("SELECT * FROM leads WHERE codditt = @p0 AND le_codlead = @p1", strDitta, lLead)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function
#End Region

#Region "Taglie, articoli, offerte e operatori"

    '-------------------------------------------------------------
    '--- BNORSCHO: esegue la query del chiamante (strSQLRipartisciTaglieRagg) con i valori della riga
    '--- per i suoi parametri (@nome = colonna della riga), nella tabella "MOVORD"
    '-------------------------------------------------------------
    Public Overridable Function RipartisciTaglieQuantitaRagg(ByVal strSQL As String, ByVal dtr As DataRow, ByRef dsRis As DataSet) As Boolean
        Try
            dsRis = CreaDataSet(ApriTabellaPar(strSQL, ParametriDaRiga(strSQL, dtr)), "MOVORD")
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNORSCHO: come sopra per la query strSQLTaglieRagg (materiale, gestione varianti, quantita')
    '-------------------------------------------------------------
    Public Overridable Function TaglieQuantitaRagg(ByVal strSQL As String, ByVal dtr As DataRow, ByRef dsRis As DataSet) As Boolean
        Try
            dsRis = CreaDataSet(ApriTabellaPar(strSQL, ParametriDaRiga(strSQL, dtr)), "MOVORD")
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- I parametri @nome della query che sono colonne della riga, con il valore della riga
    '-------------------------------------------------------------
    Public Overridable Function ParametriDaRiga(ByVal strSQL As String, ByVal dtr As DataRow) As Dictionary(Of String, Object)
        Dim dicParam As New Dictionary(Of String, Object)
        For Each oMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(strSQL, "@(\w+)")
            If Not dicParam.ContainsKey(oMatch.Value) AndAlso dtr.Table.Columns.Contains(oMatch.Groups(1).Value) Then
                dicParam.Add(oMatch.Value, dtr(oMatch.Groups(1).Value))
            End If
        Next
        Return dicParam
    End Function

    '-------------------------------------------------------------
    '--- Tabella "ARTICO": la gestione a varianti (ar_gesvar) dell'articolo e la ragione sociale
    '--- (an_descr1) del suo fornitore
    '-------------------------------------------------------------
    Public Overridable Function GetArticoVar(ByVal strDitta As String, ByVal strCodart As String, ByRef dsRis As DataSet) As Boolean
        Try
            dsRis = CreaDataSet(ApriTabella("SELECT artico.ar_codart, artico.ar_gesvar, anagra.an_descr1 FROM artico" & _
                                            " LEFT JOIN anagra ON anagra.codditt = artico.codditt AND anagra.an_conto = artico.ar_forn" & _
                                            " WHERE artico.codditt = @p0 AND artico.ar_codart = @p1", strDitta, strCodart), "ARTICO")
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- BNCRGSOF: esegue l'UPDATE del chiamante (strQueryWordTestoffPath) con il percorso del documento
    '--- generato come parametro @p0
    '-------------------------------------------------------------
    Public Overridable Function UpdateTestoffPath(ByVal strQuery As String, ByVal strPath As String) As Boolean
        Try
            Esegui(strQuery, strPath)
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- L'e-mail dell'operatore con nome strUser; False se l'operatore non c'e'
    '-------------------------------------------------------------
    Public Overridable Function GetEmailOperatFromUser(ByVal strDitta As String, ByVal strUser As String, ByRef strEmail As String) As Boolean
        Dim dttOper As DataTable
        Try
            dttOper = ApriTabella("SELECT opemail FROM operat WHERE codditt = @p0 AND opnome = @p1", strDitta, strUser)
            If dttOper.Rows.Count = 0 Then Return False

            strEmail = CLN__STD.NTSCStr(dttOper.Rows(0)("opemail"))
            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------
    '--- Un DataSet con la tabella data sotto il nome che leggono i chiamanti
    '-------------------------------------------------------------
    Public Overridable Function CreaDataSet(ByVal dttTabella As DataTable, ByVal strNome As String) As DataSet
        Dim dsRis As New DataSet
        dttTabella.TableName = strNome
        dsRis.Tables.Add(dttTabella)
        Return dsRis
    End Function
#End Region

End Class
