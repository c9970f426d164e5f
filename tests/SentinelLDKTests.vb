Imports Xunit

' The lookups that the key check rests on.
Public Class SentinelLDKTests
    <Fact>
    Public Sub HaspMessageListsOnlyKnownNumbers()
        Assert.Equal("HASP protection key no longer available", SentinelLDK.HaspMessage.GetHaspMessage(7))
        Assert.Null(SentinelLDK.HaspMessage.GetHaspMessage(35))
    End Sub

    <Fact>
    Public Sub VendorCodeMatchesTheExactBatchCode()
        Assert.Equal("<VENDOR_CODE_2>", SentinelLDK.VenderCode.GetVendorCode("MYTZK"))
        ' Batch codes match case-sensitively, so lowercase or unknown codes give Nothing.
        Assert.Null(SentinelLDK.VenderCode.GetVendorCode("mytzk"))
        Assert.Null(SentinelLDK.VenderCode.GetVendorCode("XYZ"))
    End Sub
End Class
