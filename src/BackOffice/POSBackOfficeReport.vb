Namespace POSBackOfficeReport

    Public Class ReportShareSQL
        ''' <summary>Non-zero when shops are chosen under their master shops.</summary>
        Public Shared Function BackOfficeReport_IsDisplayShopByMasterShop(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal conn As MySqlConnection) As Integer
            ' Only the first row of BackOfficeSetting is read; with no row the answer is 0, so
            ' shops are not chosen under master shops.
            Dim dt As DataTable = objDB.List("SELECT DisplayShopByMasterShop FROM BackOfficeSetting", conn)
            If dt.Rows.Count = 0 Then Return 0
            Return dt.Rows(0)(0)
        End Function
    End Class

    Public Class BackOfficeReport
        ''' <summary>
        ''' The flexible set products sold in the listed shops from fromDate up to, not including,
        ''' toDate, each followed by the component products chosen in it; grouped by shop and/or sale
        ''' mode when asked.
        ''' </summary>
        Public Function ProductDetailInFlexibleSetReport(ByVal conn As MySqlConnection, ByVal grayColor As String, ByVal adminColor As String, ByVal langID As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal shopIDList As String, ByVal byShop As Boolean, ByVal bySaleMode As Boolean, ByVal appPath As String, ByVal staffRole As Integer) As String
            ' CONCAT_WS skips NULLs, so the leading NULL keeps the call valid when neither flag is
            ' set, and the name is then empty. With both flags set, a row reads for example "North
            ' Shop A - Dine In".
            Dim groupName As String = "CONCAT_WS(' - ', NULL" & If(byShop, ", pl.ProductLevelName", "") & If(bySaleMode, ", sm.SaleModeName", "") & ")"
            ' A component line is an OrderDetail that has a parent line, and it takes SetID and
            ' SetName from the parent's product; a set's own line takes its own. IsComponent (0
            ' for the set, 1 for its parts) follows SetName and SetID in the ORDER BY, so each set
            ' comes before its parts. Spaces are stripped from the shop list so "11, 12" still
            ' matches, and toDate is excluded.
            Dim dt As DataTable = New POSMySQL.POSControl.CDBUtil().List("SELECT " & groupName & " AS GroupName, " &
                "COALESCE(ps.ProductID, p.ProductID) AS SetID, COALESCE(ps.ProductName, p.ProductName) AS SetName, " &
                "pd.OrderDetailID IS NOT NULL AS IsComponent, p.ProductName, SUM(d.Amount) AS Qty, SUM(d.TotalPrice) AS Price " &
                "FROM OrderDetail d JOIN OrderTransaction t ON t.TransactionID = d.TransactionID " &
                "JOIN ProductLevel pl ON pl.ProductLevelID = t.ShopID JOIN SaleMode sm ON sm.SaleModeID = t.SaleModeID " &
                "JOIN Product p ON p.ProductID = d.ProductID " &
                "LEFT JOIN OrderDetail pd ON pd.OrderDetailID = d.ParentOrderDetailID LEFT JOIN Product ps ON ps.ProductID = pd.ProductID " &
                "WHERE t.SaleDate >= @p0 AND t.SaleDate < @p1 AND FIND_IN_SET(t.ShopID, REPLACE(@p2, ' ', '')) > 0 " &
                "AND (p.IsFlexibleSet = 1 OR pd.OrderDetailID IS NOT NULL) " &
                "GROUP BY GroupName, SetID, SetName, IsComponent, p.ProductID, p.ProductName " &
                "ORDER BY GroupName, SetName, SetID, IsComponent, p.ProductName", conn, fromDate, toDate, shopIDList)

            ' Header texts come from node 999, column Lang plus langID (for example Lang2). IDs 1,
            ' 2 and 4 fall back to the English defaults when the file has no text for them.
            Dim dtLang As DataTable = BackOfficeSettingSQL.GetLanguageDataTable(appPath, "Language01.xml", 999, 1)
            Dim lang As String = "Lang" & langID
            Dim html As New Text.StringBuilder("<table width=""100%"" cellpadding=""2"" cellspacing=""1"">")
            html.Append("<tr bgcolor=""" & adminColor & """><th>" & BackOfficeSettingSQL.GetLanguageText(dtLang, 1, lang, "Product") &
                "</th><th>" & BackOfficeSettingSQL.GetLanguageText(dtLang, 2, lang, "Quantity") &
                "</th><th>" & BackOfficeSettingSQL.GetLanguageText(dtLang, 4, lang, "Total Price") & "</th></tr>")
            Dim lastGroup As String = Nothing
            For Each row As DataRow In dt.Rows
                ' Rows arrive sorted by GroupName, so a bold header row is written once, just
                ' before each group's first row. Without grouping, no header row is written.
                If (byShop Or bySaleMode) And row("GroupName") <> lastGroup Then
                    lastGroup = row("GroupName")
                    html.Append("<tr><td colspan=""3""><b>" & HttpUtility.HtmlEncode(lastGroup) & "</b></td></tr>")
                End If
                ' A set line shows only its summed quantity, on the gray background. Its parts are
                ' indented and show quantity and price: 2 and 100 format as "2" and "100.00", and
                ' 1.5 as "1.5".
                If row("IsComponent") = 0 Then
                    html.Append("<tr bgcolor=""" & grayColor & """><td>" & HttpUtility.HtmlEncode(row("ProductName")) & "</td><td align=""right"">" & CDec(row("Qty")).ToString("#,##0.##") & "</td><td></td></tr>")
                Else
                    html.Append("<tr><td>&nbsp;&nbsp;&nbsp;" & HttpUtility.HtmlEncode(row("ProductName")) & "</td><td align=""right"">" & CDec(row("Qty")).ToString("#,##0.##") & "</td><td align=""right"">" & CDec(row("Price")).ToString("#,##0.00") & "</td></tr>")
                End If
            Next
            Return html.Append("</table>").ToString
        End Function
    End Class

End Namespace
