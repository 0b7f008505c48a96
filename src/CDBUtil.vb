Namespace Global.POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Runs the SQL text as given and returns every row, or an empty table; Fill opens a closed
        ''' connection itself and closes it again.
        ''' </summary>
        Public Function List(ByVal StrSQL As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
            Dim rs As New DataTable
            Dim objAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(StrSQL, objCnn)
            objAdapter.Fill(rs)
            Return rs
        End Function

        ''' <summary>
        ''' ExecuteNonQuery needs the connection already open, unlike List.
        ''' </summary>
        Public Sub sqlExecute(ByVal StrSQL As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection)
            Dim objCmd As New MySql.Data.MySqlClient.MySqlCommand(StrSQL, objCnn)
            objCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Joins one column of every row into a comma list: rows holding 100 and 102 give
        ''' "100,102", and no rows give "".
        ''' </summary>
        Public Function GetDBList(ByVal StrSQL As String, ByVal FieldName As String, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
            Dim rs As DataTable
            Dim i As Integer
            Dim StrList As String = ""

            rs = List(StrSQL, objCnn)
            For i = 0 To rs.Rows.Count - 1
                StrList = StrList & "," & rs.Rows(i).Item(FieldName).ToString
            Next
            If StrList <> "" Then
                ' Each value was added after a comma, so only the first character is dropped.
                StrList = Right(StrList, Len(StrList) - 1) 'trim the first comma
            End If
            Return StrList
        End Function

    End Class

End Namespace
