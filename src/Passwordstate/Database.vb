Imports Mono.Data.Sqlite

Namespace Passwordstate

    ' The database that Web.config's connection string "Security" names; values go in as the parameters @0, @1, ...
    Friend Module Database

        ''' <summary>
        ''' Fill opens the closed connection itself and closes it again, so unlike Execute no Open
        ''' call is needed. The Using block then disposes the connection, and the filled table stays
        ''' usable after that.
        ''' </summary>
        Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Result As New DataTable
            Using Connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Security").ConnectionString)
                Call New SqliteDataAdapter(NewCommand(Connection, Sql, Values)).Fill(Result)
            End Using
            Return Result
        End Function

        ''' <summary>
        ''' ExecuteNonQuery needs an open connection, so it is opened here. Each call gets its own
        ''' connection, so no transaction spans two calls.
        ''' </summary>
        Sub Execute(ByVal Sql As String, ByVal ParamArray Values() As Object)
            Using Connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Security").ConnectionString)
                Connection.Open()
                NewCommand(Connection, Sql, Values).ExecuteNonQuery()
            End Using
        End Sub

        ' "@0,@1,..." for a list of values
        Function ParameterList(ByVal Values() As String) As String
            ' The numbering matches NewCommand's parameter names, so three values give "@0,@1,@2"
            ' for an IN (...) list. An empty array gives an empty string.
            Return String.Join(",", Enumerable.Range(0, Values.Length).Select(Function(i) "@" & i))
        End Function

        Private Function NewCommand(ByVal Connection As SqliteConnection, ByVal Sql As String, ByVal Values() As Object) As SqliteCommand
            Dim Command As New SqliteCommand(Sql, Connection)
            For i As Integer = 0 To Values.Length - 1
                ' The names are positional. Values(0) binds to @0, and so on, so the order of the
                ' arguments must match the numbers in the SQL.
                Command.Parameters.AddWithValue("@" & i, Values(i))
            Next
            Return Command
        End Function

    End Module

End Namespace
