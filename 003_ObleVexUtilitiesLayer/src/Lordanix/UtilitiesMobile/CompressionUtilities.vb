' Packs text into a Base64 string of GZip data and unpacks it again. ZipCompress_NoBase64 encodes
' the text as UTF-16, GZips it and puts a 4-byte count of the uncompressed bytes in front.
' ZipDeCompress_NoBase64 reads that count back and uses it to limit how many bytes it inflates, so
' the two methods are meant to be used as a pair.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Lordanix.UtilitiesMobile

Public Class CompressionUtilities
    Public Shared Function ZipCompress_NoBase64(ByVal data As String) As String
        ' Converts the text into a byte array:
        Dim bytesMsg As Byte() = Encoding.Unicode.GetBytes(data)
        Dim ms As New MemoryStream()

        ' leaveOpen is True so ms stays usable after the GZip stream is disposed; the disposal at
        ' End Using is what writes the final compressed block, so ms is only read after it.
        Using gzipStream As New GZipStream(ms, CompressionMode.Compress, True)
            gzipStream.Write(bytesMsg, 0, bytesMsg.Length)
        End Using

        ms.Position = 0
        Dim outStream As New MemoryStream()
        Dim compressed As Byte() = New Byte(CInt(ms.Length - 1)) {}
        ms.Read(compressed, 0, compressed.Length)

        ' Layout is a 4-byte length of the UTF-16 input, in BitConverter's machine byte order,
        ' followed by the GZip bytes; "AB" gives a length of 4.
        Dim gzBuffer As Byte() = New Byte(compressed.Length + 3) {}
        Buffer.BlockCopy(compressed, 0, gzBuffer, 4, compressed.Length)
        Buffer.BlockCopy(BitConverter.GetBytes(bytesMsg.Length), 0, gzBuffer, 0, 4)
        Return Convert.ToBase64String(gzBuffer)
    End Function

    Public Shared Function ZipDeCompress_NoBase64(ByVal data As String) As String
        Dim gzBuffer As Byte() = Convert.FromBase64String(data)
        If gzBuffer.Length < 4 Then Throw New InvalidDataException("Formato de datos comprimidos incorrecto")
        Using ms As New MemoryStream()
            ' The prefix is the uncompressed byte count, and a negative value is rejected;
            ' inflating stops after that many bytes or when the GZip data runs out, whichever
            ' comes first.
            Dim msgLength As Integer = BitConverter.ToInt32(gzBuffer, 0)
            If msgLength < 0 Then Throw New InvalidDataException("Formato de datos comprimidos incorrecto")
            ms.Write(gzBuffer, 4, gzBuffer.Length - 4)

            Dim buffer As Byte() = New Byte(4095) {}

            ms.Position = 0
            Using output As New MemoryStream()
                Using gzipStream As New GZipStream(ms, CompressionMode.Decompress)
                    Dim remaining As Integer = msgLength
                    Dim read As Integer
                    Do While remaining > 0
                        read = gzipStream.Read(buffer, 0, Math.Min(buffer.Length, remaining))
                        If read <= 0 Then Exit Do
                        output.Write(buffer, 0, read)
                        remaining -= read
                    Loop
                End Using

                ' GetBuffer can be longer than the data written, so only output.Length bytes are
                ' decoded.
                Return Encoding.Unicode.GetString(output.GetBuffer(), 0, CInt(output.Length))
            End Using
        End Using
    End Function
End Class

End Namespace
