Partial Public Class CLE__STWO
    Inherits CLE__WORD

#Region "Dichiarazioni"

    '---------------------------------------------------------
    '--- Eventuali costanti della classe
    '---------------------------------------------------------
#Region "Costanti"
    ''' <summary>
    ''' These six values are returned unchanged by the read-only properties Moduli through
    ''' ModuliPtnExt.
    ''' </summary>
    Private Moduli_P As Integer = 1073741823
    Private ModuliExt_P As Integer = 1073741823
    Private ModuliSup_P As Integer = 0
    Private ModuliSupExt_P As Integer = 0
    Private ModuliPtn_P As Integer = 0
    Private ModuliPtnExt_P As Integer = 0
#End Region

    '---------------------------------------------------------
    '--- Dichiarazioni delle variabili
    '---------------------------------------------------------
#Region "Variabili globali"
    Public oCldStwo As CLD__STWO                    ' Creazione dell'oggetto CLD stwo
    Public oCldComm As CLDLBMENU                    ' Creazione dell'oggetto CLD comm
    ''' <summary>
    ''' This is set by LeggiDatiDitta and used as the company filter in edTipmodel_Validated.
    ''' </summary>
    Public strDittaCorrente As String = ""          ' Ditta gestita, viene utilizzata per filtrare solicredit e scadenze di anagra)
    Public strPrgParent As String = ""              ' Nome dello script chiamante
    ''' <summary>
    ''' This is set only through the PrgParent setter and read by LeggiNomeProgr.
    ''' </summary>
    Public strTipork As String = ""                 ' Tipologia da cui proviene la chiamata
    Public strQuery As String = ""                  ' Variabile per settare la query da utilizzare per estrarre il cursore
    Public strSelectEx As String = ""               ' Variabile per esporre agli altri script la select attiva
    Public nAltezzaGif As Integer = 0               ' via per esporre al chiamante l'altezza delle immagine caricate
    Public strNomesottocartella As String
    Public strNomesottocartellaIn As String
    Public strCartella_per_documenti As String

#Region "Proprieta' modificate dallo script"
    Public strPathFile As String = ""               ' Viene settata dal bnmdotar che la carica dalla infstsw per default
    Public strPec As String = ""                    ' VIene settata dal bnmdotar che la carica dalla infstsw per default
    Public bUsaPec As Boolean = False               ' Vine settato se esiste nel modello la domanda XUsaPec
#End Region


#Region "Proprieta' per if fine sollecito/istituto"
    Public lStswProtProg As Integer = 0                                 ' Viene settata dal programma e utilizzata dallo script
    Public strStswProtCost As String = ""                               ' Viene settata dal programma e utilizzata dallo script
    Public strStswProtStr As String = ""                        ' Viene settata dal programma e utilizzata dallo script
    Public bStswProtCostante As Boolean = False                 ' Viene settata dal programma e utilizzata dallo script
