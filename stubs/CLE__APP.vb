' Sostituto dell'oggetto applicazione CLE__APP del framework: cartelle, ditta, utente, formati,
' traduzione dei messaggi e percorsi usati dai sostituti (database, posta, fax, stampante).
Public Class CLE__APP

    ' Utente collegato
    Public Class CLE__USER
        Public Nome As String = ""            ' Nome dell'operatore (o indirizzo e-mail di invio)
    End Class

    Public ServerDir As String = ""           ' Cartella dei componenti sul server
    Public NetDir As String = ""              ' Cartella di rete dell'installazione
    Public OfficeDir As String = ""           ' Cartella dei modelli e dei documenti di Office
    Public ErrorLogFile As String = ""        ' File di log degli errori
    Public Ditta As String = ""               ' Codice della ditta corrente
    Public InfoError As String = ""           ' Informazioni aggiunte ai messaggi di errore
    Public User As New CLE__USER              ' Utente collegato

    Public FormatImporti As String = ""       ' Formato degli importi in valuta di conto
    Public FormatImpVal As String = ""        ' Formato degli importi in valuta
    Public FormatQta As String = ""           ' Formato delle quantita'
    Public FormatSconti As String = ""        ' Formato degli sconti
    Public FormatPrzUn As String = ""         ' Formato dei prezzi unitari
    Public NDecPrzUn As Integer = 0           ' Decimali dei prezzi unitari
    Public NDecPrzUnVal As Integer = 0        ' Decimali dei prezzi unitari in valuta

    Public DbFile As String = ""              ' File SQLite del database della ditta
    Public MailPickupDir As String = ""       ' Cartella in cui vengono depositate le e-mail
    Public FaxDir As String = ""              ' Cartella in cui vengono depositati i fax
    Public PrinterDir As String = ""          ' Cartella in cui vengono depositate le stampe

    Public Overridable Function Tr(ByVal oObj As Object, ByVal lId As Long, ByVal strTesto As String) As String
        ' Una sola lingua: il testo resta quello originale
        Return strTesto
    End Function

End Class
