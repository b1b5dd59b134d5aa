' Stand-in for SQL Server: runs one T-SQL batch against SQLite. It does T-SQL's batch control flow
' (declare, select @v = ..., if/else, begin/end) itself and hands each statement to SQLite, with
' the batch's variables bound as parameters. The server runs one batch at a time, so begin tran,
' commit tran and table hints such as with (updlock, holdlock) ask for nothing more and are passed over.
Imports System.Text.RegularExpressions

''' <summary>One result of a batch: a result set (Columns set) or a count of rows changed.</summary>
Public Class BatchResult
    Public Columns As String()
    Public ReadOnly Rows As New List(Of Object())
    Public RowCount As Integer
End Class

Public Class TSqlBatch

    Private Shared ReadOnly TokenPattern As New Regex("--[^\r\n]*|'(?:[^']|'')*'|@\w+|[A-Za-z_]\w*|\d+(?:\.\d+)?|<>|!=|<=|>=|\S")
    Private Shared ReadOnly StatementWords As New HashSet(Of String) From {"select", "insert", "update", "declare", "if", "else", "begin", "end", "create", "commit"}

    Private ReadOnly Database As SqliteConnection
    Private ReadOnly Variables As Dictionary(Of String, Object)
    Private ReadOnly Tokens As New List(Of String)
    Private Position As Integer
    Public ReadOnly Results As New List(Of BatchResult)

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(GetDateFunction))
        SqliteFunction.RegisterFunction(GetType(OffsetDateFunction))
    End Sub

    ''' <summary>Variables holds the batch's parameters by name (with @); more are declared by the batch.</summary>
    Public Sub New(ByVal Database As SqliteConnection, ByVal Variables As Dictionary(Of String, Object))
        Me.Database = Database
        Me.Variables = New Dictionary(Of String, Object)(Variables, StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>Runs the batch; the first failing statement throws and ends it.</summary>
    Public Sub Run(ByVal Text As String)
        For Each oMatch As Match In TokenPattern.Matches(Text)
            If Not oMatch.Value.StartsWith("--") Then Tokens.Add(oMatch.Value)
        Next
        Position = 0
        Do While Position < Tokens.Count
            Statement(False)
        Loop
    End Sub

    Private Function Word(ByVal Index As Integer) As String
        If Index >= Tokens.Count Then Return ""
        Return Tokens(Index).ToLowerInvariant
    End Function

    ''' <summary>The index of the next statement word outside parentheses, after Start.</summary>
    Private Function StatementEnd(ByVal Start As Integer) As Integer
        Dim nDepth As Integer
        Dim i As Integer = Start + 1
        Do While i < Tokens.Count
            If Tokens(i) = "(" Then nDepth += 1
            If Tokens(i) = ")" Then nDepth -= 1
            If nDepth = 0 AndAlso StatementWords.Contains(Word(i)) Then Exit Do
            i += 1
        Loop
        Return i
    End Function

    ''' <summary>Runs, or with Skip steps over, the statement at Position, and moves past it.</summary>
    Private Sub Statement(ByVal Skip As Boolean)
        Dim nEnd As Integer
        Select Case Word(Position)
            Case "commit"
                Position += 1
                If Word(Position).StartsWith("tran") Then Position += 1
            Case "begin"
                Position += 1
                If Word(Position).StartsWith("tran") Then
                    Position += 1
                    Return
                End If
                Do Until Word(Position) = "end"
                    If Position >= Tokens.Count Then Throw New InvalidOperationException("Incorrect syntax: BEGIN without END.")
                    Statement(Skip)
                Loop
                Position += 1
            Case "if"
                nEnd = StatementEnd(Position)
                Dim bTrue As Boolean = Not Skip AndAlso IsTrue(Position + 1, nEnd)
                Position = nEnd
                Statement(Skip OrElse Not bTrue)
                If Word(Position) = "else" Then
                    Position += 1
                    Statement(Skip OrElse bTrue)
                End If
            Case Else
                nEnd = StatementEnd(Position)
                If Not Skip Then Simple(Position, nEnd)
                Position = nEnd
        End Select
    End Sub

    Private Function IsTrue(ByVal Start As Integer, ByVal EndAt As Integer) As Boolean
        Using oCommand As SqliteCommand = Command("select case when " & SqlText(Start, EndAt) & " then 1 else 0 end")
            Return CLng(oCommand.ExecuteScalar()) = 1
        End Using
    End Function

    Private Sub Simple(ByVal Start As Integer, ByVal EndAt As Integer)
        If Word(Start) = "declare" Then
            For i As Integer = Start + 1 To EndAt - 1
                If Tokens(i).StartsWith("@") Then Variables(Tokens(i)) = DBNull.Value
            Next
        ElseIf Word(Start) = "select" AndAlso Tokens(Start + 1).StartsWith("@") AndAlso Tokens(Start + 2) = "=" Then
            Assign(Start, EndAt)
        ElseIf Word(Start) = "select" Then
            Dim oResult As New BatchResult
            Using oCommand As SqliteCommand = Command(SqlText(Start, EndAt)), oReader As SqliteDataReader = oCommand.ExecuteReader()
                oResult.Columns = New String(oReader.FieldCount - 1) {}
                For i As Integer = 0 To oReader.FieldCount - 1
                    oResult.Columns(i) = oReader.GetName(i)
                Next
                Do While oReader.Read()
                    oResult.Rows.Add(Row(oReader))
                Loop
            End Using
            oResult.RowCount = oResult.Rows.Count
            Results.Add(oResult)
        Else
            Using oCommand As SqliteCommand = Command(SqlText(Start, EndAt))
                Results.Add(New BatchResult With {.RowCount = oCommand.ExecuteNonQuery()})
            End Using
        End If
    End Sub

    ''' <summary>
    ''' select @a = x, @b = y from ...: the values of the last row found go into the variables; with
    ''' no row they keep what they held.
    ''' </summary>
    Private Sub Assign(ByVal Start As Integer, ByVal EndAt As Integer)
        Dim oNames As New List(Of String)
        Dim oSql As New StringBuilder("select ")
        Dim nDepth As Integer
        Dim i As Integer = Start + 1
        Do While i < EndAt
            If nDepth = 0 AndAlso (Word(i) = "from" OrElse Word(i) = "where") Then Exit Do
            If nDepth = 0 AndAlso (i = Start + 1 OrElse Tokens(i - 1) = ",") AndAlso Tokens(i).StartsWith("@") AndAlso Tokens(i + 1) = "=" Then
                oNames.Add(Tokens(i))
                i += 2
                Continue Do
            End If
            If Tokens(i) = "(" Then nDepth += 1
            If Tokens(i) = ")" Then nDepth -= 1
            oSql.Append(SqlText(i, i + 1))
            i += 1
        Loop
        oSql.Append(SqlText(i, EndAt))
        Using oCommand As SqliteCommand = Command(oSql.ToString), oReader As SqliteDataReader = oCommand.ExecuteReader()
            Do While oReader.Read()
                Dim aRow As Object() = Row(oReader)
                For n As Integer = 0 To oNames.Count - 1
                    Variables(oNames(n)) = aRow(n)
                Next
            Loop
        End Using
    End Sub

    ''' <summary>The tokens from Start to before EndAt as SQLite text: variables lower-cased, dbo. and table hints dropped.</summary>
    Private Function SqlText(ByVal Start As Integer, ByVal EndAt As Integer) As String
        Dim oSql As New StringBuilder
        For i As Integer = Start To EndAt - 1
            If Word(i) = "dbo" AndAlso Word(i + 1) = "." Then
                i += 1
            ElseIf Word(i) = "with" AndAlso Word(i + 1) = "(" Then
                Do Until Tokens(i) = ")"
                    i += 1
                Loop
            Else
                oSql.Append(If(Tokens(i).StartsWith("@"), Word(i), Tokens(i))).Append(" ")
            End If
        Next
        Return oSql.ToString
    End Function

    ''' <summary>A SQLite command with every batch variable the text names bound to its value.</summary>
    Private Function Command(ByVal Sql As String) As SqliteCommand
        Dim oCommand As New SqliteCommand(Sql, Database)
        For Each oVariable As KeyValuePair(Of String, Object) In Variables
            Dim sName As String = oVariable.Key.ToLowerInvariant
            If Regex.IsMatch(Sql, Regex.Escape(sName) & "\b") Then oCommand.Parameters.AddWithValue(sName, oVariable.Value)
        Next
        Return oCommand
    End Function

    ''' <summary>The row's values; a value the column's declared type cannot read comes as its text.</summary>
    Private Shared Function Row(ByVal Reader As SqliteDataReader) As Object()
        Dim aRow As Object() = New Object(Reader.FieldCount - 1) {}
        For i As Integer = 0 To Reader.FieldCount - 1
            Try
                aRow(i) = Reader.GetValue(i)
            Catch ex As FormatException
                aRow(i) = Reader.GetString(i)
            End Try
        Next
        Return aRow
    End Function

End Class

''' <summary>getdate(): this machine's time.</summary>
<SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal Args() As Object) As Object
        Return Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function
End Class

''' <summary>dbo.offsetdate(hours), the clinic database's own function: this machine's time plus the hours.</summary>
<SqliteFunction(Name:="offsetdate", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class OffsetDateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal Args() As Object) As Object
        Return Now.AddHours(CDbl(Args(0))).ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function
End Class
