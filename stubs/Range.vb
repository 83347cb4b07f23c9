' Sostituto di Microsoft.Office.Interop.Word.Range (Word non gira qui e il suo pacchetto interop non
' è disponibile): il punto del documento in cui il motore di stampa unione sostituto (CLE__WORD)
' mette un campo immagine o documento. Il suo testo prende il posto del campo; un'immagine vi compare
' come [IMMAGINE <file> <altezza>x<larghezza>].
Namespace Global.Microsoft.Office.Interop.Word

    Public Class Range

        Private lstParti As New List(Of Object)         ' Testi (String) e immagini (InlineShape), in ordine
        Private oInlineShapes As InlineShapes

        Public Sub New()
            oInlineShapes = New InlineShapes(Me)
        End Sub

        ' Il testo del range: i testi e le immagini nell'ordine in cui sono stati messi
        Public ReadOnly Property Text As String
            Get
                Dim sbTesto As New System.Text.StringBuilder
                For Each oParte As Object In lstParti
                    If TypeOf oParte Is InlineShape Then
                        sbTesto.Append(CType(oParte, InlineShape).Testo)
                    Else
                        sbTesto.Append(CStr(oParte))
                    End If
                Next
                Return sbTesto.ToString
            End Get
        End Property

        ' Le immagini del range
        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return oInlineShapes
            End Get
        End Property

        ' Inserisce nel range il testo del file indicato
        Public Sub InsertFile(ByVal FileName As String)
            lstParti.Add(File.ReadAllText(FileName, System.Text.Encoding.UTF8))
        End Sub

        Friend Sub AggiungiImmagine(ByVal oShape As InlineShape)
            lstParti.Add(oShape)
        End Sub

    End Class

    Public Class InlineShapes

        Private oRange As Range

        Friend Sub New(ByVal oRangeProprietario As Range)
            oRange = oRangeProprietario
        End Sub

        ' Aggiunge al range l'immagine del file indicato, con la sua dimensione naturale in punti
        Public Function AddPicture(ByVal FileName As String) As InlineShape
            Dim oShape As New InlineShape(FileName)
            oRange.AggiungiImmagine(oShape)
            Return oShape
        End Function

    End Class

    Public Class InlineShape

        Private strFile As String
        Public Height As Single                          ' Altezza in punti
        Public Width As Single                           ' Larghezza in punti

        Friend Sub New(ByVal strFileImmagine As String)
            strFile = strFileImmagine
            ' Il file si legge con un FileStream, che segue la mappatura dei percorsi di Mono
            Using fsImmagine As New FileStream(strFileImmagine, FileMode.Open, FileAccess.Read)
                Using imgImmagine As System.Drawing.Image = System.Drawing.Image.FromStream(fsImmagine)
                    Height = CSng(imgImmagine.Height * 72 / imgImmagine.VerticalResolution)
                    Width = CSng(imgImmagine.Width * 72 / imgImmagine.HorizontalResolution)
                End Using
            End Using
        End Sub

        ' Come l'immagine compare nel testo del documento
        Friend ReadOnly Property Testo As String
            Get
                Return "[IMMAGINE " & strFile & " " & Height.ToString(System.Globalization.CultureInfo.InvariantCulture) & "x" & Width.ToString(System.Globalization.CultureInfo.InvariantCulture) & "]"
            End Get
        End Property

    End Class

End Namespace
