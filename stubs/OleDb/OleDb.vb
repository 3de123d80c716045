' STAND-IN for the OLE DB provider (SQL Server's SQLOLEDB, or Jet for an Access file) on machines
' that have none: Mono's System.Data.OleDb throws "OleDb is not implemented". These classes take
' the names and members that WeldaTix calls, and hand the work to PostgreSQL through Npgsql.
' The T-SQL that WeldaTix sends is rewritten (TSql below) into PostgreSQL for the constructs the
' code uses; functions PostgreSQL can define (isnull, isnumeric, len, getdate, + on text) are in
' stubs/erp/schema.sql. Built into WeldaTix only off Windows (see src/WeldaTix.vbproj).
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Routes OleDb connection, command, reader, adapter and transaction calls to PostgreSQL
    ''' through Npgsql. Open turns the OLE DB connection string into Npgsql settings, and each
    ''' command rewrites its T-SQL through TSql before running it. Every query result is read whole
    ''' into a DataTable before a caller sees it, and its columns take back the spelling the query
    ''' text gave them, since PostgreSQL returns names folded to lower case. A transaction passes
    ''' its Npgsql transaction to each command given it.
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String = ""
        Friend Npgsql As NpgsqlConnection

        Public ReadOnly Property State As ConnectionState
            Get
                If Npgsql Is Nothing Then Return ConnectionState.Closed
                Return IIf(Npgsql.State = ConnectionState.Closed, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        ''' <summary>
        ''' Data Source is the server (or, for Jet/ACE, the Access file: its name is the database),
        ''' Initial Catalog the database, User ID and Password the login.
        ''' </summary>
        Public Sub Open()
            Dim lParts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each lPart As String In ConnectionString.Split(";"c)
                If lPart.Contains("=") Then lParts(lPart.Substring(0, lPart.IndexOf("=")).Trim) = lPart.Substring(lPart.IndexOf("=") + 1).Trim
            Next
            Dim lValue = Function(k As String) If(lParts.ContainsKey(k), lParts(k), "")
            Dim lBuilder As New NpgsqlConnectionStringBuilder
            If Regex.IsMatch(lValue("Provider"), "Jet|ACE", RegexOptions.IgnoreCase) Then
                lBuilder.Host = "localhost"
                lBuilder.Database = IO.Path.GetFileNameWithoutExtension(lValue("Data Source").Replace("\", "/"))
            Else
                Dim lServer() As String = lValue("Data Source").Split("\"c)(0).Split(","c)
                lBuilder.Host = lServer(0)
                If lServer.Length > 1 Then lBuilder.Port = CInt(lServer(1))
                lBuilder.Database = lValue("Initial Catalog")
            End If
            lBuilder.Username = lValue("User ID")
            lBuilder.Password = lValue("Password")
            Npgsql = New NpgsqlConnection(lBuilder.ConnectionString)
            Npgsql.Open()
        End Sub

        Public Sub Close()
            If Npgsql IsNot Nothing Then Npgsql.Close()
        End Sub

        ''' <summary>
        ''' Before Open, Npgsql is Nothing, so this throws NullReferenceException, where the
        ''' library's BeginTransaction throws InvalidOperationException on a closed connection.
        ''' </summary>
        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Me, Npgsql.BeginTransaction())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend Npgsql As NpgsqlTransaction

        ''' <summary>
        ''' The connection until Commit or Rollback, then Nothing.
        ''' </summary>
        Public Property Connection As OleDbConnection

        Friend Sub New(ByVal lConnection As OleDbConnection, ByVal lTransaction As NpgsqlTransaction)
            Connection = lConnection
            Npgsql = lTransaction
        End Sub

        Public Sub Commit()
            Npgsql.Commit()
            Connection = Nothing
        End Sub

        Public Sub Rollback()
            Npgsql.Rollback()
            Connection = Nothing
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend Values As New List(Of Object)

        ''' <summary>
        ''' Unlike the library, which returns the OleDbParameter it adds, this discards the name and
        ''' returns the value itself; values are bound only in the order added, which matches how
        ''' OleDb binds ? placeholders.
        ''' </summary>
        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As Object
            Values.Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbDataReader
        Private mReader As DataTableReader

        Friend Sub New(ByVal lTable As DataTable)
            mReader = lTable.CreateDataReader()
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return mReader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return mReader(i)
            End Get
        End Property

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Sub Close()
            mReader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private mCommand As OleDbCommand

        Public Sub New(ByVal lCommand As OleDbCommand)
            mCommand = lCommand
        End Sub

        ''' <summary>
        ''' The library's Fill returns the number of rows added or refreshed, while this returns the
        ''' table's whole row count after the merge, so the two differ when the table already held
        ''' rows.
        ''' </summary>
        Public Function Fill(ByVal lTable As DataTable) As Integer
            lTable.Merge(mCommand.ReadTable())
            Return lTable.Rows.Count
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property CommandTimeout As Integer = 30
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal lSql As String, ByVal lConnection As OleDbConnection, Optional ByVal lTransaction As OleDbTransaction = Nothing)
            CommandText = lSql
            Connection = lConnection
            Transaction = lTransaction
        End Sub

        ''' <summary>
        ''' The spelling of every alias sent so far, for the columns of tables made by SELECT INTO.
        ''' </summary>
        Private Shared Spellings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Function NewCommand() As NpgsqlCommand
            For Each lAlias As Match In Regex.Matches(CommandText, "\bas\s+\[?(\w+)", RegexOptions.IgnoreCase)
                Spellings(lAlias.Groups(1).Value) = lAlias.Groups(1).Value
            Next
            Dim lCmd As New NpgsqlCommand(TSql.Rewrite(CommandText), Connection.Npgsql)
            lCmd.CommandTimeout = CommandTimeout
            If Transaction IsNot Nothing Then lCmd.Transaction = Transaction.Npgsql
            For Each lValue As Object In Parameters.Values
                lCmd.Parameters.Add(New NpgsqlParameter With {.Value = lValue})
            Next
            Return lCmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using lCmd As NpgsqlCommand = NewCommand()
                Return lCmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Dim lTable As DataTable = ReadTable()
            If lTable.Rows.Count = 0 OrElse lTable.Columns.Count = 0 Then Return Nothing
            Return lTable.Rows(0)(0)
        End Function

        ''' <summary>
        ''' A result read whole, so that several readers may stay open on one connection, as
        ''' SQLOLEDB allows and the code relies on.
        ''' </summary>
        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ReadTable())
        End Function

        ''' <summary>
        ''' PostgreSQL folds names to lower case: a column takes back the spelling the query gave it
        ''' (its alias first), or an earlier alias's, for a table that SELECT INTO made.
        ''' A repeated name gets a suffix, so the first column of that name is the one read by name.
        ''' </summary>
        Friend Function ReadTable() As DataTable
            Dim lTable As New DataTable
            Using lCmd As NpgsqlCommand = NewCommand(), lReader As NpgsqlDataReader = lCmd.ExecuteReader()
                For i As Integer = 0 To lReader.FieldCount - 1
                    Dim lName As String = lReader.GetName(i)
                    Dim lAlias As Match = Regex.Match(CommandText, "(?:\bas\s*\[?|\[)(" & Regex.Escape(lName) & ")(?!\w)", RegexOptions.IgnoreCase)
                    Dim lSpelt As Match = Regex.Match(CommandText, "(?<!\w)" & Regex.Escape(lName) & "(?!\w)", RegexOptions.IgnoreCase)
                    If lAlias.Success Then
                        lName = lAlias.Groups(1).Value
                    ElseIf lSpelt.Success Then
                        lName = lSpelt.Value
                    ElseIf Spellings.ContainsKey(lName) Then
                        lName = Spellings(lName)
                    End If
                    While lTable.Columns.Contains(lName)
                        lName &= "_"
                    End While
                    lTable.Columns.Add(lName, lReader.GetFieldType(i))
                Next
                Dim lValues(lReader.FieldCount - 1) As Object
                While lReader.Read()
                    lReader.GetValues(lValues)
                    lTable.Rows.Add(lValues)
                End While
            End Using
            Return lTable
        End Function

        ''' <summary>
        ''' Empty, unlike the library's Dispose, which releases the command; each Npgsql command
        ''' made here is already disposed by the Using block of the call that made it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Rewrites the T-SQL constructs that WeldaTix sends into PostgreSQL. String literals are set
    ''' aside first, so nothing inside them is touched.
    ''' </summary>
    Friend Module TSql
        Private Const Mark As Char = ChrW(1)

        Public Function Rewrite(ByVal lSql As String) As String
            Dim lLiterals As New List(Of String)
            Dim lText As String = Regex.Replace(lSql, "'(?:[^']|'')*'", Function(m)
                                                                           lLiterals.Add(m.Value)
                                                                           Return Mark & (lLiterals.Count - 1) & Mark
                                                                       End Function)
            lText = Regex.Replace(lText, "\bN(?=" & Mark & ")", "", RegexOptions.IgnoreCase)
            lText = Regex.Replace(lText, "IF\s+NOT\s+EXISTS\s*\(.*?sys\.objects.*?\)\s*BEGIN\s+CREATE\s+TABLE\s+(.*)\bEND\s*$", "CREATE TABLE IF NOT EXISTS $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            lText = Regex.Replace(lText, "\bwith\s*\(\s*(nolock|tablockx)\s*\)", "", RegexOptions.IgnoreCase)
            lText = Regex.Replace(lText, "(?<=\w)\[", " [")
            lText = Regex.Replace(lText, "\[(\w+)\]", "$1")
            lText = Regex.Replace(lText, "\bdbo\.", "", RegexOptions.IgnoreCase)
            lText = Regex.Replace(lText, "\bnvarchar\b", "varchar", RegexOptions.IgnoreCase)
            lText = Regex.Replace(lText, "\bsmalldatetime\b", "timestamp", RegexOptions.IgnoreCase)
            lText = RewriteCalls(lText)
            lText = Regex.Replace(lText, "\blike(\s+" & Mark & "(\d+)" & Mark & ")", Function(m) If(lLiterals(CInt(m.Groups(2).Value)).Contains("["), "similar to", "like") & m.Groups(1).Value, RegexOptions.IgnoreCase)
            lText = String.Join(";", SplitTopLevel(lText, ";"c).Select(AddressOf RewriteStatement))
            Dim lParam As Integer = 0
            lText = Regex.Replace(lText, "\?", Function(m)
                                                   lParam += 1
                                                   Return "$" & lParam
                                               End Function)
            Return Regex.Replace(lText, Mark & "(\d+)" & Mark, Function(m) lLiterals(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>
        ''' convert(type, x[, style]) and DATEADD(day, n, x), nested ones included.
        ''' </summary>
        Private Function RewriteCalls(ByVal lText As String) As String
            Dim lCall As Match = Regex.Match(lText, "\b(convert|dateadd)\s*\(", RegexOptions.IgnoreCase)
            If Not lCall.Success Then Return lText
            Dim lOpen As Integer = lCall.Index + lCall.Length, lDepth As Integer = 1, lClose As Integer = lOpen
            While lDepth > 0
                If lText(lClose) = "(" Then lDepth += 1
                If lText(lClose) = ")" Then lDepth -= 1
                lClose += 1
            End While
            Dim lArgs As List(Of String) = SplitTopLevel(RewriteCalls(lText.Substring(lOpen, lClose - 1 - lOpen)), ","c).Select(Function(a) a.Trim).ToList
            Dim lNew As String
            If lCall.Groups(1).Value.ToLower = "dateadd" Then
                lNew = "(cast(" & lArgs(2) & " as timestamp) + (" & lArgs(1) & ") * interval '1 " & lArgs(0) & "')"
            ElseIf lArgs.Count > 2 Then
                Dim lFormat As String = New Dictionary(Of String, String) From {{"23", "YYYY-MM-DD"}, {"101", "MM/DD/YYYY"}, {"102", "YYYY.MM.DD"}, {"106", "DD Mon YYYY"}}(lArgs(2))
                lNew = "to_char(" & lArgs(1) & ", '" & lFormat & "')"
            Else
                lNew = "cast(" & lArgs(1) & " as " & lArgs(0) & ")"
            End If
            Return lText.Substring(0, lCall.Index) & lNew & RewriteCalls(lText.Substring(lClose))
        End Function

        Private Function SplitTopLevel(ByVal lText As String, ByVal lSeparator As Char) As List(Of String)
            Dim lParts As New List(Of String), lDepth As Integer = 0, lStart As Integer = 0
            For i As Integer = 0 To lText.Length - 1
                If lText(i) = "(" Then lDepth += 1
                If lText(i) = ")" Then lDepth -= 1
                If lText(i) = lSeparator AndAlso lDepth = 0 Then
                    lParts.Add(lText.Substring(lStart, i - lStart))
                    lStart = i + 1
                End If
            Next
            lParts.Add(lText.Substring(lStart))
            Return lParts
        End Function

        ''' <summary>
        ''' Where a keyword stands outside any parentheses, from lFrom on; -1 when it does not.
        ''' </summary>
        Private Function FindTopLevel(ByVal lText As String, ByVal lWord As String, ByVal lFrom As Integer) As Integer
            Dim lDepth As Integer = 0, lKeyword As New Regex("\G(?<!\w)" & lWord & "\b", RegexOptions.IgnoreCase)
            For i As Integer = 0 To lText.Length - 1
                If lText(i) = "(" Then lDepth += 1
                If lText(i) = ")" Then lDepth -= 1
                If i >= lFrom AndAlso lDepth = 0 AndAlso lKeyword.IsMatch(lText, i) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' SELECT TOP n, and UPDATE alias SET alias.c = .. FROM table alias [JOIN ..] WHERE ..
        ''' </summary>
        Private Function RewriteStatement(ByVal lStmt As String) As String
            Dim lTop As Match = Regex.Match(lStmt, "^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
            If lTop.Success Then Return "select " & lStmt.Substring(lTop.Length) & " limit " & lTop.Groups(1).Value
            Dim lUpdate As Match = Regex.Match(lStmt, "^\s*update\s+(\w+)\s+set\s", RegexOptions.IgnoreCase)
            If Not lUpdate.Success Then Return lStmt
            Dim lAlias As String = lUpdate.Groups(1).Value
            Dim lFromAt As Integer = FindTopLevel(lStmt, "from", lUpdate.Length)
            If lFromAt < 0 Then Return lStmt
            Dim lWhereAt As Integer = FindTopLevel(lStmt, "where", lFromAt)
            Dim lSet As String = lStmt.Substring(lUpdate.Length, lFromAt - lUpdate.Length)
            Dim lFrom As String = lStmt.Substring(lFromAt + 4, If(lWhereAt < 0, lStmt.Length, lWhereAt) - lFromAt - 4)
            Dim lConditions As New List(Of String), lTables As New List(Of String)
            For Each lPart As String In Regex.Split(lFrom, "\s(?:inner\s+)?join\s", RegexOptions.IgnoreCase)
                Dim lOnAt As Integer = FindTopLevel(lPart, "on", 0)
                lTables.Add(If(lOnAt < 0, lPart, lPart.Substring(0, lOnAt)).Trim)
                If lOnAt >= 0 Then lConditions.Add("(" & lPart.Substring(lOnAt + 2).Trim & ")")
            Next
            If lWhereAt >= 0 Then lConditions.Add("(" & lStmt.Substring(lWhereAt + 5).Trim & ")")
            Dim lTarget As String = lTables.FirstOrDefault(Function(t) Regex.IsMatch(t, "\s" & lAlias & "$", RegexOptions.IgnoreCase))
            If lTarget Is Nothing Then Return lStmt
            lTables.Remove(lTarget)
            lSet = Regex.Replace(lSet, "(^|,)\s*" & lAlias & "\.(\w+)\s*=", "$1 $2 =", RegexOptions.IgnoreCase)
            Return "update " & lTarget & " set " & lSet & If(lTables.Count > 0, " from " & String.Join(", ", lTables), "") & If(lConditions.Count > 0, " where " & String.Join(" and ", lConditions), "")
        End Function
    End Module

End Namespace
