Imports System.Configuration
Imports System.Data
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain

    ' The store's SQLite database, named by the "PharmacyStore" connection string. Values are bound as @p0, @p1, ...
    Friend Module Db

        Public Function Open() As SqliteConnection
            Dim con As New SqliteConnection(ConfigurationManager.ConnectionStrings("PharmacyStore").ConnectionString)
            con.Open()
            Return con
        End Function

        Public Function Command(ByVal con As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, con, tx)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As SqliteConnection = Open(), adapter As New SqliteDataAdapter(Command(con, Nothing, sql, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As String
            Using con As SqliteConnection = Open()
                Return Convert.ToString(Command(con, Nothing, sql, values).ExecuteScalar())
            End Using
        End Function

        Public Sub Insert(ByVal con As SqliteConnection, ByVal tx As SqliteTransaction, ByVal table As String, ByVal columns As String, ByVal ParamArray values() As Object)
            Command(con, tx, "INSERT INTO " + table + " (" + columns + ") VALUES (" + Params(0, values.Length) + ")", values).ExecuteNonQuery()
        End Sub

        ' "@p<first>, @p<first+1>, ..." for count values, as in an IN ( ) list.
        Public Function Params(ByVal first As Integer, ByVal count As Integer) As String
            Return String.Join(", ", Enumerable.Range(first, count).Select(Function(i) "@p" & i))
        End Function

        ' A value as the page hands it over, quoted ('a') or padded, to be bound as it is meant.
        Public Function Unquote(ByVal value As String) As String
            value = value.Trim()
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then value = value.Substring(1, value.Length - 2).Replace("''", "'")
            Return value
        End Function

        ' The values of a list the page quoted: 'a','b'.
        Public Function UnquoteList(ByVal list As String) As String()
            Return list.Split(","c).Select(AddressOf Unquote).ToArray()
        End Function

    End Module

End Namespace