#End Region


    Public dStswPercInt As Decimal = 0                          ' Percentuale di interesse
    ''' <summary>
    ''' A Date initialised to Nothing holds Date.MinValue, not a null value. Test it against Nothing
    ''' or Date.MinValue.
    ''' </summary>
    Public dtStswDataCalc As Date = Nothing                     ' Data oggi
    ''' <summary>
    ''' This is also Date.MinValue until it is assigned.
    ''' </summary>
    Public dtStswDataElab As Date = Nothing                     ' Data oggi
    Public bCalcolaInteressi As Boolean = False                 ' Calcola gli interessi
    Public lProg As Integer = 0                                 ' Progressivo di estrazione
    Public dInteressi As Decimal = 0                            ' calcolo totale interessi per determinato sollecito
    Public dTotale As Decimal = 0                               ' Calcolo Saldo totale
    Public dTotaleInt As Decimal = 0                            ' calcolo Saldo totale incluso le spese di istruttoria
    Public dTotaleIns As Decimal = 0                            ' calcolo Saldo totale incluso le spese di istruttoria
    Public dInteressiVal As Decimal = 0                         ' calcolo saldo sollecito
    Public dTotaleVal As Decimal = 0                            ' Calcolo totale
    Public dTotaleIntVal As Decimal = 0                         ' calcolo totale incluso le spese di istruttoria
    Public dSpeinsoVal As Decimal = 0                           ' Spese istruttoria per calcolo interessi
    Public dTotaleInsVal As Decimal = 0                         ' calcolo Saldo totale incluso gli interessi
    Public dTotaleRate As Decimal = 0                           ' Variabili per il totale rate più le spese
    Public dTotaleRateVal As Decimal = 0                        ' Variabili per il totale rate più le spese

    ''' <summary>
    ''' The initial value is -1.
    ''' </summary>
    Public nDocOld As Integer = -1                              ' Per verificare se l'uso del documento avviene da solicredt o da documenti
    Public strNomeFile As String                                ' Contine il nome del file creato con la funzione CreaDocumentoWord


    Public dttPubblica As DataTable                             ' Contine la tabella di traduzione caratteri che non trasmette il mago per il rifiuto delle firme elettroniche

    Public dSworConto As Decimal = 0                            ' Variabili per lo sconto globale nel documneto
    Public strSworDesConto As String = ""                       ' Variabili per lo sconto globale nel documneto

    Public oCleComm As Object                                   ' Serve per assegnare gli oggetti comuni dichiarati nel programma chiamante

    Public lElseCodorgaOperat As Integer                        ' Impostano l'orgin o operat nell'elseif
    Public strElseTipocl As String                              ' Impostano il tipo cliente nell'elseif

    Public bStawGeneraOpportunStwo As Boolean                   ' Genera le opportunità
    Public bStawGeneraCractStwo As Boolean                      ' Indica se genera la classe docum stawck o stcrm oppure nessuna delle due
    Public lModuliDittaDittStwo As Integer                      ' Valore per filtrare le attività del destinatario
    Public lModuliExtDittaDittStwo As Integer                   ' Valore per filtrare le attività del destinatario
    Public lModuliSupDittaDittStwo As Integer
    Public bStawckRuolodestStwo As Boolean                      ' Indica se nella gestione della generazione del documnto sia flegato il settore
    Public bStawckDestconruoloStwo As Boolean                   ' indica se nella gestione della generazione del docume ntosia flegato il ruolo e destconr
    Public bStawScriviCractStwo As Boolean                      ' Serve per scrivere nella pdes oppure nella tabella degli eventi
    Public strSendTipoStwo As String                            ' Serve per messaggiare un Evento o una Pianificazione

    Public bGestAnaExtAnagra As Boolean                         ' Variabile globale per verificare se gestire o meno la tabella aggiuntivo del cliente
    Public bGestAnaExtLeads As Boolean                          ' Variabile globale per verificare se gestire o meno la tabella aggiuntivo del potenziale

    Public strDtElabStwo As String                              'Se valorizzato elimina dall'estrazione la conferma dei documenti emessi dopo la data passata 
    Public strCodLSel As String                                 ' Codice della lista selezione
    Public nTipoQuery As Integer                                ' Indica se filtrare i destinatari oppure le attività
    Public strOp_Oggetto As String                              ' Utilizzata dai destinatari
    Public strCa_Oggetto As String                              ' Utilizzata dalle attività
    Public dtStowDataElab As Date = Nothing
    Public bckCliForn As Boolean                                ' Indica se utilizzare o meno la tabella clienti fornitori
    Public strQueryWordTestoffPath As String = ""               ' Variabile per settare il percorso del file con la query da eseguire
    Public bSuWordEsponiQta2Dec As Boolean = False              ' Serve ad esporre su word le quantità dei dettagli con due decimali
    Public bStampaWordRaggruppata As Boolean                    ' Serve ad indicare se il lancio del batch proviene da una stampa raggruppata da word
    Public dsScho As DataSet                                    ' Serve per accogliere i dati per la ripartizione delle taglie

    Public dMisura1 As Decimal
    Public dMisura2 As Decimal
    Public dMisura3 As Decimal
    Public dMisura4 As Decimal
    Public dMisura5 As Decimal
    Public dMisura6 As Decimal
    Public nNumeroTaglie As Integer
    Public strDesappr() As String
    Public strSQLRipartisciTaglieRagg As String
    Public strSQLTaglieRagg As String
    Public strMateriale As String
    Public strGesvar As String
    Public dQuantita As Decimal

    Public bDaReferente As Boolean = False                      ' Variabile che serve ad indicare se il bnmdotar proviene
    '                                                             dalla gestione del referente del cliente bnmdotar è la
    '                                                             chiamata dalla referenti per lo scorrimento dell'opportunità
    '                                                             Il lancio del programma in questo caso gestisce un filtro
    '                                                             diverso rispetto al normale scorrimento della gestione opportunità,
    '                                                             in quanto può essere lanciata in automatico dal bnmpromo senza
    '                                                             interazione	 

    Public strTipoInviaA As String = ""                         ' Tipo di destinatario di invio
    Public strInviaA As String = ""                             ' Contiene il destinatario del invio

    Public dPabollBaseCascom As Decimal = 0                     'Variabile settata dal Bnpaboll contente la base di calc sp trasp della commessa.
    Public dPabollBaseRit As Decimal = 0                        'Variabile settata dal Bnpaboll contente la base di calc enasarco della commessa.

    Public strPar5 As String                                    ' Variabile per la stampa del codice agente
    Public stredCodprog As String                               ' Variabile per la stampa del codice documento di provenienza

    Public bModPm As Boolean

    Public oSend As CLE__SEND                       ' Serve per settare la class di invio e-mail
    ''' <summary>
    ''' This is filled from oSend when an APRIWMAI_: event arrives in GestisciEventiEntity.
    ''' </summary>
    Public dttWmai As DataTable                     ' Serve per l'invio delle e-mail

    Public lInstidTTprevent As Integer
    Public lInstidTTTasks As Integer
    Public bGestTabcont As Boolean
    Public lComm As Integer
    Public lPrev As Integer
    Public nRev As Integer
    Public nVar As Integer
    Public strMod As String
    Public strDoc As String
    Public strProtoca As String
    Public lTask As Integer
    Public lProgr As Integer
    Public lInstidTTDocumtas As Integer
    Public lInstidTTValtask As Integer
    Public lInstidTTCampispw As Integer
    Public dtDotaDataElab As Date = Nothing

    Public bProt As Boolean                     'segnala dalle rubriche se lanciare il programma d sola stampa (FALSE) 
    '                                            oppure anche con protocollazione (TRUE)
    Public nAnno As Integer
    Public lNumero As Integer

    Public CustomClass As Boolean = False

#End Region
#End Region

#Region "Proprieta'"
    '---------------------------------------------------------
    '--- In questa sezione vengono create le property della classe
    '--- in base alle variabili dichiarata, se e' necessario le varibili
    '--- devono essere dichiarate Private e per ognuna di esse devono
    '--- essere dichiarate le relative Property
    '---------------------------------------------------------
    '---------------------------------------------------------
    '--- Property per l'acesso alle constanti
    '---------------------------------------------------------
#Region "Moduli"
    ''' <summary>
    ''' Read-only properties that return the constant fields above.
    ''' </summary>
    Public ReadOnly Property Moduli() As Integer
        Get
            Return Moduli_P
        End Get
    End Property
