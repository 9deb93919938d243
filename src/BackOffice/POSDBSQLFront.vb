Namespace POSDBSQLFront

    Public Class POSUtilSQL
        Public Shared Function GetCultureStringFromLanguage(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal conn As MySqlConnection, ByVal langID As Integer) As String
            ' A LangID with no Language row leaves the table empty, so Rows(0) throws rather than
            ' giving a default.
            Return objDB.List("SELECT CultureString FROM Language WHERE LangID = @p0", conn, langID).Rows(0)(0)
        End Function

        ''' <summary>The database server's clock.</summary>
        Public Shared Function GetServerCurrentDateTime(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal conn As MySqlConnection) As Date
            ' NOW() is evaluated by MySQL, so the time follows the database server's clock and
            ' time zone.
            Return objDB.List("SELECT NOW()", conn).Rows(0)(0)
        End Function
    End Class

End Namespace
