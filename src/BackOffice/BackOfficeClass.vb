Namespace BackOfficeClass.Configuration

    Public Class CPreferences
        ''' <summary>One node of Language01.xml at the application root.</summary>
        Public Function GetLangData(ByVal nodePosition As Integer, ByVal langFileType As Integer, ByVal langID As Integer, ByVal request As HttpRequest) As DataTable
            Return BackOfficeSettingSQL.GetLanguageDataTable(request.PhysicalApplicationPath, "Language01.xml", nodePosition, langFileType)
        End Function
    End Class

    Public Class CCategory
        Private objDB As New POSMySQL.POSControl.CDBUtil

        ''' <summary>The master shops that have a shop the staff role may reach.</summary>
        Public Function ListMasterShop(ByVal staffRole As Integer, ByVal conn As MySqlConnection) As DataTable
            Return objDB.List("SELECT DISTINCT m.ProductLevelID, m.ProductLevelName FROM ProductLevel m " &
                "JOIN ProductLevel s ON s.MasterShopID = m.ProductLevelID " &
                "JOIN StaffRoleAccess a ON a.ProductLevelID = s.ProductLevelID " &
                "WHERE m.IsMasterShop = 1 AND a.StaffRoleID = @p0 ORDER BY m.ProductLevelName", conn, staffRole)
        End Function

        Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRole As Integer, ByVal conn As MySqlConnection) As DataTable
            Return GetProductLevelAccess(productLevelID, staffRole, "", conn)
        End Function

        ''' <summary>
        ''' The shops that the staff role may reach: one shop, or all with -999; only those under the
        ''' listed master shops unless the list is empty.
        ''' </summary>
        Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRole As Integer, ByVal masterShopIDList As String, ByVal conn As MySqlConnection) As DataTable
            Return objDB.List("SELECT s.ProductLevelID, s.ProductLevelName FROM ProductLevel s " &
                "JOIN StaffRoleAccess a ON a.ProductLevelID = s.ProductLevelID " &
                "WHERE s.IsMasterShop = 0 AND a.StaffRoleID = @p0 AND (@p1 = -999 OR s.ProductLevelID = @p1) " &
                "AND (@p2 = '' OR FIND_IN_SET(s.MasterShopID, REPLACE(@p2, ' ', '')) > 0) ORDER BY s.ProductLevelName", conn, staffRole, productLevelID, masterShopIDList)
        End Function
    End Class

End Namespace
