' Holds a picked file's name, content type, path and bitmap, and keeps ImageBase64 in step with
' the bitmap, because every assignment through img re-encodes it. Rotar90 rotates into a new
' bitmap and stores it directly. ReduceImage then resizes it and assigns through img, so each
' rotation refreshes the Base64 once.
Imports SkiaSharp
Namespace Structures
    Public Class FilePicked
        Public Property NombreFichero As String
        Public Property ContentType As String
        Public Property ImageBase64 As String
        Public Property FullPath As String
        Private Property _img As SKBitmap
        Public Property img As SKBitmap
            Get
                Return _img
            End Get
            Set(value As SKBitmap)
                _img = value
                ' Re-encodes on every set. Rotar90 writes _img directly so the unscaled
                ' intermediate is never encoded.
                _toBase64()
            End Set
        End Property
        Sub Rotar90()
            If img IsNot Nothing Then
                Dim result As SKBitmap = New SKBitmap(img.Height, img.Width)

                Using surface As SKCanvas = New SKCanvas(result)
                    ' The width and height are swapped. Translating by the old height and then
                    ' rotating 90 degrees clockwise places the source inside the new bitmap.
                    surface.Translate(img.Height, 0)
                    surface.RotateDegrees(90)
                    surface.DrawBitmap(img, 0, 0)
                End Using
                _img = result
                ReduceImage()
                result.Dispose()
            End If

        End Sub
        Sub ReduceImage()
            Dim origen_ancho As Integer = img.Height
            Dim origen_alto As Integer = img.Width
            Dim destino_ancho As Integer = origen_alto
            Dim destino_alto As Integer = origen_ancho
            ' Despite the names, origen_ancho holds the height and origen_alto the width. If
            ' either side exceeds 1080, the longer side becomes 1080. For example, 2000x1000 gives
            ' ratio 2, first 2160x1080, then 1080x540.
            If origen_ancho > 1080 OrElse origen_alto > 1080 Then
                Dim MAX_ALTO As Integer = 1080
                Dim MAX_ANCHO As Integer = 1080
                Dim ratio As Double = origen_alto / origen_ancho
                destino_ancho = MAX_ANCHO * ratio
                destino_alto = destino_ancho / ratio
                If destino_ancho > MAX_ANCHO OrElse destino_alto > MAX_ALTO Then
                    If destino_ancho > destino_alto Then
                        destino_ancho = MAX_ANCHO
                        destino_alto = destino_ancho / ratio
                    Else
                        destino_alto = MAX_ALTO
                        destino_ancho = destino_alto * ratio
                    End If
                End If
            End If
            ' Below the limit this resizes to the same size, producing a new bitmap that the
            ' setter encodes.
            Dim dst As SKBitmap = img.Resize(New SKImageInfo(destino_ancho, destino_alto), SKFilterQuality.Medium)
            img = dst
        End Sub
        Private Sub _toBase64()
            Dim Bytes() As Byte
            ' Encodes as JPEG at quality 80.
            Using data As SKData = img.Encode(SKEncodedImageFormat.Jpeg, 80)
                Using memStream As New IO.MemoryStream()
                    data.SaveTo(memStream)
                    Bytes = memStream.ToArray()
                End Using
            End Using
            ImageBase64 = Convert.ToBase64String(Bytes)
        End Sub
    End Class
End Namespace
