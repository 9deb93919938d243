Namespace BackOfficeSettingSQL

    Public Module BackOfficeSettingWebUtil
        Public Const GrayBGColor As String = "#E0E0E0"
        Public Const AdminBGColor As String = "#C0D0F0"

        ''' <summary>
        ''' Reads one node of a language file into a table: an ID column, then one column per
        ''' attribute of the node's texts (Lang1, Lang2, ...).
        ''' </summary>
        Public Function GetLanguageDataTable(ByVal path As String, ByVal fileName As String, ByVal nodePosition As Integer, ByVal langFileType As Integer) As DataTable
            ' The table starts with only an Integer ID column. Every other column appears when a
            ' text first carries that attribute, so a text without it holds DBNull there. A file
            ' with no matching node gives an ID-only table with no rows.
            Dim dt As New DataTable
            dt.Columns.Add("ID", GetType(Integer))
            Dim doc As XDocument = XDocument.Load(IO.Path.Combine(path, fileName))
            ' Node IDs are compared as text, so position 999 matches ID="999", and a node without
            ' an ID never matches. Every matching node adds its texts.
            For Each node As XElement In doc.Root.Elements("Node").Where(Function(n) n.@ID = nodePosition.ToString)
                For Each text As XElement In node.Elements("Text")
                    Dim row As DataRow = dt.NewRow
                    For Each attr As XAttribute In text.Attributes
                        If Not dt.Columns.Contains(attr.Name.LocalName) Then dt.Columns.Add(attr.Name.LocalName)
                        ' An ID attribute goes into the Integer column and is converted on
                        ' assignment, so it has to be a whole number.
                        row(attr.Name.LocalName) = attr.Value
                    Next
                    dt.Rows.Add(row)
                Next
            Next
            Return dt
        End Function

        ''' <summary>The text with that ID in that column, or the default when the file has none.</summary>
        Public Function GetLanguageText(ByVal dt As DataTable, ByVal id As Integer, ByVal columnName As String, ByVal defaultText As String) As String
            If dt.Columns.Contains(columnName) Then
                ' When several rows share the ID, the first with non-empty text wins. A column
                ' absent from the file, such as Lang3 when texts carry only Lang1 and Lang2, goes
                ' straight to the default.
                For Each row As DataRow In dt.Select("ID = " & id)
                    If Not IsDBNull(row(columnName)) AndAlso row(columnName) <> "" Then Return row(columnName)
                Next
            End If
            Return defaultText
        End Function

        Public Sub SetDisplayDayCombo(ByVal combo As WebControls.DropDownList, ByVal dtLangDefault As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            ' There are always 31 days whatever the month, so an impossible day such as 31
            ' February can still be chosen and posted.
            FillCombo(combo, 1, 31, Today.Day, Function(d) d.ToString)
        End Sub

        Public Sub SetDisplayMonthCombo(ByVal combo As WebControls.DropDownList, ByVal dtLangDefault As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            Dim culture As New Globalization.CultureInfo(cultureString)
            FillCombo(combo, 1, 12, Today.Month, Function(m) culture.DateTimeFormat.GetMonthName(m))
        End Sub

        ''' <summary>The last five years and this one, shown in the culture's calendar.</summary>
        Public Sub SetDisplayYearCombo(ByVal combo As WebControls.DropDownList, ByVal dtLangDefault As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            Dim culture As New Globalization.CultureInfo(cultureString)
            ' Six years, from Today.Year - 5 to Today.Year. Each item's value is the Gregorian
            ' year, while its text is that year formatted with the culture's calendar.
            FillCombo(combo, Today.Year - 5, Today.Year, Today.Year, Function(y) New Date(y, 1, 1).ToString("yyyy", culture))
        End Sub

        ''' <summary>
        ''' Clearing first lets a combo be refilled without duplicates. The selected value has to be
        ''' one of the values just added, which each caller ensures.
        ''' </summary>
        Private Sub FillCombo(ByVal combo As WebControls.DropDownList, ByVal first As Integer, ByVal last As Integer, ByVal selected As Integer, ByVal text As Func(Of Integer, String))
            combo.Items.Clear()
            For value As Integer = first To last
                combo.Items.Add(New WebControls.ListItem(text(value), value))
            Next
            combo.SelectedValue = selected
        End Sub

        Public Function GetExportCharSetWhenExportToExcel() As String
            Return "utf-8"
        End Function
    End Module

End Namespace
