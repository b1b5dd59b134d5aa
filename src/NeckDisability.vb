Imports System.Data.SqlClient
Imports XAPI.My.Resources

''' <summary>
''' Stores neck disability answers for a visit in daily_living and marks the matching workflow
''' screen in visit_screens.
''' </summary>
Public Class NeckDisability

    ''' <summary>
    ''' Questions 1 to 10 are checked in order. Each one with non-empty text is saved with its
    ''' statement, and the others are skipped. Each path that finishes returns True, and database
    ''' errors propagate as exceptions.
    ''' </summary>
    Public Function CreateNeckDisability(ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal VisitId As Integer, ByRef NeckDisability As PatientWebService.NeckDisability, ByRef MessageOut As String) As Boolean

        If NeckDisability.neck_1_text <> Nothing Then
            If NeckDisability.neck_1_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 1, NeckDisability.neck_1_text, NeckDisability.neck_1_stmt)
            End If
        End If

        If NeckDisability.neck_2_text <> Nothing Then
            If NeckDisability.neck_2_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 2, NeckDisability.neck_2_text, NeckDisability.neck_2_stmt)
            End If
        End If

        If NeckDisability.neck_3_text <> Nothing Then
            If NeckDisability.neck_3_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 3, NeckDisability.neck_3_text, NeckDisability.neck_3_stmt)
            End If
        End If

        If NeckDisability.neck_4_text <> Nothing Then
            If NeckDisability.neck_4_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 4, NeckDisability.neck_4_text, NeckDisability.neck_4_stmt)
            End If
        End If

        If NeckDisability.neck_5_text <> Nothing Then
            If NeckDisability.neck_5_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 5, NeckDisability.neck_5_text, NeckDisability.neck_5_stmt)
            End If
        End If

        If NeckDisability.neck_6_text <> Nothing Then
            If NeckDisability.neck_6_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 6, NeckDisability.neck_6_text, NeckDisability.neck_6_stmt)
            End If
        End If

        If NeckDisability.neck_7_text <> Nothing Then
            If NeckDisability.neck_7_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 7, NeckDisability.neck_7_text, NeckDisability.neck_7_stmt)
            End If
        End If

        If NeckDisability.neck_8_text <> Nothing Then
            If NeckDisability.neck_8_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 8, NeckDisability.neck_8_text, NeckDisability.neck_8_stmt)
            End If
        End If

        If NeckDisability.neck_9_text <> Nothing Then
            If NeckDisability.neck_9_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 9, NeckDisability.neck_9_text, NeckDisability.neck_9_stmt)
            End If
        End If

        If NeckDisability.neck_10_text <> Nothing Then
            If NeckDisability.neck_10_text <> "" Then
                InsertNeckDisability(PatientId, VisitId, 10, NeckDisability.neck_10_text, NeckDisability.neck_10_stmt)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns the statement's trailing digits into a score and upserts the question's statement and
    ''' score on the visit's daily_living row. It then records the question's screen for the visit.
    ''' </summary>
    Private Sub InsertNeckDisability(ByVal PatientId As Integer, ByVal VisitId As Integer, ByVal QuestionNo As Integer, ByVal NeckText As String, ByVal NeckStmt As String)

        Dim sScore As String = ""
        Dim nScore As Integer
        Dim sSql As String = ""
        Dim sWFItem As String = ""

        ' An answer with no statement has no score, and is skipped like one whose score is no number.
        If String.IsNullOrEmpty(NeckStmt) Then Exit Sub
        ' Only the last character is read unless the statement ends in "10", so "...4" gives 4 and
        ' "...10" gives 10. A trailing non-digit fails TryParse, and nothing is written.
        If NeckStmt.EndsWith("10") Then
            sScore = "10"
        Else
            sScore = NeckStmt.Substring(NeckStmt.Length - 1, 1)
        End If

        If Not Integer.TryParse(sScore, nScore) Then Exit Sub

        nScore = nScore - 1 'minus one because pain_scale starts at 0, 0 = no pain
        ' After the shift, "...4" stores 3 and "...10" stores 9.
        sScore = nScore.ToString

        ' One daily_living row per visit holds all ten questions. The first answer inserts the row
        ' with only its own columns, and later answers update their columns in place, so answering
        ' a question again replaces its earlier statement and score.
        sSql = "if not exists(select * from daily_living where visit_id = " & VisitId.ToString & ")"
        sSql = sSql & " begin "
        ' QuestionNo picks the column names: 3 gives neck_3_stmt and neck_3_score. The statement
        ' is quoted with single quotes doubled, and the score goes in as a bare number.
        sSql = sSql & "insert into daily_living (visit_id, neck_" & QuestionNo.ToString & "_stmt, neck_" & QuestionNo.ToString & "_score) values (" & _
            VisitId.ToString & ",'" & Replace(NeckText, "'", "''") & "'," & sScore & ") "
        sSql = sSql & " end "
        sSql = sSql & " else "
        sSql = sSql & " begin "
        sSql = sSql & " update daily_living "
        sSql = sSql & " set neck_" & QuestionNo.ToString & "_stmt = '" & Replace(NeckText, "'", "''") & "', "
        sSql = sSql & " neck_" & QuestionNo.ToString & "_score = " & sScore
        sSql = sSql & " where visit_id = " & VisitId.ToString
        sSql = sSql & " end"
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)

        ' Question N maps to workflow item 129 + N, so 1 gives 130 and 10 gives 139. The caller
        ' passes only 1 to 10.
        If QuestionNo = 1 Then
            sWFItem = "130"
        ElseIf QuestionNo = 2 Then
            sWFItem = "131"
        ElseIf QuestionNo = 3 Then
            sWFItem = "132"
        ElseIf QuestionNo = 4 Then
            sWFItem = "133"
        ElseIf QuestionNo = 5 Then
            sWFItem = "134"
        ElseIf QuestionNo = 6 Then
            sWFItem = "135"
        ElseIf QuestionNo = 7 Then
            sWFItem = "136"
        ElseIf QuestionNo = 8 Then
            sWFItem = "137"
        ElseIf QuestionNo = 9 Then
            sWFItem = "138"
        ElseIf QuestionNo = 10 Then
            sWFItem = "139"
        End If

        ' The screen row is added once per visit and item, so saving the same question again does
        ' not duplicate it. It runs as a separate statement after the daily_living write, so a
        ' failure here leaves the answer saved.
        sSql = "if not exists(select * from visit_screens where visit_id = " & VisitId.ToString & " and wf_item_id = " & sWFItem & ")"
        sSql = sSql & " begin "
        sSql = sSql & " insert into visit_screens(visit_id,wf_item_id,create_dt) values (" & VisitId.ToString & "," & sWFItem & ",getdate())"
        sSql = sSql & " end"
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)

    End Sub
End Class
