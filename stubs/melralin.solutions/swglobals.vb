' Stand-in for the maker's shared library (melralin.solutions), which cannot be had here.
' It holds only the members that XAPI calls, written from how XAPI calls them.
Namespace melralin.solutions.globals

    Public Class swglobals

        ''' <summary>Connection strings, set by the program that hosts XAPI.</summary>
        Public Shared gDBConnection1 As String
        Public Shared gDBConnection5 As String
        ''' <summary>Hours that dbo.offsetdate adds to the database server's clock.</summary>
        Public Shared gTimeOffset As Integer
        ''' <summary>The provider that imported cases are given.</summary>
        Public Shared gMainProviderId As Integer

        Public Shared Function FixQuotesForSql(ByVal Text As String) As String
            If Text Is Nothing Then Return ""
            Return Text.Replace("'", "''")
        End Function

        Public Shared Function intNullToEmpty(ByVal Value As Object) As Integer
            If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
            Return CInt(Value)
        End Function

        Public Shared Function sNullToEmpty(ByVal Value As Object) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
            Return Value.ToString
        End Function

        ''' <summary>
        ''' The next key of a table: the highest value in KeyColumn plus one, 1 on an empty table.
        ''' Table and KeyColumn are identifiers from the code, never input.
        ''' </summary>
        Public Shared Function GetKey(ByVal Table As String, ByVal KeyColumn As String) As Integer
            Dim rdr As SqlDataReader
            Dim nKey As Integer
            rdr = swdbhelper.dbHelper.ExecuteReader(gDBConnection1, CommandType.Text, "select max(" & KeyColumn & ") nmax from " & Table)
            rdr.Read()
            nKey = intNullToEmpty(rdr("nmax")) + 1
            rdr.Close()
            Return nKey
        End Function

        ''' <summary>
        ''' Writes one row of the audit table, stamped with dbo.offsetdate(gTimeOffset).
        ''' </summary>
        Public Shared Sub AuditInsert(ByVal AuditType As Integer, ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal VisitId As Integer, _
                                      ByVal Description As String, ByVal Detail As String, ByVal TableName As String, ByVal KeyColumn As String, ByVal Action As String)
            Dim sSql As String
            sSql = "insert into audit (audit_type, patient_id, case_id, visit_id, description, detail, table_name, key_column, action, create_dt) "
            sSql &= "values (@audit_type, @patient_id, @case_id, @visit_id, @description, @detail, @table_name, @key_column, @action, dbo.offsetdate(@offset))"
            swdbhelper.dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSql, _
                New SqlParameter("@audit_type", AuditType), New SqlParameter("@patient_id", PatientId), _
                New SqlParameter("@case_id", CaseId), New SqlParameter("@visit_id", VisitId), _
                New SqlParameter("@description", sNullToEmpty(Description)), New SqlParameter("@detail", sNullToEmpty(Detail)), _
                New SqlParameter("@table_name", sNullToEmpty(TableName)), New SqlParameter("@key_column", sNullToEmpty(KeyColumn)), _
                New SqlParameter("@action", sNullToEmpty(Action)), New SqlParameter("@offset", gTimeOffset))
        End Sub

    End Class

End Namespace
