' Stand-in for the outside library's EasyDBConnection, which no registry serves: it runs the
' program's SQL Server statements on MariaDB through MySqlConnector.
Imports System.Text.RegularExpressions

Public Class EasyDBConnection
    Private ReadOnly Connection As MySqlConnection
    Private Transaction As MySqlTransaction

    Public Sub New(ByVal ConnectionString As String)
        Connection = New MySqlConnection(ConnectionString)
        Connection.Open()
    End Sub

    ' Maps the two T-SQL functions that the program uses to MariaDB's, and binds Values to @p0, @p1, ...
    Private Function Command(ByVal SQL As String, ByVal Values() As Object) As MySqlCommand
        SQL = Regex.Replace(SQL, "\bIsNull\s*\(", "IfNull(", RegexOptions.IgnoreCase)
        SQL = Regex.Replace(SQL, "\bgetdate\s*\(\s*\)", "now()", RegexOptions.IgnoreCase)
        Command = New MySqlCommand(SQL, Connection, Transaction)
        For i As Integer = 0 To Values.Length - 1
            Command.Parameters.AddWithValue("@p" & i, Values(i))
        Next
    End Function

    Public Function Execute(ByVal SQL As String, ByVal ParamArray Values() As Object) As Integer
        Return Command(SQL, Values).ExecuteNonQuery()
    End Function

    Public Function GetSingleValue(ByVal SQL As String, ByVal ParamArray Values() As Object) As Object
        Return Command(SQL, Values).ExecuteScalar()
    End Function

    ''' <summary>The first row of the result, in its own DataTable; Nothing when there is none.</summary>
    Public Function GetSingleRow(ByVal SQL As String, ByVal ParamArray Values() As Object) As DataRow
        Dim Table As New DataTable
        Call New MySqlDataAdapter(Command(SQL, Values)).Fill(Table)
        Return If(Table.Rows.Count = 0, Nothing, Table.Rows(0))
    End Function

    Public Sub BeginTrans()
        Transaction = Connection.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        Transaction.Commit()
        Transaction = Nothing
    End Sub

    Public Sub RollbackTrans()
        Transaction.Rollback()
        Transaction = Nothing
    End Sub
End Class
