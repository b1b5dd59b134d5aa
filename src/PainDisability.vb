' Stores a visit's pain-disability answers from a PatientWebService.PainDisability object into SQL
' Server tables through the shared dbHelper. CreatePainDisability walks questions 1 to 15 in order
' and hands each non-blank score to InsertPainDisability. InsertPainDisability upserts that score
' into the visit's single daily_living_1_to_10 row and then records the question's workflow item
' in visit_screens. After the per-question writes, a positive total pdq_score is written to the
' same row with a plain update. Every statement runs on the global gDBConnection5 connection.
Imports PatientWebService

Public Class PainDisability

    ''' <summary>
    ''' A question is written only when its score string is neither null nor empty; blank answers
    ''' leave the stored column as it was. Every statement below keys rows by VisitId alone.
    ''' </summary>
    Function CreatePainDisability(ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal VisitId As Integer, ByRef PainDisability As PatientWebService.PainDisability, ByRef MessageOut As String) As Boolean
        Dim Sql As String
        If Not PainDisability.pdq_1_score = Nothing Then
            If Not PainDisability.pdq_1_score = "" Then
                InsertPainDisability(PatientId, VisitId, 1, PainDisability.pdq_1_score)
            End If
        End If
        If Not PainDisability.pdq_2_score = Nothing Then
            If Not PainDisability.pdq_2_score = "" Then
                InsertPainDisability(PatientId, VisitId, 2, PainDisability.pdq_2_score)
            End If
        End If
        If Not PainDisability.pdq_3_score = Nothing Then
            If Not PainDisability.pdq_3_score = "" Then
                InsertPainDisability(PatientId, VisitId, 3, PainDisability.pdq_3_score)
            End If
        End If
        If Not PainDisability.pdq_4_score = Nothing Then
            If Not PainDisability.pdq_4_score = "" Then
                InsertPainDisability(PatientId, VisitId, 4, PainDisability.pdq_4_score)
            End If
        End If
        If Not PainDisability.pdq_5_score = Nothing Then
            If Not PainDisability.pdq_5_score = "" Then
                InsertPainDisability(PatientId, VisitId, 5, PainDisability.pdq_5_score)
            End If
        End If
        If Not PainDisability.pdq_6_score = Nothing Then
            If Not PainDisability.pdq_6_score = "" Then
                InsertPainDisability(PatientId, VisitId, 6, PainDisability.pdq_6_score)
            End If
        End If
        If Not PainDisability.pdq_7_score = Nothing Then
            If Not PainDisability.pdq_7_score = "" Then
                InsertPainDisability(PatientId, VisitId, 7, PainDisability.pdq_7_score)
            End If
        End If
        If Not PainDisability.pdq_8_score = Nothing Then
            If Not PainDisability.pdq_8_score = "" Then
                InsertPainDisability(PatientId, VisitId, 8, PainDisability.pdq_8_score)
            End If
        End If
        If Not PainDisability.pdq_9_score = Nothing Then
            If Not PainDisability.pdq_9_score = "" Then
                InsertPainDisability(PatientId, VisitId, 9, PainDisability.pdq_9_score)
            End If
        End If
        If Not PainDisability.pdq_10_score = Nothing Then
            If Not PainDisability.pdq_10_score = "" Then
                InsertPainDisability(PatientId, VisitId, 10, PainDisability.pdq_10_score)
            End If
        End If
        If Not PainDisability.pdq_11_score = Nothing Then
            If Not PainDisability.pdq_11_score = "" Then
                InsertPainDisability(PatientId, VisitId, 11, PainDisability.pdq_11_score)
            End If
        End If
        If Not PainDisability.pdq_12_score = Nothing Then
            If Not PainDisability.pdq_12_score = "" Then
                InsertPainDisability(PatientId, VisitId, 12, PainDisability.pdq_12_score)
            End If
        End If
        If Not PainDisability.pdq_13_score = Nothing Then
            If Not PainDisability.pdq_13_score = "" Then
                InsertPainDisability(PatientId, VisitId, 13, PainDisability.pdq_13_score)
            End If
        End If
        If Not PainDisability.pdq_14_score = Nothing Then
            If Not PainDisability.pdq_14_score = "" Then
                InsertPainDisability(PatientId, VisitId, 14, PainDisability.pdq_14_score)
            End If
        End If
        If Not PainDisability.pdq_15_score = Nothing Then
            If Not PainDisability.pdq_15_score = "" Then
                InsertPainDisability(PatientId, VisitId, 15, PainDisability.pdq_15_score)
            End If
        End If

        ' Only a positive total is stored; zero or negative leaves pdq_score unchanged. This is an
        ' update, not an upsert, so it changes nothing when no row exists for the visit, for
        ' example when all fifteen scores were blank.
        If Not PainDisability.pdq_score = 0 Then
            If PainDisability.pdq_score > 0 Then
                Sql = "update daily_living_1_to_10 set pdq_score = " + PainDisability.pdq_score.ToString + " where visit_id = " + VisitId.ToString
                melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, Sql)
            End If
        End If

        ' There is no exception handling, so a failing database call propagates to the caller
        ' instead of producing False.
        Return True
    End Function

    Private Sub InsertPainDisability(ByVal PatientId As Integer, ByVal VisitId As Integer, ByVal QuestionNo As Integer, ByVal Score As String)
        Dim sWFItem As String = ""
        Dim InsertStmt As String
        Dim QueryStmt As String


        ' Strips any copy of the column name from the value, so for question 3 an incoming
        ' "pdq_3_score4" is stored as "4".
        Score = Score.Replace("pdq_" + QuestionNo.ToString + "_score", "")
        ' Doubles single quotes and wraps the result in quotes so the score is sent as a SQL
        ' string literal, e.g. O'x becomes 'O''x'.
        Dim safeScore As String = "'" + Score.Replace("'", "''") + "'"

        ' There is one daily_living_1_to_10 row per visit: the first answered question inserts it
        ' with only visit_id and that question's column, and each later question updates its own
        ' column on the same row.
        InsertStmt = "if not exists(select * from daily_living_1_to_10 where visit_id = " + VisitId.ToString + ")"
        InsertStmt += " begin "
        InsertStmt += " insert into daily_living_1_to_10 (visit_id, pdq_" + QuestionNo.ToString + "_score) values ("
        InsertStmt += VisitId.ToString + "," + safeScore + ") "
        InsertStmt += "end "
        InsertStmt += "else "
        InsertStmt += "begin "
        InsertStmt += "update daily_living_1_to_10 "
        InsertStmt += "set pdq_" + QuestionNo.ToString() + "_score = " + safeScore

        InsertStmt += " where visit_id = " + VisitId.ToString
        InsertStmt += " end"

        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, InsertStmt)

        ' Groups the questions in threes onto workflow item ids: 1-3 give 140, 4-6 give 143, and
        ' so on up to 13-15, which give 152. Callers here pass only 1 to 15, so one branch always
        ' matches.
        If QuestionNo >= 1 And QuestionNo <= 3 Then
            sWFItem = "140"
        ElseIf QuestionNo >= 4 And QuestionNo <= 6 Then
            sWFItem = "143"
        ElseIf QuestionNo >= 7 And QuestionNo <= 9 Then
            sWFItem = "146"
        ElseIf QuestionNo >= 10 And QuestionNo <= 12 Then
            sWFItem = "149"
        ElseIf QuestionNo >= 13 And QuestionNo <= 15 Then
            sWFItem = "152"
        End If


        ' Adds the visit/item pair to visit_screens only if it is absent, so questions 1, 2 and 3
        ' together create one row for item 140, stamped with the server time of the first insert.
        QueryStmt = "if not exists(select * from visit_screens where visit_id = " + VisitId.ToString + " and wf_item_id = " + sWFItem + ")"
        QueryStmt += " begin "
        QueryStmt += " insert into visit_screens(visit_id,wf_item_id,create_dt) values (" + VisitId.ToString + "," + sWFItem + ",getdate())"
        QueryStmt += " end"

        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, QueryStmt)

    End Sub


End Class
