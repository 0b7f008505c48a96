'A fresh database, named by CRM_TEST_DB (a connection string), loaded with db/schema.sql and seed.sql.
Public Class DatabaseFixture
    Implements IDisposable

    ''' <summary>
    ''' One open connection is shared by every test class in the "Database" collection.
    ''' </summary>
    Public ReadOnly Connection As MySqlConnection

    Public Sub New()
        Dim Builder As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("CRM_TEST_DB"), "server=localhost;user id=crm;password=crm;database=crm_test;SslMode=None"))
        Dim DatabaseName As String = Builder.Database
        ' The database name is removed before connecting, so the connection works at server level
        ' even when that database doesn't exist yet.
        Builder.Database = ""
        Connection = New MySqlConnection(Builder.ConnectionString)
        Connection.Open()
        ' The database is dropped and recreated, so each run starts from schema.sql and seed.sql
        ' alone.
        Execute("DROP DATABASE IF EXISTS `" & DatabaseName & "`; CREATE DATABASE `" & DatabaseName & "`")
        Connection.ChangeDatabase(DatabaseName)
        ' Both scripts are read from the directory the tests run from, so they must be copied to
        ' the build output.
        Execute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        Execute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.sql")))
    End Sub

    'The values go in as @p0, @p1, ...
    Public Function Command(ByVal StrSQL As String, ParamArray Values() As Object) As MySqlCommand
        ' Values(0) binds @p0, Values(1) binds @p1, and so on; the SQL must use these names.
        Dim objCmd As New MySqlCommand(StrSQL, Connection)
        For i As Integer = 0 To Values.Length - 1
            objCmd.Parameters.AddWithValue("@p" & i.ToString, Values(i))
        Next
        Return objCmd
    End Function

    Public Sub Execute(ByVal StrSQL As String, ParamArray Values() As Object)
        Command(StrSQL, Values).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Only the connection is closed; the test database stays for inspection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Close()
    End Sub

End Class

''' <summary>
''' xUnit gives the test classes in this collection one shared DatabaseFixture and runs them one
''' after another, which matters because some tests change rows and put them back.
''' </summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

'The page's parts, as the tests pass them.
Public Module PageParts

    ''' <summary>
    ''' Joins one column over all rows; an empty table gives "".
    ''' </summary>
    Public Function Names(ByVal rs As DataTable, Optional ByVal ColumnName As String = "MemberFirstName") As String
        Return String.Join(",", rs.Rows.Cast(Of DataRow).Select(Function(r) r(ColumnName).ToString))
    End Function

    'A ListBox whose items are all selected.
    Public Function Chosen(ParamArray Values() As String) As ListBox
        Dim Box As New ListBox
        For Each Value As String In Values
            Box.Items.Add(New ListItem(Value, Value) With {.Selected = True})
        Next
        Return Box
    End Function

    ''' <summary>
    ''' The single item has the same text and value, so it is what the list's selected value reads.
    ''' </summary>
    Public Function Choice(ByVal Value As String) As DropDownList
        Dim List As New DropDownList
        List.Items.Add(Value)
        Return List
    End Function

End Module
