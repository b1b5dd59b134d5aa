' Saves the complaints carried in a submitted DTO to the database for one patient, case and visit.
' CreateComplaints takes a new key for each complaint and inserts its patient_complaints row with
' that key. For each of six option lists on the complaint, it then looks up an option_id in
' image_areas_options and inserts one patient_complaints_detail row per string, each pointing back
' to the key. GetBodySide fills the body_side column from the image area's default location, and
' SqlText quotes every text value placed into the built SQL. Each statement runs on its own
' through dbHelper against gDBConnection5, and every return statement yields True.
Imports PatientWebService
Imports melralin.solutions.globals

Public Class PatientComplaints
    ''' <summary>
    ''' PatientId, CaseId and VisitId are written as bare numbers into each complaint row. DTO is
    ''' only read. The result is True on every return path, so failures reach the caller only as
    ''' exceptions.
    ''' </summary>
    Public Function CreateComplaints(ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal VisitId As Integer, ByRef DTO As SubmitDataDTO, ByRef MessageOut As String) As Boolean

        ' A null or empty complaint list is a successful no-op that writes no rows.
        If DTO.Complaints Is Nothing Then Return True
        If DTO.Complaints.Count <= 0 Then Return True

        Dim key As Integer
        ' iSeq starts at 0 and is incremented before use, so the first complaint gets sequence_no
        ' 1, the second 2, and so on in list order.
        Dim iSeq As Integer
        For Each item As Complaint In DTO.Complaints
            ' A new key is drawn for each complaint. It becomes complaint_id here and the link
            ' value in every detail row for this complaint.
            key = melralin.solutions.globals.swglobals.GetKey("patient_complaints", "complaint_id")
            iSeq = iSeq + 1
            ' The onset stays as the unquoted SQL literal null unless StartedOn is set, non-empty
            ' and accepted by IsDate. For example, "abc" fails IsDate and is stored as null.
            Dim sOnset As String = "null"
            If Not item.StartedOn Is Nothing Then
                If IsDate(item.StartedOn) Then
                    If Not item.StartedOn = "" Then
                        sOnset = SqlText(item.StartedOn)
                    End If
                End If
            End If
            ' item.Id is quoted and goes into image_areas_id. The same Id later drives the body
            ' side lookup and each option lookup.
            Dim sSQL As String = "insert into patient_complaints (patient_id,case_id,visit_id,image_areas_id,complaint_id,sequence_no,onset,location,severity,pain_level,frequency,body_side,pain_type,row_version,create_dt) values (" & PatientId.ToString() & "," & CaseId.ToString() & "," & VisitId.ToString() & "," & SqlText(item.Id) & "," & key.ToString() & "," & iSeq.ToString() & ","
            sSQL += sOnset
            sSQL += ", " & SqlText(item.Location)
            sSQL += ", " & SqlText(item.SeverityText)
            sSQL += ", " & SqlText(item.IntensityText)
            sSQL += ", " & SqlText(item.FrequencyTrans())
            ' GetBodySide runs its own query for every complaint before this row is inserted.
            sSQL += ", " & SqlText(GetBodySide(item.Id))
            ' pain_type is always 'Pain', row_version starts at 1, and create_dt is computed in
            ' the database by dbo.offsetdate from gTimeOffset.
            sSQL += ",'Pain',1,dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
            ' The complaint row is inserted before any of its detail rows, which carry its key.
            melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)

            ' The lookup query depends only on the image area and the option type. Every string in
            ' the list therefore resolves to the same first option_id.
            If Not item.Provocative Is Nothing Then
                For Each provoc As String In item.Provocative
                    Dim id As Int32 = 0
                    sSQL = "select option_id from image_areas_options where image_areas_id = " & SqlText(item.Id) & " and option_type = 'Provocative'"
                    Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    If rs.Read() Then
                        ' id stays 0 when no option row matches, and the insert below is skipped
                        ' unless id is above 0.
                        id = swglobals.intNullToEmpty(rs("option_id"))
                    End If
                    ' The reader is closed before any insert is issued for this string.
                    rs.Close()
                    If id > 0 Then
                        sSQL = "insert into patient_complaints_detail (complaint_id,option_id, option_type_id, row_version, create_dt) values ("
                        ' The option string itself is quoted into the option_type_id column. The
                        ' looked-up id goes into option_id.
                        sSQL += key.ToString() & ", " & id.ToString() & ", " & SqlText(provoc)
                        sSQL += ", 1, dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
                        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    End If
                Next
            End If

            ' Follows the Provocative pattern, but matches option_type 'Pallative' spelled exactly
            ' as in this query.
            If Not item.Pallative Is Nothing Then
                For Each item1 As String In item.Pallative
                    Dim id As Int32 = 0
                    sSQL = "select option_id from image_areas_options where image_areas_id = " & SqlText(item.Id) & " and option_type = 'Pallative'"
                    Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    If rs.Read() Then
                        id = swglobals.intNullToEmpty(rs("option_id"))
                    End If
                    rs.Close()
                    If id > 0 Then
                        sSQL = "insert into patient_complaints_detail (complaint_id,option_id, option_type_id, row_version, create_dt) values ("
                        sSQL += key.ToString() & ", " & id.ToString() & ", " & SqlText(item1)
                        sSQL += ", 1, dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
                        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    End If
                Next
            End If

            ' Radiating strings follow the same lookup-then-insert pattern with option_type
            ' 'Radiating'.
            If Not item.Radiating Is Nothing Then
                For Each item1 As String In item.Radiating
                    Dim id As Int32 = 0
                    sSQL = "select option_id from image_areas_options where image_areas_id = " & SqlText(item.Id) & " and option_type = 'Radiating'"
                    Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    If rs.Read() Then
                        id = swglobals.intNullToEmpty(rs("option_id"))
                    End If
                    rs.Close()
                    If id > 0 Then
                        sSQL = "insert into patient_complaints_detail (complaint_id,option_id, option_type_id, row_version, create_dt) values ("
                        sSQL += key.ToString() & ", " & id.ToString() & ", " & SqlText(item1)
                        sSQL += ", 1, dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
                        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    End If
                Next
            End If

            ' Quality strings follow the same pattern with option_type 'Quality'.
            If Not item.Quality Is Nothing Then
                For Each item1 As String In item.Quality
                    Dim id As Int32 = 0
                    sSQL = "select option_id from image_areas_options where image_areas_id = " & SqlText(item.Id) & " and option_type = 'Quality'"
                    Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    If rs.Read() Then
                        id = swglobals.intNullToEmpty(rs("option_id"))
                    End If
                    rs.Close()
                    If id > 0 Then
                        sSQL = "insert into patient_complaints_detail (complaint_id,option_id, option_type_id, row_version, create_dt) values ("
                        sSQL += key.ToString() & ", " & id.ToString() & ", " & SqlText(item1)
                        sSQL += ", 1, dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
                        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    End If
                Next
            End If

            ' Timing strings follow the same pattern with option_type 'Timing'.
            If Not item.Timing Is Nothing Then
                For Each item1 As String In item.Timing
                    Dim id As Int32 = 0
                    sSQL = "select option_id from image_areas_options where image_areas_id = " & SqlText(item.Id) & " and option_type = 'Timing'"
                    Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    If rs.Read() Then
                        id = swglobals.intNullToEmpty(rs("option_id"))
                    End If
                    rs.Close()
                    If id > 0 Then
                        sSQL = "insert into patient_complaints_detail (complaint_id,option_id, option_type_id, row_version, create_dt) values ("
                        sSQL += key.ToString() & ", " & id.ToString() & ", " & SqlText(item1)
                        sSQL += ", 1, dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
                        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    End If
                Next
            End If

            ' Side effect strings follow the same pattern, matching 'Side Effects' with its space.
            If Not item.SideEffects Is Nothing Then
                For Each item1 As String In item.SideEffects
                    Dim id As Int32 = 0
                    sSQL = "select option_id from image_areas_options where image_areas_id = " & SqlText(item.Id) & " and option_type = 'Side Effects'"
                    Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    If rs.Read() Then
                        id = swglobals.intNullToEmpty(rs("option_id"))
                    End If
                    rs.Close()
                    If id > 0 Then
                        sSQL = "insert into patient_complaints_detail (complaint_id,option_id, option_type_id, row_version, create_dt) values ("
                        sSQL += key.ToString() & ", " & id.ToString() & ", " & SqlText(item1)
                        sSQL += ", 1, dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString() & "))"
                        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, sSQL)
                    End If
                Next
            End If

        Next

        ' Reached after every complaint and every detail list have been processed.
        Return True
    End Function

    ''' <summary>
    ''' Maps the image area's default_location to a body side. "F" gives "Anterior" and "B" gives
    ''' "Posterior". "Bot", any other value, or no matching row gives an empty string.
    ''' </summary>
    Private Function GetBodySide(ByVal Id As String) As String
        Dim sRes As String = ""
        Dim location As String = ""
        Dim sSQL As String = "select default_location from image_areas where image_areas_id = " & SqlText(Id)
        Dim rs As SqlClient.SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, sSQL)
        If rs.Read() Then
            location = swglobals.sNullToEmpty(rs("default_location"))
        End If
        ' The reader is closed before mapping, so the mapping works only on the copied string.
        rs.Close()
        If location = "F" Then
            sRes = "Anterior"
        ElseIf location = "B" Then
            sRes = "Posterior"
        ElseIf location = "Bot" Then
            sRes = ""
        End If
        Return sRes
    End Function

    ''' <summary>
    ''' Wraps a value in single quotes and doubles any inner quote, so it's becomes 'it''s'. Nothing
    ''' becomes '' rather than failing.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return "'" & If(value, "").Replace("'", "''") & "'"
    End Function
End Class
