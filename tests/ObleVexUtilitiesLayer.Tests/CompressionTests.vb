Imports System.IO
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports Xunit

' AppBase holds shared state (server offset, user, connection), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CompressionTests
    <Theory>
    <InlineData("<Solicitud>1|Ñandú €|</Solicitud>#")>
    <InlineData("")>
    Public Sub RoundTripKeepsText(texto As String)
        ' The output is base64 text (it is decoded with Convert.FromBase64String below), and both
        ' the empty string and accented or symbol characters must come back unchanged after the
        ' round trip.
        Assert.Equal(texto, CompressionUtilities.ZipDeCompress_NoBase64(CompressionUtilities.ZipCompress_NoBase64(texto)))
    End Sub

    <Fact>
    Public Sub RejectsShortOrNegativeLengthOrNonBase64()
        ' Three bytes cannot hold the four-byte length prefix, so decompression must fail with
        ' InvalidDataException.
        Assert.Throws(Of InvalidDataException)(Function() CompressionUtilities.ZipDeCompress_NoBase64(Convert.ToBase64String({1, 2, 3})))
        Dim negativo = Convert.FromBase64String(CompressionUtilities.ZipCompress_NoBase64("hola"))
        ' Overwrites that prefix with -1; a negative length must be rejected rather than used.
        BitConverter.GetBytes(-1).CopyTo(negativo, 0)
        Assert.Throws(Of InvalidDataException)(Function() CompressionUtilities.ZipDeCompress_NoBase64(Convert.ToBase64String(negativo)))
        Assert.Throws(Of FormatException)(Function() CompressionUtilities.ZipDeCompress_NoBase64("no es base64!"))
    End Sub
End Class
