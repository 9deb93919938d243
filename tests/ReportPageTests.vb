''' <summary>
''' Drives the page as started by the README (start.sh). Sales lie in the last full year (Y): a lunch
''' set in shop 11 on 31 December at 23:00, another in the new year's first hour, and a dinner set in
''' shop 12 the same 31 December by take away.
''' </summary>
Public Class ReportPageTests
    ''' <summary>
    ''' Using last year keeps every seeded sale in the past and inside the year lists, which span
    ''' Today.Year - 5 to Today.Year.
    ''' </summary>
    Private ReadOnly Y As Integer = Today.Year - 1
    Private ReadOnly page As New PageClient

    Public Sub New()
        PageClient.Sql("DELETE FROM OrderDetail WHERE OrderDetailID >= 900; DELETE FROM OrderTransaction WHERE TransactionID >= 900;" &
            "DELETE FROM Product WHERE ProductID >= 900; DELETE FROM ProductLevel WHERE ProductLevelID = 23; DELETE FROM StaffRoleAccess WHERE StaffRoleID = 2;" &
            "INSERT INTO ProductLevel VALUES (23, 'South Shop Closed', 0, 2); INSERT INTO StaffRoleAccess VALUES (2, 23);" &
            "INSERT INTO Product VALUES (901, 'Lunch Set', 1), (902, 'Fried Rice', 0), (903, 'Iced Tea', 0), (904, 'New Year Soup', 0), (905, 'Dinner Set', 1), (906, 'Green Curry', 0);" &
            $"INSERT INTO OrderTransaction VALUES (901, 11, '{Y}-12-31 23:00', 1), (902, 11, '{Y + 1}-01-01 00:30', 1), (903, 12, '{Y}-12-31 12:00', 2);" &
            "INSERT INTO OrderDetail VALUES (901, 901, 901, 2, 300, NULL), (902, 901, 902, 2, 100, 901), (903, 901, 903, 2, 40, 901)," &
            "(904, 902, 901, 1, 150, NULL), (905, 902, 904, 1, 60, 904), (906, 903, 905, 1, 200, NULL), (907, 903, 906, 1, 80, 906);" &
            "UPDATE BackOfficeSetting SET DisplayShopByMasterShop = 0;")
    End Sub

    Private Function Report(ByVal fields As Dictionary(Of String, String), Optional ByVal query As String = "") As String
        ' Opening first gives Post fresh hidden fields and default selections to send along with
        ' the button's name.
        page.Open()
        fields("cmdDisplayReport") = "Generate Report"
        page.Post(fields, query)
        Return page.Part("HeaderResult") & page.Part("ResultData")
    End Function

    Private Function Daily(ByVal day As Integer, ByVal month As Integer, Optional ByVal shop As String = "11") As Dictionary(Of String, String)
        ' The day and month go in as strings; shop "0" is used later for All Shops.
        Return New Dictionary(Of String, String) From {{"cboShopInfo", shop}, {"cboDailDay", day}, {"cboDailyMonth", month}, {"cboDailyYear", Y}}
    End Function

    <Fact>
    Public Sub OpenPage_ShowsLabelsDatesAndTheRolesShopsInEitherLayout()
        page.Open()
        Assert.Equal("Product Detail In Flexible Set Report", page.Part("lblHeader"))
        Assert.Contains($"<option selected=""selected"" value=""{Today.Year}"">", page.Part("cboRangeEndYear"))
        Assert.Contains($"<option selected=""selected"" value=""{Today.Day}"">", page.Part("cboDailDay"))
        Dim combo As String = page.Part("cboShopInfo")
        ' Without the master-shop layout there is a single list of the role's shops by name, and
        ' the Closed shop is not in it.
        Assert.Matches("(?s)All Shops.*>North Shop A<.*>North Shop B<.*>South Shop<", combo)
        Assert.DoesNotContain("Closed", combo)
        Assert.DoesNotContain("chklMasterShop", page.Html)

        ' With the setting on, the page replaces the shop combo with master-shop and shop checkbox
        ' lists.
        PageClient.Sql("UPDATE BackOfficeSetting SET DisplayShopByMasterShop = 1;")
        page.Open()
        Assert.Contains(">North<", page.Part("chklMasterShop"))
        Assert.Contains(">South<", page.Part("chklMasterShop"))
        Assert.Contains("South Shop", page.Part("chklShopInfo"))
        Assert.DoesNotContain("cboShopInfo", page.Html)
    End Sub

    <Fact>
    Public Sub TickingAMasterShop_LeavesOnlyItsShops()
        PageClient.Sql("UPDATE BackOfficeSetting SET DisplayShopByMasterShop = 1;")
        page.Open()
        ' Naming the first box as __EVENTTARGET mimics the postback that ticking it triggers.
        ' North's shops stay and South Shop goes.
        page.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "chklMasterShop$0"}, {"chklMasterShop$0", "1"}})
        Dim shops As String = page.Part("chklShopInfo")
        Assert.Contains("North Shop A", shops)
        Assert.Contains("North Shop B", shops)
        Assert.DoesNotContain("South Shop", shops)
    End Sub

    <Fact>
    Public Sub DailyReport_ListsTheChosenShopsSetsAndComponents()
        ' The 23:00 sale counts because the day runs to the next midnight; the 00:30 sale and shop
        ' 12's dinner do not.
        Dim html As String = Report(Daily(31, 12))
        Assert.Contains($"North Shop A(31 December {Y})", html)
        Assert.Matches("Lunch Set</td><td[^>]*>2</td>.*Fried Rice</td><td[^>]*>2</td><td[^>]*>100.00<.*Iced Tea</td><td[^>]*>2</td><td[^>]*>40.00<", html)
        Assert.DoesNotContain("Dinner Set", html)
        Assert.DoesNotContain("New Year Soup", html)
        ' The stamp must match the dd MMMM yyyy HH:mm:ss pattern.
        Assert.Matches("^Report created on \d\d \w+ \d{4} \d\d:\d\d:\d\d$", page.Part("CreateReportDate"))
    End Sub

    <Fact>
    Public Sub PeriodRules_DecemberRollsOver_RangeKeepsItsEndDay_QueryStringWins()
        ' December's month ends at the next January 1, so the 00:30 sale in the new year stays
        ' out.
        Dim html As String = Report(New Dictionary(Of String, String) From {{"period", "optMonthly"}, {"cboShopInfo", "11"}, {"cboMonthlyMonth", "12"}, {"cboMonthlyYear", Y}})
        Assert.Contains($"(December {Y})", html)
        Assert.Contains("Fried Rice", html)
        Assert.DoesNotContain("New Year Soup", html)

        html = Report(New Dictionary(Of String, String) From {{"period", "optDateRange"}, {"cboShopInfo", "11"},
            {"cboRangeStartDay", "30"}, {"cboRangeStartMonth", "12"}, {"cboRangeStartYear", Y}, {"cboRangeEndDay", "31"}, {"cboRangeEndMonth", "12"}, {"cboRangeEndYear", Y}})
        ' The 23:00 sale on the end day is included, so a range runs until after its last day.
        Assert.Contains($"(30 December {Y}-31 December {Y})", html)
        Assert.Contains("Fried Rice", html)

        ' The query-string dates override the posted day and move the report to the new year's
        ' first day.
        html = Report(Daily(31, 12), $"?fromDate={Y + 1}-01-01&toDate={Y + 1}-01-02")
        Assert.Contains("New Year Soup", html)
        Assert.DoesNotContain("Fried Rice", html)
    End Sub

    <Fact>
    Public Sub AllShopsBySaleMode_GroupsEveryShopsSetsUnderTheirSaleMode()
        Dim fields As Dictionary(Of String, String) = Daily(31, 12, "0")
        fields("chkDisplayBySaleMode") = "on"
        Dim html As String = Report(fields)
        Assert.Contains("Report of All Shop(", html)
        ' Groups follow GroupName order, so Dine In comes before Take Away, and each set's
        ' components follow it.
        Assert.Matches("<b>Dine In</b>.*Lunch Set.*Fried Rice.*<b>Take Away</b>.*Dinner Set.*Green Curry</td><td[^>]*>1</td><td[^>]*>80.00<", html)
    End Sub

    <Fact>
    Public Sub Export_SendsTheLastReport_AndNoRowsAfterAnImpossibleDate()
        Report(Daily(31, 12))
        page.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "cmdExportData"}})
        ' The export reuses the last report and names the file with a timestamp.
        Assert.Matches("^attachment; filename=ProductDetailInSet\d{8}_\d{6}\.xls$", page.Response.Content.Headers.GetValues("Content-Disposition").Single)
        Assert.Contains($"North Shop A(31 December {Y})", page.Html)
        Assert.Contains("Fried Rice", page.Html)

        ' 31 February is rejected, and exporting afterwards carries no rows from the earlier
        ' report.
        Report(Daily(31, 2))
        Assert.Equal("Invalid Select Date", page.Part("errorMsg"))
        page.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "cmdExportData"}})
        Assert.DoesNotContain("Fried Rice", page.Html)
    End Sub
End Class
