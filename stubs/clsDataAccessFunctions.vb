' Stand-in for the maker's RALNETEC.DataAccess data-access layer, which is not in this repository
' and no registry serves. It hands the given SQL to PostgreSQL through Npgsql; the connection string
' of a data source is read from the environment variable of that name (for example "DataSource").
Imports System.Collections.Generic
Imports System.Data
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace RALNETEC.DataAccess
    Public Class clsDataAccessFunctions
        ' The open transactions of this thread, by data source name.
        <ThreadStatic> Private Shared mTransactions As Dictionary(Of String, NpgsqlTransaction)

        ''' <summary>Schema prefix of the database's own functions.</summary>
        Public Shared ReadOnly Property DBUser() As String
            Get
                Return "dbo."
            End Get
        End Property

        Public Shared Function GetDataSourceType(Optional ByVal psDataSource As String = "DataSource") As String
            Return "POSTGRESQL"
        End Function

        Public Shared Function GetData(ByVal psSql As String, Optional ByVal psTable As String = "", Optional ByVal pdsData As DataSet = Nothing, Optional ByVal psDataSource As String = "DataSource") As DataSet
            If pdsData Is Nothing Then pdsData = New DataSet
            Run(psDataSource, psSql, Nothing, Function(cmd)
                                                   Using adapter As New NpgsqlDataAdapter(cmd)
                                                       adapter.Fill(pdsData, IIf(psTable = "", "Table", psTable))
                                                   End Using
                                                   Return Nothing
                                               End Function)
            Return pdsData
        End Function

        ''' <summary>First column of the first row; Nothing when there is no row.</summary>
        Public Shared Function GetValue(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource") As Object
            Return Execute(psSql, psDataSource)
        End Function

        ''' <summary>Runs an insert and returns the new row's key, the first column of the table.</summary>
        Public Shared Function AddData(ByVal psSql As String, Optional ByVal psTable As String = "", Optional ByVal psDataSource As String = "DataSource") As Object
            Return Execute(psSql.TrimEnd(" "c, ";"c, vbCr, vbLf) & " RETURNING *", psDataSource)
        End Function

        Public Shared Function UpdateData(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource") As Integer
            Return Run(psDataSource, psSql, Nothing, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Shared Function DeleteData(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource") As Integer
            Return UpdateData(psSql, psDataSource)
        End Function

        ''' <summary>True when it opened a transaction, False when one is already open on the source.</summary>
        Public Shared Function BeginTrans(Optional ByVal psDataSource As String = "DataSource") As Boolean
            If mTransactions Is Nothing Then mTransactions = New Dictionary(Of String, NpgsqlTransaction)
            If mTransactions.ContainsKey(psDataSource) Then Return False
            Dim connection As NpgsqlConnection = Open(psDataSource)
            mTransactions(psDataSource) = connection.BeginTransaction()
            Return True
        End Function

        Public Shared Sub CommitTrans(ByRef pbIsBegin As Boolean, Optional ByVal psDataSource As String = "DataSource")
            EndTrans(pbIsBegin, psDataSource, True)
        End Sub

        Public Shared Sub RollBackTrans(ByRef pbIsBegin As Boolean, Optional ByVal psDataSource As String = "DataSource")
            EndTrans(pbIsBegin, psDataSource, False)
        End Sub

        Private Shared Sub EndTrans(ByRef pbIsBegin As Boolean, ByVal psDataSource As String, ByVal pbCommit As Boolean)
            Dim transaction As NpgsqlTransaction = Nothing
            If Not pbIsBegin OrElse mTransactions Is Nothing OrElse Not mTransactions.TryGetValue(psDataSource, transaction) Then Return
            pbIsBegin = False
            mTransactions.Remove(psDataSource)
            Dim connection As NpgsqlConnection = transaction.Connection
            Try
                If pbCommit Then transaction.Commit() Else transaction.Rollback()
            Finally
                connection.Dispose()
            End Try
        End Sub

        ''' <summary>Runs a statement whose values are given as parameters @p0, @p1...; answers the first cell.</summary>
        Friend Shared Function Execute(ByVal psSql As String, ByVal psDataSource As String, ByVal ParamArray paValues() As Object) As Object
            Return Run(psDataSource, psSql, paValues, Function(cmd)
                                                          Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                                                              If reader.Read() Then Return reader.GetValue(0)
                                                          End Using
                                                          Return Nothing
                                                      End Function)
        End Function

        ''' <summary>Reads a query whose values are given as parameters @p0, @p1...</summary>
        Friend Shared Function Query(ByVal psSql As String, ByVal psDataSource As String, ByVal ParamArray paValues() As Object) As DataTable
            Dim ldtResult As New DataTable
            Run(psDataSource, psSql, paValues, Function(cmd)
                                                   ldtResult.Load(cmd.ExecuteReader())
                                                   Return Nothing
                                               End Function)
            Return ldtResult
        End Function

        Private Shared Function Open(ByVal psDataSource As String) As NpgsqlConnection
            Dim lsConnection As String = Environment.GetEnvironmentVariable(psDataSource)
            If String.IsNullOrEmpty(lsConnection) Then
                Throw New InvalidOperationException("The environment variable " & psDataSource & " holds no connection string.")
            End If
            Dim connection As New NpgsqlConnection(lsConnection)
            connection.Open()
            Return connection
        End Function

        ' Runs one command on the open transaction of the source, under a savepoint so that a failed
        ' statement leaves the transaction usable, as SQL Server does; else on a connection of its own.
        Private Shared Function Run(ByVal psDataSource As String, ByVal psSql As String, ByVal paValues() As Object, ByVal pfWork As Func(Of NpgsqlCommand, Object)) As Object
            Dim transaction As NpgsqlTransaction = Nothing
            Dim lbInTransaction As Boolean = mTransactions IsNot Nothing AndAlso mTransactions.TryGetValue(psDataSource, transaction)
            Dim connection As NpgsqlConnection = If(lbInTransaction, transaction.Connection, Open(psDataSource))
            Try
                Using cmd As New NpgsqlCommand(ToPostgres(psSql), connection, transaction)
                    If paValues IsNot Nothing Then
                        For i As Integer = 0 To paValues.Length - 1
                            cmd.Parameters.AddWithValue("p" & i, paValues(i))
                        Next
                    End If
                    If lbInTransaction Then transaction.Save("stmt")
                    Try
                        Dim result As Object = pfWork(cmd)
                        If lbInTransaction Then transaction.Release("stmt")
                        Return result
                    Catch ex As PostgresException When lbInTransaction
                        transaction.Rollback("stmt")
                        Throw Translate(ex)
                    Catch ex As PostgresException
                        Throw Translate(ex)
                    End Try
                End Using
            Finally
                If Not lbInTransaction Then connection.Dispose()
            End Try
        End Function

        ' A unique or foreign-key violation reaches the caller as the violated constraint's name.
        Private Shared Function Translate(ByVal ex As PostgresException) As Exception
            If (ex.SqlState = PostgresErrorCodes.UniqueViolation OrElse ex.SqlState = PostgresErrorCodes.ForeignKeyViolation) AndAlso ex.ConstraintName IsNot Nothing Then
                Return New Exception(ex.ConstraintName, ex)
            End If
            Return ex
        End Function

        ' SQL Server's "SELECT TOP n ..." becomes "SELECT ... LIMIT n" at the end of its own query,
        ' "Exec proc args" becomes "SELECT * FROM proc(args)", and a bracketed name outside quotes,
        ' [Dept]]Name], becomes the quoted name "dept]name" (lower case, as unquoted names are stored).
        ' A number written straight before a word, 3AND, gets a space, and a literal that holds only a
        ' time, '00:00:00', is read on 1900-01-01, as SQL Server reads both.
        Private Shared Function ToPostgres(ByVal psSql As String) As String
            psSql = Regex.Replace(psSql, "'(?:[^']|'')*'|(?<![\w\]])\[((?:[^\]]|\]\])*)\]|(?<![\w.$@])\d+(?:\.\d+)?(?=[a-z_])(?!e[+-]?\d)", _
                Function(m)
                    If m.Groups(1).Success Then Return """" & m.Groups(1).Value.Replace("]]", "]").Replace("""", """""").ToLowerInvariant() & """"
                    If Not m.Value.StartsWith("'"c) Then Return m.Value & " "
                    Return Regex.Replace(m.Value, "^'(\d{1,2}:\d{2}:\d{2})'$", "'1900-01-01 $1'")
                End Function, RegexOptions.IgnoreCase)
            Dim exec As Match = Regex.Match(psSql, "^\s*exec\s+(\w+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If exec.Success Then psSql = "SELECT * FROM " & exec.Groups(1).Value & "(" & exec.Groups(2).Value & ")"
            Dim top As Match = Regex.Match(psSql, "\bselect\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            While top.Success
                Dim liEnd As Integer = top.Index + top.Length
                Dim liDepth As Integer = 0
                Dim lbQuoted As Boolean = False
                While liEnd < psSql.Length
                    Dim lcChar As Char = psSql(liEnd)
                    If lcChar = "'"c Then lbQuoted = Not lbQuoted
                    If Not lbQuoted AndAlso lcChar = "("c Then liDepth += 1
                    If Not lbQuoted AndAlso lcChar = ")"c Then
                        If liDepth = 0 Then Exit While
                        liDepth -= 1
                    End If
                    liEnd += 1
                End While
                psSql = psSql.Substring(0, top.Index) & "SELECT " & psSql.Substring(top.Index + top.Length, liEnd - top.Index - top.Length) & _
                        " LIMIT " & top.Groups(1).Value & psSql.Substring(liEnd)
                top = Regex.Match(psSql, "\bselect\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            End While
            Return IfToUnion(psSql)
        End Function

        ' A batch "IF cond query ELSE IF cond query ... ELSE query" becomes one query: the rows of the
        ' branch whose condition is the first to hold (a NULL condition does not hold).
        Private Shared Function IfToUnion(ByVal psSql As String) As String
            If Not Regex.IsMatch(psSql, "^\s*if\b", RegexOptions.IgnoreCase) Then Return psSql
            Dim laMarks As New List(Of Match)
            Dim liDepth As Integer = 0
            For Each lToken As Match In Regex.Matches(psSql, "'(?:[^']|'')*'|[()]|\b(?:if|else|select)\b", RegexOptions.IgnoreCase)
                If lToken.Value = "(" Then liDepth += 1
                If lToken.Value = ")" Then liDepth -= 1
                If liDepth = 0 AndAlso Char.IsLetter(lToken.Value(0)) Then laMarks.Add(lToken)
            Next
            Dim lsCases As String = ""
            Dim liConditions As Integer = 0
            Dim lsBranches As New List(Of String)
            For i As Integer = 0 To laMarks.Count - 1
                Dim liEnd As Integer = If(i + 1 < laMarks.Count, laMarks(i + 1).Index, psSql.Length)
                Dim lsText As String = psSql.Substring(laMarks(i).Index, liEnd - laMarks(i).Index)
                If LCase(laMarks(i).Value) = "if" Then
                    liConditions += 1
                    lsCases &= " WHEN coalesce(" & lsText.Substring(2) & ", false) THEN " & liConditions
                End If
                If LCase(laMarks(i).Value) = "select" Then lsBranches.Add(lsText)
            Next
            For i As Integer = 0 To lsBranches.Count - 1
                lsBranches(i) = "SELECT * FROM (" & lsBranches(i) & ") branch WHERE (CASE" & lsCases & " ELSE " & If(lsBranches.Count > liConditions, lsBranches.Count, 0) & " END) = " & (i + 1)
            Next
            Return String.Join(" UNION ALL ", lsBranches)
        End Function
    End Class
End Namespace