#End Region
#Region "ModuliExt"
    Public ReadOnly Property ModuliExt() As Integer
        Get
            Return ModuliExt_P
        End Get
    End Property
#End Region
#Region "ModuliSup"
    Public ReadOnly Property ModuliSup() As Integer
        Get
            Return ModuliSup_P
        End Get
    End Property
#End Region
#Region "ModuliSupExt"
    Public ReadOnly Property ModuliSupExt() As Integer
        Get
            Return ModuliSupExt_P
        End Get
    End Property
#End Region
#Region "ModuliPtn"
    Public ReadOnly Property ModuliPtn() As Integer
        Get
            Return ModuliPtn_P
        End Get
    End Property
#End Region
#Region "ModuliPtnExt"
    Public ReadOnly Property ModuliPtnExt() As Integer
        Get
            Return ModuliPtnExt_P
        End Get
    End Property
#End Region


#End Region

#Region "Metodi"

    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScript As INT__SCRIPT, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean

        ' The base Init runs before either data object is created.
        MyBase.Init(App, oScript, bRemoting, strRemoteServer, strRemotePort)

        '-------------------------------------------------------------
        '--- Creazione dell'oggetto CLD stwo
        '-------------------------------------------------------------
        Dim oCldStwoTmp As Object = Nothing
        Dim strErr As String = ""

        ' Only this data object honours bRemoting and the remote server and port. BDLBMENU below
        ' is always created locally.
        If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BD__STWO", oCldStwoTmp, strErr, bRemoting, strRemoteServer, strRemotePort) Then
            ThrowRemoteEvent(New NTSEventArgs("", _
                             oApp.Tr(Me, 128256806042956000, _
                             "ERRORE in fase di creazione Dal:" & vbCrLf & "|" & strErr & "|")))
            ' On failure oCldStwo stays unset, so callers must stop when Init returns False.
            Return False
        End If
        ' NTSIstanziaDll returns the instance as Object, and it is assigned here to the typed
        ' field.
        oCldStwo = oCldStwoTmp

        oCldStwo.Init(oApp)

        '-------------------------------------------------------------
        '--- Creazione dell'oggetto CLD comm
        '-------------------------------------------------------------
        Dim oCldCommTmp As Object = Nothing

        ' strErr is reused from the first creation. It is only read when this creation fails.
        If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BE__STWO", "BDLBMENU", oCldCommTmp, strErr, False, "", "") Then
            ThrowRemoteEvent(New NTSEventArgs("", _
                             oApp.Tr(Me, 127791221379062500, _
                             "ERRORE in fase di creazione BDLBMENU:" & vbCrLf & "|" & strErr & "|")))
            Return False
        End If
        ' If this creation fails, oCldStwo has already been created and initialised.
        oCldComm = oCldCommTmp
        oCldComm.Init(oApp)

        Return True

    End Function

    Public Overridable Sub GestisciEventiEntity(ByVal sender As Object, ByRef e As NTSEventArgs)

        Try

            ' TipoEvento is split on "|", so one event can carry several commands. An empty
            ' TipoEvento yields a single empty token, which pads to spaces and matches no case.
            Dim sDati() As String = e.TipoEvento.Split("|"c)
            Dim i As Integer

            For i = 0 To sDati.Length - 1

                ' Each token is padded to 10 characters before taking its first 10, so shorter
                ' tokens, and the empty token, cannot make Substring throw. A token such as
                ' "APRIWMAI_:xyz" is cut to "APRIWMAI_:", which is exactly 10 characters, so any
                ' text after the colon is ignored when matching.
                Select Case sDati(i).PadRight(10).Substring(0, 10)

                    Case "APRIWMAI_:"
                        ' This needs oSend to be set and its dsWmai to contain an "EMAILS" table.
                        ' If either is missing, the exception goes to the Catch below and the
                        ' event is not forwarded.
                        dttWmai = oSend.dsWmai.Tables("EMAILS")
                End Select
            Next
            ' The event is always passed on to the caller after the scan, whether or not any token
            ' matched.
            ThrowRemoteEvent(e)

        Catch ex As Exception

            ' When GestErrorCallThrow is true the error is rethrown to the caller. Otherwise it is
            ' raised as a remote event and the Sub ends normally.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Sub

    '-------------------------------------------------------------
    '--- Property string PrgParent
    '--- Utilizzata in sola scrittura
    '-------------------------------------------------------------
    Public Property PrgParent() As String
        Get
            ' The setter also derives strTipork from the caller name.
            Return strPrgParent
        End Get
        Set(ByVal Valore As String)
            strPrgParent = Valore
            ' strPrgParent is stored before the name is checked. An unknown caller therefore
            ' leaves the new name in PrgParent, while strTipork keeps its previous value and the
            ' exception below is raised.
            Select Case strPrgParent

                Case "BNCGSTSC"
                    strTipork = "S"

                Case "BNMGLSAR"
                    strTipork = "A"

                Case "BN__LSEL"
                    strTipork = "C"

                Case "BNORCONF"
                    strTipork = "O"

                Case "BNORGSOR"
                    strTipork = "R"

                Case "BNORSCHO"
                    strTipork = "H"

                Case "BNMGSTLI"
                    strTipork = "L"

                Case "BNCRSTAM"
                    strTipork = "M"

                Case "BNCRGSOF"
                    strTipork = "G"

                Case "BNCVGESC"
                    strTipork = "@"

                Case "BNCSGSCO"
                    strTipork = "W"

                Case "BNPMPROG"
                    strTipork = "P"

                Case "BNPABOLL"
                    strTipork = "1"

                Case "BNPASTSS"
                    strTipork = "2"

                Case "BNPMGCOM"
                    strTipork = "3"

                Case "BNPMDOTA"
                    strTipork = "4"

                Case Else
                    ' Every caller must appear in this list. Adding a program here means choosing
                    ' a record type code that LeggiNomeProgr can map back.
                    Throw New NTSException("BE__STWO: nell property 'PrgParent' non è stato settato nessun TipoRk per il programma chiamante '" & strPrgParent & "'")

            End Select
        End Set
    End Property

    '-------------------------------------------------------------
    '--- Method string LeggiNomeProgr
    '--- Utilizzata in fase di insert di solicre
    '-------------------------------------------------------------
    Public Overridable Function LeggiNomeProgr() As String

        Try

            ' This maps the record type code set by PrgParent back to a program name. Any code not
            ' listed, including the empty initial value, returns "".
            Select Case strTipork
                Case "S"
                    Return "BSCGSTSC"
                Case "A"
                    Return "BSMGLSAR"
                Case "C"
                    Return "BS--LSEL"
                Case "O"
                    Return "BSORCONF"
                Case "R"
                    Return "BSORGSOR"
                Case "H"
                    Return "BSORSCHO"
                Case "L"
                    Return "BSMGSTLI"
                Case "M"
                    Return "BSCRSTAM"
                Case "G"
                    Return "BSCRGSOF"
                Case "@"
                    Return "BNCVGESC"
                Case "W"
                    Return "BNCSGSCO"
                Case "P"
                    Return "BNPMPROG"
                Case "1"
                    Return "BNPABOLL"
                Case "2"
                    Return "BNPASTSS"
                Case "3"
                    Return "BNPMGCOM"
                Case "4"
                    Return "BNPMDOTA"
                Case Else
                    Return ""
            End Select

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            ' This is reached only when the error was raised as an event instead of being
            ' rethrown.
            Return ""
        End Try

    End Function


    '-------------------------------------------------------------
    '--- Method bool LeggiDatidittaDitta
    '--- Utilizzata per leggere nella infoazie, i dati della ditta
    '-------------------------------------------------------------
    Public Overridable Function LeggiDatiDitta(ByVal strDitta As String) As Boolean

        Dim dtTable As New DataTable
        Try

            ' The Boolean result of ValCodiceDb is not checked. strDittaCorrente is set whenever
            ' the call returns without throwing.
            oCldStwo.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dtTable, "", "", "")

            ' strDittaCorrente filters the TABTPMO lookup in edTipmodel_Validated, so
            ' LeggiDatiDitta should run before model codes are validated.
            strDittaCorrente = strDitta
            Return True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            ' False is returned only when GestErrorCallThrow does not rethrow.
            Return False
        End Try

    End Function


    '-------------------------------------------------------------
    '--- Method bool edTipmodel_Validated
    '-------------------------------------------------------------
    Public Overridable Function edTipmodel_Validated(ByVal nCod As Integer, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Dim dttTabtpmo As New DataTable

        Try

            ' Codes 0 and 999 are accepted without a lookup, and strDescr is cleared for them.
            If nCod = 0 Or nCod = 999 Then
                strDescr = ""
                Return True
            End If

            ' The lookup is filtered by strDittaCorrente. On success strDescr receives the
            ' description.
            If Not oCldStwo.ValCodiceDb(nCod.ToString, strDittaCorrente, "TABTPMO", "N", strDescr, dttTabtpmo, "", "", "") Then
                strErr = oApp.Tr(Me, 128008679680102192, _
                        "Codice tipo modello non corretto")
                ' The table is cleared on both paths, and only strDescr and strErr reach the
                ' caller.
                dttTabtpmo.Clear()
                Return False
            Else
                dttTabtpmo.Clear()
                Return True
            End If

        Catch ex As Exception

            ' The same pattern is used throughout: the error is either rethrown as NTSException or
            ' raised as a remote event, depending on GestErrorCallThrow.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    '-------------------------------------------------------------
    '--- Method bool bncgstsc . Test pre elaborazione
    '-------------------------------------------------------------
    Public Overridable Function TestPreElaboraBncgstsc(ByVal strTipofile As String, ByVal strModello As String, ByVal strFileOut As String, ByVal nTipoModello As Integer, _
                                      ByVal bModifWordAfter As Boolean, ByVal strDtElab As String, _
                                      ByVal bCalcInt As Boolean, ByVal strDataCalc As String, ByVal bSolosollecito As Boolean, ByVal nSolosollec As Integer, ByVal bIncrSollec As Boolean, ByVal bApplicaint As Boolean, _
                                      ByVal dPerc As Decimal, ByVal bProtCostante As Boolean, ByVal strProtCost As String, ByVal nProtProg As Integer, _
                                      ByVal StrProt As String) As Boolean

        Try

            ' A zero percentage is refused when interest is to be applied. Any other value,
            ' including a negative one, passes this check.
            If bApplicaint And dPerc = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260289984050000, _
                "Indicare la percentuale di interesse da applicare")))
                Return False
            End If

            ' Type "P" takes its model from nTipoModello, which must not be 0. For that reason the
            ' model name and file-existence checks below are skipped for "P".
            If strTipofile = "P" And nTipoModello = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128260290655786000, _
                "Indicare il codice tipo modello da utilizzare")))
                Return False
            End If

            ' For any type other than "P", a blank model name is rejected first, so the
            ' File.Exists check that follows only sees a non-blank name.
            If strModello.Trim = "" And Not strTipofile = "P" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052399932974, _
                "Indicare il nome del modello di word da utilizzare")))
                Return False
            End If

            If Not System.IO.File.Exists(strModello) And Not strTipofile = "P" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052542677838, _
                "Modello di word inesistente o directory non raggiungibile")))
                Return False
            End If


            ' The checks run in a fixed order, and only the first failure is reported. Each
            ' failure raises one message event and returns False.
            If strTipofile = "U" And strFileOut = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128738052791310030, _
                "Inserire il nome del file da creare")))
                Return False
            End If

            '-------------------------------------------------------------
            '--- Verifiche destinazioni
            '-------------------------------------------------------------
            If strTipofile = "M" Then
                ' In multi-file mode ("M") strFileOut is a folder and must already exist. In
                ' single-file mode ("U") the path returned by GetPercorsoDaFile for strFileOut
                ' must exist.
                If Not System.IO.Directory.Exists(strFileOut) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050002095942817, _
                    "Cartella per il nome del file da creare inesistente")))
                    Return False
                End If
            ElseIf strTipofile = "U" Then
                If Not System.IO.Directory.Exists(GetPercorsoDaFile(strFileOut)) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129050004026267671, _
                    "Cartella per il nome del file da creare inesistente")))
                    Return False
                End If
            End If

            '-------------------------------------------------------------
            '--- Inserire la cartella per il nome del file da creare
            '-------------------------------------------------------------
            If strTipofile = "M" And Not Microsoft.VisualBasic.Right(strFileOut, 1) = "\" Then

                ' In multi-file mode strFileOut must end with "\". A folder such as "C:\Out"
                ' passes the existence check above but is still rejected here, so both checks must
                ' hold.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129049966188957940, _
                "Inserire la cartella per il nome del file da creare")))
                Return False

            End If

            '-------------------------------------------------------------
            '--- Verifiche modello con estensione docx e dotx
            '-------------------------------------------------------------
            If dWordVersion < 12 Then

                ' Below version 12 a .dotx model and a .docx output are both refused. The check
                ' needs at least 5 characters, so a name like "a.do" is skipped rather than
                ' breaking Substring. ToLower makes "M.DOTX" match as well.
                If strModello.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011052856951606, _
                        "Impossibile utilizzare il modello dotx se non si ha installato Microsoft Word 2007")))
                        Return False
                    End If
                End If

                If strFileOut.Length >= 5 Then
                    If strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011097047897498, _
                        "Impossibile generare file docx se non si ha installato Microsoft Word 2007")))
                        Return False
                    End If
                End If
            Else
                ' With version 12 or later, only a .dotx model with .doc output, or a .dot model
                ' with .docx output, is refused. The length guards stop Substring from throwing on
                ' short names. The tests cannot match each other by accident: "x.dotx" ends in
                ' "dotx", not ".dot", and "a.docx" ends in "docx", not ".doc".
                If strModello.Length >= 5 And strFileOut.Length >= 4 Then
                    If strModello.Substring(strModello.Length - 5).ToLower = ".dotx" And strFileOut.Substring(strFileOut.Length - 4).ToLower = ".doc" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909281347923, _
                        "Impossibile impostare un modello dotx e generare file doc")))
                        Return False
                    End If
                End If

                If strModello.Length >= 4 And strFileOut.Length >= 5 Then
                    If strModello.Substring(strModello.Length - 4).ToLower = ".dot" And strFileOut.Substring(strFileOut.Length - 5).ToLower = ".docx" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129011909315259164, _
                        "Impossibile impostare un modello dot e generare file docx")))
                        Return False
                    End If
                End If

            End If

            Return True

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    '-------------------------------------------------------------
    '--- Method bool bncgstsc . 
    '-------------------------------------------------------------
    Public Overridable Function GeneraFileBncgstsc(ByVal strTipofile As String, ByVal strModello As String, ByRef strFileOut As String, ByVal nTipoModello As Integer, _
                                      ByVal bModifWordAfter As Boolean, _
                                      ByVal strDtElab As String, _
                                      ByVal bCalcInt As Boolean, ByVal strDataCalc As String, ByVal bSolosollecito As Boolean, ByVal nSolosollec As Integer, ByVal bIncrSollec As Boolean, ByVal bApplicaint As Boolean, _
                                      ByVal dPerc As Decimal, ByVal bProtCostante As Boolean, ByVal strProtCost As String, ByVal nProtProg As Integer, _
                                      ByVal StrProt As String, _
                                      ByVal bSend As Boolean, ByVal strSendTipo As String, ByVal strSendOggetto As String, _
                                      ByVal bSendRiceviconferma As Boolean, ByVal bSendAgente As Boolean, ByRef strSendErrors As String, _
                                      ByVal bModaleOutlook As Boolean) As Boolean

        Try
            ' This forwards every argument to the overload that takes one more trailing argument,
            ' passing False for it. strFileOut is ByRef, so the value that overload sets comes
            ' back to the caller.
            Return GeneraFileBncgstsc(strTipofile, strModello, strFileOut, nTipoModello, bModifWordAfter, strDtElab, _
                                      bCalcInt, strDataCalc, bSolosollecito, nSolosollec, bIncrSollec, bApplicaint, _
                                      dPerc, bProtCostante, strProtCost, nProtProg, StrProt, bSend, strSendTipo, _
                                      strSendOggetto, bSendRiceviconferma, bSendAgente, strSendErrors, bModaleOutlook, False)

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

#End Region
End Class
