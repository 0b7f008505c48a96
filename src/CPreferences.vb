Namespace Global.BackOfficeClass.Configuration

    Public Class CPreferences

        ''' <summary>
        ''' The ID is bound as a parameter; the result holds every matching Property row and is
        ''' empty when none match, and the head-office test switches HeadOrBranch on row 1.
        ''' </summary>
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Dim rs As New DataTable
            Dim objCmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT * FROM Property WHERE PropertyID=@PropertyID", objCnn)
            objCmd.Parameters.AddWithValue("@PropertyID", PropertyID)
            Dim objAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(objCmd)
            objAdapter.Fill(rs)
            Return rs
        End Function

    End Class

End Namespace
