Imports ObleVex.UtilitiesLayer.Code
Imports ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile
Imports Xunit

Public Class UtilitiesTests
    <Fact>
    Public Sub ServerDateTimeKeepsServerOffset()
        ' Assignment keeps an offset from the local clock, so after the sleep the difference still
        ' stays near two hours; the final assignment resets the offset for later tests.
        AppBase.ServerDateTime = Date.Now.AddHours(2)
        Threading.Thread.Sleep(1100)
        Assert.InRange((AppBase.ServerDateTime - Date.Now).TotalSeconds, 7198, 7201)
        AppBase.ServerDateTime = Date.Now.AddMinutes(-5)
        Assert.InRange((AppBase.ServerDateTime - Date.Now).TotalSeconds, -301, -298)
        AppBase.ServerDateTime = Date.Now
    End Sub

    <Fact>
    Public Sub MiFareTagToUidReadsBytesFromLast()
        ' Hex pairs are taken from the end: A1B2C3D4 becomes 0xD4C3B2A1 = 3569595041, and B7C8D
        ' gives 8D 7C 0B = 9272331. OK- lists decimal bytes, and eight bytes come back as hex.
        Assert.Equal("3569595041", MyUtilities.MiFareTAGToUID("A1B2C3D4"))
        Assert.Equal("9272331", MyUtilities.MiFareTAGToUID("B7C8D"))
        Assert.Equal("3569595041", MyUtilities.MiFareTAGToUID("OK-161-178-195-212"))
        Assert.Equal("0706050403020100", MyUtilities.MiFareTAGToUID("OK-0-1-2-3-4-5-6-7"))
        Dim ex = Assert.Throws(Of Exception)(Function() MyUtilities.MiFareTAGToUID("ERR-sin tarjeta"))
        Assert.Contains("sin tarjeta", ex.Message)
        Assert.Throws(Of FormatException)(Function() MyUtilities.MiFareTAGToUID("XX-1-2"))
        Assert.Throws(Of FormatException)(Function() MyUtilities.MiFareTAGToUID(" "))
    End Sub
End Class
