' Resolves the folders used for generated documents and for templates from business settings, with
' user-level values taking precedence over general ones. LeggiPercorsi loads the base folder and
' two subfolder names into instance fields, and GetPathDaGenerare and GetPathModello then combine
' those fields into final paths, so LeggiPercorsi must run before either path method. Each method
' either rethrows errors as NTSException or reports them through a remote event, depending on
' CLN__STD.GestErrorCallThrow.
Imports System.Data.OleDb

Imports SytaVan.CLN__STD

Partial Public Class CLE__STWO
    Inherits CLE__WORD

    ''' <summary>
    ''' Loads the base folder first, then both subfolder names, and stops at the first step that
    ''' returns False. When an error is reported through the remote event instead of thrown, the
    ''' function ends without a Return and so yields False.
    ''' </summary>
    Public Overridable Function LeggiPercorsi() As Boolean
        Try
            If Not Me.LeggiCartella_per_documenti() Then Return False
            If Not Me.LeggiNomeSottocartella() Then Return False
            If Not Me.LeggiNomeSottocartellaIn() Then Return False
            Return True
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function LeggiNomeSottocartella() As Boolean
        Dim strBus As String = ""
        Try
            ' Drops the first two characters of PrgParent and prefixes "BS"; for example
            ' "BS__STWO" becomes "__STWO", then "--STWO", giving "BS--STWO". PadRight(2) keeps
            ' Substring(2) from failing on names shorter than two characters, which then yield
            ' just "BS".
            strBus = "BS" & Me.PrgParent.PadRight(2).Substring(2).Replace("__", "--").Trim()
            Me.strNomesottocartella = oCldStwo.GetSettingBus(strBus, "OPZIONIUT", ".", "Nomesottocartella", _
                                                                      ".", " ", ".").Trim()
            ' The code treats "." as "no value found", so the user-level OPZIONIUT setting wins
            ' and the general OPZIONI setting is read only as a fallback.
            If Me.strNomesottocartella = "." Then
                Me.strNomesottocartella = oCldStwo.GetSettingBus(strBus, "OPZIONI", ".", "Nomesottocartella", _
                                                                          ".", " ", ".").Trim()
            End If
            ' "DEFAULT" is the marker that GetPathDaGenerare checks in order to take the folder
            ' from the template file instead.
            If Me.strNomesottocartella = "." Then
                Me.strNomesottocartella = "DEFAULT"
            End If
            ' The comparison ignores case, so "opnome" also makes the current user's name the
            ' subfolder.
            If UCase(Me.strNomesottocartella) = "OPNOME" Then
                Me.strNomesottocartella = oApp.User.Nome.Trim()
            End If
            Return True
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function LeggiNomeSottocartellaIn() As Boolean
        Dim strBus As String = ""
        Try
            ' Builds the same key as LeggiNomeSottocartella, but reads the NomesottocartellaIn
            ' setting through the same fallback chain, used for template paths.
            strBus = "BS" & Me.PrgParent.PadRight(2).Substring(2).Replace("__", "--").Trim()
            Me.strNomesottocartellaIn = oCldStwo.GetSettingBus(strBus, "OPZIONIUT", ".", "NomesottocartellaIn", _
                                                                      ".", " ", ".").Trim()
            If Me.strNomesottocartellaIn = "." Then
                Me.strNomesottocartellaIn = oCldStwo.GetSettingBus(strBus, "OPZIONI", ".", "NomesottocartellaIn", _
                                                                          ".", " ", ".").Trim()
            End If
            If Me.strNomesottocartellaIn = "." Then
                Me.strNomesottocartellaIn = "DEFAULT"
            End If
            If UCase(Me.strNomesottocartellaIn) = "OPNOME" Then
                Me.strNomesottocartellaIn = oApp.User.Nome.Trim()
            End If
            Return True
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function LeggiCartella_per_documenti() As Boolean
        Try
            ' Reads from the fixed "BS--AOLE" key rather than the caller's own key, falling back
            ' to the Office directory.
            Me.strCartella_per_documenti = oCldStwo.GetSettingBus("BS--AOLE", "OPZIONI", ".", "Cartella_per_documenti", _
                                                                   oApp.OfficeDir, " ", oApp.OfficeDir)
            ' Guarantees a trailing backslash so the subfolder name can be appended directly; an
            ' empty value becomes just "\".
            If Right(strCartella_per_documenti, 1) <> "\" Then
                Me.strCartella_per_documenti = Me.strCartella_per_documenti & "\"
            End If
            Return True
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function GetPathDaGenerare(ByVal stredModello As String) As String
        Dim strPerc As String = ""
        Try
            ' For example, a base of "C:\Docs\" with subfolder "OUT" gives "C:\Docs\OUT\". With
            ' "DEFAULT", the folder comes from GetPercorsoDaFile for the template instead.
            If strNomesottocartella = "DEFAULT" Then
                strPerc = Me.GetPercorsoDaFile(stredModello)
            Else
                strPerc = Me.strCartella_per_documenti & strNomesottocartella
            End If
            ' A blank result, for example from GetPercorsoDaFile, falls back to the Office
            ' directory so callers never receive an empty path.
            If strPerc.Trim() = "" Then
                strPerc = oApp.OfficeDir
            End If
            If Right(strPerc, 1) <> "\" Then
                strPerc = strPerc & "\"
            End If
            Return strPerc
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
            Return ""
        End Try
    End Function
    Public Overridable Function GetPathModello(ByVal stredModello As String) As String
        Dim strPerc As String = ""
        Try
            ' Mirrors GetPathDaGenerare but uses the NomesottocartellaIn subfolder, so templates
            ' and generated documents can live in different folders.
            If strNomesottocartellaIn = "DEFAULT" Then
                strPerc = Me.GetPercorsoDaFile(stredModello)
            Else
                strPerc = Me.strCartella_per_documenti & strNomesottocartellaIn
            End If
            If strPerc.Trim() = "" Then
                strPerc = oApp.OfficeDir
            End If
            If Right(strPerc, 1) <> "\" Then
                strPerc = strPerc & "\"
            End If
            Return strPerc
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
            ' Reached only when the error is reported through the remote event rather than thrown.
            Return ""
        End Try
    End Function

    Public Overridable Function GetEmailOperatFromUser(ByVal strUser As String, ByRef strEmail As String) As Boolean
        Try
            ' Passes the current company code along with the user. On a reported but not thrown
            ' error, the function returns False.
            Return oCldStwo.GetEmailOperatFromUser(strDittaCorrente, strUser, strEmail)
        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
End Class
