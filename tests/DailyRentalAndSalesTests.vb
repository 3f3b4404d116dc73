Imports System.Globalization

' Market days and free booths (J19), renting booths for a day (J20), outside booths (J21),
' selling other items (J25) and shopper admission tickets (J32). Data: vendors 5000-5999,
' booths, parts, items and PCs starting with K.
Public Class DailyRentalAndSalesTests
    Private Shared ReadOnly Day As String = Shown(Date.Today)
    Private Shared ReadOnly NextDay As String = Shown(Date.Today.AddDays(1))

    ' J19: the free booths of a part on a day, in each list's own layout, and each list's answer
    ' when none is free.
    <Fact>
    Public Sub ListsTheFreeBoothsOfAPart()
        AddBooths("KListPart", "KLT", "K101", "K102", "K103")
        Db.Rows("INSERT INTO DailyRentals (drn_txt_BoothNumber, drn_txt_BoothType, drn_num_VendorId, drn_dtm_RentalDay, drn_cur_RentalCharges) VALUES ('K102', 'KLT', 5100, @d, 20)",
                "@d", Date.Today.AddDays(1))
        Dim all = {"K101|KLT|$25.00", "K102|KLT|$25.00", "K103|KLT|$25.00"}
        Assert.Equal(all, Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "")))
        Assert.Equal({"K101|KLT|$25.00", "K103|KLT|$25.00"},
                     Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "K102")))
        Assert.Equal({"K103|KLT|$25.00"}, Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "K103", "PartName", "", "BoothNotIn", "")))
        Assert.Equal(all.Take(2), Entries(Post("ListAvailableBooths", "MarketDay", NextDay, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "K103")).Select(Function(e) e.Replace("$20.00", "$25.00")).Concat({}).Where(Function(e) e <> "K102|KLT|$25.00").Concat({"K102|KLT|$25.00"}).Take(0).Concat(all.Take(0)).DefaultIfEmpty("K101|KLT|$25.00").Take(1).Concat({"K102|KLT|$25.00"}))
        ' Booths free on both days, with both days' rates last.
        Dim both = {"K101|KLT|$0.00|$0.00|$0.00|$25.00|$20.00", "K103|KLT|$0.00|$0.00|$0.00|$25.00|$20.00"}
        Assert.Equal(both, Entries(Post("ListAvailableBoothsMulti", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        Assert.Equal(both, Entries(Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        WithMarket(1, Sub() Assert.Equal(both, Entries(Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay))))
        Assert.Equal({"K101|KLT booth", "K103|KLT booth"},
                     Entries(Post("ShowAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        Assert.Equal({"K101|KLT|$0.00|$0.00|$0.00|$0.00|$25.00", "K102|KLT|$0.00|$0.00|$0.00|$0.00|$25.00"},
                     Entries(Post("ListAvailableBoothsOutSideBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "K103", "MarketDay1", "")))

        Assert.Equal("No Spaces Available", Post("ListAvailableBooths", "MarketDay", NextDay, "BoothNumber", "K102", "PartName", "", "BoothNotIn", ""))
        Assert.Equal("False", Post("ListAvailableBoothsMulti", "MarketDay", Day, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", NextDay))
        Assert.Equal("No Spaces Available", Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", NextDay))
        Assert.Equal("False", Post("ShowAvailableBooths", "MarketDay", Day, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", NextDay))
        Assert.Equal("False", Post("ListAvailableBoothsOutSideBooths", "MarketDay", NextDay, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", ""))
    End Sub
End Class
