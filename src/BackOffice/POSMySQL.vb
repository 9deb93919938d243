Namespace POSMySQL.POSControl

    Public Class CDBUtil
        ''' <summary>Opens the connection that Web.config names "POS".</summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim conn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            conn.Open()
            Return conn
        End Function

        ''' <summary>Runs a query whose values are given in order as @p0, @p1, ...</summary>
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function
    End Class

    Public Class FormatClass
        Public ReadOnly Property FullDateTimeFormat As String
            Get
                Return "dd MMMM yyyy HH:mm:ss"
            End Get
        End Property
    End Class

    Public Class UtilityFunction
        ''' <summary>The folder that holds the language files: the application root.</summary>
        Public Function GetLangPath(ByVal appPath As String) As String
            Return appPath
        End Function

        ''' <summary>
        ''' Sends the HTML to the browser as an Excel download, with the stylesheet's content when the
        ''' file exists, and ends the response.
        ''' </summary>
        Public Sub ExportData(ByVal html As String, ByVal fileName As String, ByVal cssFileName As String, ByVal charSet As String, ByVal exportOption As Integer)
            Dim response As HttpResponse = HttpContext.Current.Response
            Dim css As String = ""
            If IO.File.Exists(cssFileName) Then css = IO.File.ReadAllText(cssFileName)
            response.Clear()
            response.ContentType = "application/vnd.ms-excel"
            response.Charset = charSet
            response.ContentEncoding = System.Text.Encoding.GetEncoding(charSet)
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=" & charSet & """><style>" & css & "</style></head><body>" & html & "</body></html>")
            response.End()
        End Sub
    End Class

End Namespace
