' Serves a web page where a user picks shops and a date period, then renders a
' product-detail-in-set report as HTML and can download it as an Excel file. Page_Load checks
' access, opens the MySQL connection that every later handler in the same request uses, and loads
' the language tables; only on the first request does it fill the labels, date combos and shop
' lists. Shops are picked either through master-shop and shop checklists or through a single
' combo, depending on a setting, and GetSelectShopIDAndName reads whichever is visible.
' cmdDisplayReport_Click stores the finished HTML in Session("ReportResult"), so exporting only
' returns data after a report was generated in the same session.
Imports System.Web.UI.WebControls
Imports POSBackOfficeReport.BackOfficeReport
Imports BackOfficeClass.Configuration
Imports BackOfficeSettingSQL.BackOfficeSettingWebUtil

''' <summary>
''' Page class for the report; the Protected WithEvents fields below are the server controls
''' declared in the page markup.
''' </summary>
Public Class Reports_Report_ProductDetailInFlexible
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chklMasterShop As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlMasterShop As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents ShowMasterShop As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tdMasterShop As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents chkSelectAllShop As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chklShopInfo As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlShop As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents ShowShopInfoList As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cboShopInfo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ShowShopInfoCombo As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tdShopInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents optDaily As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboDailDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDailyMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDailyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optMonthly As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboMonthlyMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMonthlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optYearLy As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboYearlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optDateRange As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboRangeStartDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkDisplayByShop As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkDisplayBySaleMode As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdDisplayReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents tbCondition As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents HeaderResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents CreateReportDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdExportData As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ResultData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents showPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents errorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' objDB opens the connection, and objCnn holds it for the whole request until Page_Unload
    ''' closes it.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection


    ''' <summary>
    ''' invc is the invariant culture, used for the export file name; displayInvc follows the user's
    ''' language and formats the dates shown in the report header.
    ''' </summary>
    Private invc As System.Globalization.CultureInfo
    Private displayInvc As System.Globalization.CultureInfo
    Dim strCultureString As String
    Private langID As Integer

    Private getProp As New CPreferences
    Private getInfo As New CCategory
    Private Util As New POSMySQL.POSControl.UtilityFunction

    Private dtLangDefault As DataTable
    Private dtSaleReportLangData As DataTable
    Private dtLangData As DataTable
    ''' <summary>
    ''' Page labels are always read from the Lang2 column, while the creation-date prefix in
    ''' cmdDisplayReport_Click picks its column from Session("LangID").
    ''' </summary>
    Private strLangColumnName As String = "Lang2"
    Private FormatObject As New POSMySQL.POSControl.FormatClass

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Access is granted when the user is authenticated and the session flag for this report is
        ' set, or whenever the ForTestData setting is "1", which skips both checks.
        If (User.Identity.IsAuthenticated = True And Session("Report_ProductInFlexibleSet")) Or System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1" Then
            Try
                ' In test mode the staff role is forced to 1, which is the role later passed to
                ' the shop and report queries.
                If CDbl(System.Configuration.ConfigurationManager.AppSettings("ForTestData")) = 1 Then
                    Session("StaffRole") = 1
                End If
                If Session("LangID") Is Nothing Then
                    Session("LangID") = 1
                End If
                ' The connection is opened on every request, postbacks included, because the click
                ' handlers run after Load and use objCnn.
                objCnn = objDB.EstablishConnection
                langID = CInt(Session("LangID"))
                strCultureString = POSDBSQLFront.POSUtilSQL.GetCultureStringFromLanguage(objDB, objCnn, langID)
                displayInvc = New System.Globalization.CultureInfo(strCultureString)
                invc = System.Globalization.CultureInfo.InvariantCulture

                ' Row 2 of dtLangDefault supplies the "created on" prefix shown above the report.
                dtLangDefault = getProp.GetLangData(999, 2, -1, Request)
                SetLangaugeDataTable()

                ' The display-by-shop option is hidden and unchecked on every request, so the
                ' report is always generated with that flag False.
                chkDisplayByShop.Visible = False
                chkDisplayByShop.Checked = False
                ' On postbacks the combos and lists keep their items and selections from view
                ' state, so they are filled only once.
                If Not Page.IsPostBack Then
                    SetTextInLabel()
                    InitialDateCombo()
                    InitialLoadMasterShopIntoCombo()

                    HeaderResult.InnerHtml = ""
                    CreateReportDate.InnerHtml = ""
                    ResultData.InnerHtml = ""
                End If

            Catch ex As Exception
                ' Any failure during loading, such as a bad connection or a non-numeric
                ' ForTestData value, is shown as the full exception text.
                errorMsg.InnerHtml = ex.ToString
            End Try
        Else
            showPage.Visible = False
            errorMsg.InnerHtml = "Access Denied"
        End If
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        ' objCnn starts as a new connection object, so this call still has an object to act on
        ' when access was denied and no connection was opened.
        objCnn.Close()
    End Sub

    Private Sub InitialDateCombo()
        SetDisplayDayCombo(cboDailDay, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboDailyMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboDailyYear, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboMonthlyMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboMonthlyYear, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboYearlyYear, dtLangDefault, langID, strCultureString)
        SetDisplayDayCombo(cboRangeStartDay, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboRangeStartMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboRangeStartYear, dtLangDefault, langID, strCultureString)
        SetDisplayDayCombo(cboRangeEndDay, dtLangDefault, langID, strCultureString)
        SetDisplayMonthCombo(cboRangeEndMonth, dtLangDefault, langID, strCultureString)
        SetDisplayYearCombo(cboRangeEndYear, dtLangDefault, langID, strCultureString)
    End Sub

    ''' <summary>
    ''' dtLangData comes from node 203 of Language01.xml and holds this page's texts;
    ''' dtSaleReportLangData comes from node 6 and supplies the shared "All Shop" text used in the
    ''' header.
    ''' </summary>
    Private Sub SetLangaugeDataTable()
        Dim strPath As String = Request.PhysicalApplicationPath
        Dim filename As String = "Language01.xml"
        Dim nodePosition As Integer = 203
        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If
        dtLangData = GetLanguageDataTable(strPath, filename, nodePosition, 1)

        nodePosition = 6
        dtSaleReportLangData = getProp.GetLangData(nodePosition, 2, -1, Request)
    End Sub

    ''' <summary>
    ''' Each text is taken by its index from dtLangData, with the English wording passed as the
    ''' default.
    ''' </summary>
    Private Sub SetTextInLabel()
        lblHeader.Text = GetLanguageText(dtLangData, 1, strLangColumnName, "Product Detail In Set Report")
        cmdDisplayReport.Text = GetLanguageText(dtLangData, 2, strLangColumnName, "Generate Report")
        cmdExportData.Text = GetLanguageText(dtLangData, 3, strLangColumnName, "Export To Excel")

        chkDisplayByShop.Text = GetLanguageText(dtLangData, 7, strLangColumnName, "Display By Shop")
        chkDisplayBySaleMode.Text = GetLanguageText(dtLangData, 4, strLangColumnName, "Display By SaleMode")
    End Sub

    ''' <summary>
    ''' Returns the chosen shop IDs and names as comma-separated strings, along with flags for "all
    ''' shops" and "more than one shop".
    ''' </summary>
    Private Sub GetSelectShopIDAndName(ByRef selShopID As String, ByRef selShopName As String, ByRef bolSelAllShop As Boolean, ByRef bolSelMultipleShop As Boolean)
        bolSelAllShop = False
        bolSelMultipleShop = False
        selShopID = ""
        selShopName = ""
        ' Combo mode: entry 0 is the "All Shops" item, so picking it collects entries 1 onward,
        ' and its own value 0 is never included.
        If ShowShopInfoCombo.Visible = True Then
            If cboShopInfo.Items.Count > 0 Then
                If cboShopInfo.SelectedIndex = 0 Then
                    bolSelAllShop = True
                    bolSelMultipleShop = True
                    For i As Integer = 1 To cboShopInfo.Items.Count - 1
                        selShopID &= cboShopInfo.Items(i).Value & ", "
                        selShopName &= cboShopInfo.Items(i).Text & ", "
                    Next
                Else
                    bolSelAllShop = False
                    selShopID = selShopID & cboShopInfo.SelectedItem.Value & ", "
                    selShopName = selShopName & cboShopInfo.SelectedItem.Text & ", "
                End If
            End If
        Else
            ' Checklist mode: the "all" flag only mirrors chkSelectAllShop, and the IDs still come
            ' only from the checked shops; for example, checking shops 3 and 5 gives "3, 5, " with
            ' iCheck = 2, which sets the multiple flag.
            bolSelAllShop = chkSelectAllShop.Checked
            Dim iCheck As Integer = 0
            For icount As Integer = 0 To chklShopInfo.Items.Count - 1
                If chklShopInfo.Items(icount).Selected = True Then
                    selShopID = selShopID & chklShopInfo.Items(icount).Value & ", "
                    selShopName = selShopName & chklShopInfo.Items(icount).Text & ", "
                    iCheck += 1
                End If
            Next
            If iCheck > 1 Then
                bolSelMultipleShop = True
            End If
        End If
        If selShopID <> "" Then
            ' Removes the trailing ", " so that "3, 5, " becomes "3, 5"; when no shop is chosen,
            ' "-1" is passed to the report instead of an empty list.
            selShopID = Mid(selShopID, 1, Len(selShopID) - 2)
        Else
            selShopID = "-1"
        End If
        If selShopName <> "" Then
            selShopName = Mid(selShopName, 1, Len(selShopName) - 2)
        End If

    End Sub
    ''' <summary>
    ''' A nonzero setting switches to checklist mode with master shops; otherwise only the single
    ''' shop combo is shown. The master list stays hidden when there is at most one master shop.
    ''' </summary>
    Private Sub InitialLoadMasterShopIntoCombo()
        If POSBackOfficeReport.ReportShareSQL. _
            BackOfficeReport_IsDisplayShopByMasterShop(objDB, _
                                                       objCnn) <> 0 Then
            Dim tblMaster As DataTable
            tblMaster = getInfo.ListMasterShop(Session("StaffRole"), objCnn)
            chklMasterShop.Items.Clear()
            Dim item As ListItem
            For icount As Integer = 0 To tblMaster.Rows.Count - 1
                item = New ListItem
                item.Text = tblMaster.Rows(icount).Item("ProductLevelName")
                item.Value = tblMaster.Rows(icount).Item("ProductLevelID")
                chklMasterShop.Items.Add(item)
            Next
            If chklMasterShop.Items.Count <= 1 Then
                ShowMasterShop.Visible = False
            Else
                ShowMasterShop.Visible = True
            End If
            ShowShopInfoList.Visible = True
            ShowShopInfoCombo.Visible = False
            tdMasterShop.Visible = True
        Else
            chklMasterShop.Items.Clear()
            ShowMasterShop.Visible = False
            ShowShopInfoList.Visible = False
            ShowShopInfoCombo.Visible = True
            tdMasterShop.Visible = False
        End If
        ' The shop lists are filled in both modes, so the combo and the checklist always hold the
        ' same shops.
        LoadShopIntoCheckBoxList()
    End Sub
    ''' <summary>
    ''' Fills both shop lists with the shops the staff role can access, limited to the checked
    ''' master shops when any are checked.
    ''' </summary>
    Private Sub LoadShopIntoCheckBoxList()
        Dim tblShop As DataTable
        Dim itemList As String = ""
        For icount As Integer = 0 To chklMasterShop.Items.Count - 1
            If chklMasterShop.Items(icount).Selected = True Then
                itemList = itemList & chklMasterShop.Items(icount).Value & ", "
            End If
        Next
        If itemList = "" Then
            tblShop = getInfo.GetProductLevelAccess(-999, Session("StaffRole"), objCnn)
        Else
            ' The checked master-shop IDs are joined the same way as the shop IDs, with the
            ' trailing ", " trimmed off.
            tblShop = getInfo.GetProductLevelAccess(-999, Session("StaffRole"), Mid(itemList, 1, Len(itemList) - 2), objCnn)
        End If

        chklShopInfo.Items.Clear()
        cboShopInfo.Items.Clear()
        Dim item As ListItem
        item = New ListItem
        ' The combo's first entry means all shops, and GetSelectShopIDAndName relies on it being
        ' at index 0.
        item.Text = "----- All Shops -----"
        item.Value = 0
        cboShopInfo.Items.Add(item)
        For icount As Integer = 0 To tblShop.Rows.Count - 1
            item = New ListItem
            item.Text = tblShop.Rows(icount).Item("ProductLevelName")
            item.Value = tblShop.Rows(icount).Item("ProductLevelID")
            ' Each list gets its own ListItem because selection is stored on the item itself, so a
            ' shared item would be selected in both lists at once.
            chklShopInfo.Items.Add(item)

            item = New ListItem
            item.Text = tblShop.Rows(icount).Item("ProductLevelName")
            item.Value = tblShop.Rows(icount).Item("ProductLevelID")
            cboShopInfo.Items.Add(item)
        Next
        ' The combo starts on the first real shop rather than on "All Shops", as long as any shop
        ' exists.
        If tblShop.Rows.Count >= 1 Then
            cboShopInfo.SelectedIndex = 1
        End If
    End Sub
    ''' <summary>
    ''' Reloads the shop lists whenever the master-shop selection changes; this clears any shops
    ''' checked before.
    ''' </summary>
    Protected Sub chklMasterShop_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chklMasterShop.SelectedIndexChanged
        LoadShopIntoCheckBoxList()
    End Sub
    Protected Sub cmdDisplayReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDisplayReport.Click
        ' Cleared first, so that a failed run leaves nothing from an earlier report for the export
        ' to pick up.
        Session("ReportResult") = ""

        Dim selShopID As String = ""
        Dim selShopName As String = ""
        Dim bolSelAllShop As Boolean, bolSelMulti As Boolean
        GetSelectShopIDAndName(selShopID, selShopName, bolSelAllShop, bolSelMulti)

        Dim fromDate As Date, toDate As Date
        Dim ReportHeader As String = GetLanguageText(dtLangData, 5, strLangColumnName, "Product Detail In Set Report of")
        If bolSelAllShop = True Then
            ReportHeader &= " " & GetLanguageText(dtSaleReportLangData, 70, strLangColumnName, "All Shop")
        Else
            ReportHeader &= " " & selShopName
        End If
        ' Dates given in the query string take priority over the radio options, and their toDate
        ' is used as given, with no extra day added.
        If Not IsNothing(Request.QueryString("fromDate")) And Not IsNothing(Request.QueryString("todate")) Then
            Try
                fromDate = CDate(Request.QueryString("fromdate"))
                toDate = CDate(Request.QueryString("toDate"))
            Catch ex As Exception
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            ReportHeader &= "(" & fromDate.ToString("dd MMMM yyyy", displayInvc) & "-" & toDate.ToString("dd MMMM yyyy", displayInvc) & ")"
        ElseIf optDaily.Checked = True Then
            Try
                fromDate = New Date(cboDailyYear.SelectedValue, cboDailyMonth.SelectedValue, cboDailDay.SelectedValue)
            Catch ex As Exception
                cboDailDay.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            ReportHeader &= "(" & fromDate.ToString("dd MMMM yyyy", displayInvc) & ")"
            ' toDate is set one day after the chosen day, so day 15 gives a range from day 15 to
            ' day 16.
            toDate = fromDate.AddDays(1)
        ElseIf optMonthly.Checked = True Then
            Try
                fromDate = New Date(cboMonthlyYear.SelectedValue, cboMonthlyMonth.SelectedValue, 1)
            Catch ex As Exception
                cboMonthlyMonth.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            ' Month M of year Y runs from day 1 of M to day 1 of the next month; for month 12 this
            ' rolls over into January of the next year.
            toDate = fromDate.AddMonths(1)
            ReportHeader &= "(" & fromDate.ToString("MMMM yyyy", displayInvc) & ")"
        ElseIf optYearLy.Checked = True Then
            Try
                fromDate = New Date(cboYearlyYear.SelectedValue, 1, 1)
            Catch ex As Exception
                cboYearlyYear.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            ' The whole year runs from 1 January of that year to 1 January of the next year.
            toDate = fromDate.AddYears(1)
            ReportHeader &= "(" & fromDate.ToString("yyyy", displayInvc) & ")"
        Else
            Try
                fromDate = New Date(cboRangeStartYear.SelectedValue, cboRangeStartMonth.SelectedValue, cboRangeStartDay.SelectedValue)
            Catch ex As Exception
                cboRangeStartDay.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try
            Try
                toDate = New Date(cboRangeEndYear.SelectedValue, cboRangeEndMonth.SelectedValue, cboRangeEndDay.SelectedValue)
            Catch ex As Exception
                cboRangeEndDay.Focus()
                errorMsg.InnerHtml = "Invalid Select Date"
                Exit Sub
            End Try

            ' The header shows the inclusive end day, and only afterwards is a day added; for
            ' example, days 1 to 10 are shown as chosen, and the report receives day 11 as toDate.
            ReportHeader &= "(" & fromDate.ToString("dd MMMM yyyy", displayInvc) & "-" & toDate.ToString("dd MMMM yyyy", displayInvc) & ")"
            toDate = toDate.AddDays(1)
        End If
        HeaderResult.InnerHtml = ReportHeader

        Dim objRpt As New POSBackOfficeReport.BackOfficeReport
        Dim strAppPath As String = Util.GetLangPath(Request.PhysicalApplicationPath)
        ' The selected shop IDs, the sale-mode flag and the staff role go to the report builder,
        ' which returns ready-made HTML.
        ResultData.InnerHtml = objRpt.ProductDetailInFlexibleSetReport(objCnn, GrayBGColor, AdminBGColor, Session("LangID"), fromDate, toDate, selShopID, chkDisplayByShop.Checked, chkDisplayBySaleMode.Checked, strAppPath, Session("StaffRole"))
        Dim strLang As String = "lang" & Session("LangID").ToString
        ' The creation time comes from the database server, so it matches the data's clock rather
        ' than the web server's clock.
        Dim dtmNow As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(objDB, objCnn)
        CreateReportDate.InnerHtml = dtLangDefault.Rows(2).Item(strLang) & " " & dtmNow.ToString(FormatObject.FullDateTimeFormat, displayInvc)

        ' Joins the header, creation line and result into one table, which is the HTML that
        ' cmdExportData_Click writes out.
        Session("ReportResult") = "<table><tr><td align=""center"">" & HeaderResult.InnerHtml & "</td></tr><tr><td align=""right"">" & CreateReportDate.InnerHtml & "</td></tr><tr><td>" & ResultData.InnerHtml & "</td></tr></table>"
    End Sub

    Protected Sub cmdExportData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdExportData.Click
        ' The invariant culture keeps the yyyyMMdd_HHmmss stamp in plain Gregorian digits,
        ' whatever the user's display language.
        Dim filename As String = "ProductDetailInSet" & DateTime.Now.ToString("yyyyMMdd_HHmmss", invc) & ".xls"

        Dim cssfilename As String
        ' Builds the stylesheet path from the page's physical folder in upper case, with the
        ' LinkOtherSystemReports folder name removed.
        cssfilename = Replace(UCase(IO.Path.GetDirectoryName(Request.ServerVariables("PATH_TRANSLATED"))), UCase("LinkOtherSystemReports"), "") & "StyleSheet\admin.css"
        Dim CharSet As String = GetExportCharSetWhenExportToExcel()

        ' Exports whatever the last generate stored in the session, which is an empty string if
        ' that run failed or never happened.
        Util.ExportData(Session("ReportResult"), filename, cssfilename, CharSet, -1)

    End Sub
End Class
