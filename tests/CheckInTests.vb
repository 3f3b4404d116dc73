Public Class CheckInTests
    <Fact>
    Public Sub GetVendorForCheckInChecksTheVendorId()
        Assert.Equal("Please enter a valid Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "abc"))
        Assert.Equal("Please enter a valid Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "0"))
        Assert.Equal("Please enter a valid numeric Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "12x"))
    End Sub
End Class
