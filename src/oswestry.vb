' Saves a visit's Oswestry answers from a PatientWebService.Oswestry object into the daily_living
' table. CreateOswestry checks questions 1 to 10 in order and passes each non-blank answer text,
' with its statement, to InsertOswestry. InsertOswestry derives a numeric score from the statement
' and upserts the text and score into the visit's single daily_living row. It then records the
' question's workflow item in visit_screens. All writes go through dbHelper on the global
' gDBConnection5 connection.
Imports PatientWebService

Public Class Oswestry

    ''' <summary>
    ''' A question is considered only when its answer text is neither null nor empty. Its statement
    ''' is passed along as the source of the score, and the method returns True whenever it reaches
    ''' the end.
    ''' </summary>
    Function CreateOswestry(ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal VisitId As Integer, ByRef Oswestry As PatientWebService.Oswestry, ByRef MessageOut As String) As Boolean
        If Not Oswestry.oswestry_1_text = Nothing Then
            If Not Oswestry.oswestry_1_text = "" Then
                InsertOswestry(PatientId, VisitId, 1, Oswestry.oswestry_1_text, Oswestry.oswestry_1_stmt)
            End If
        End If
        If Not Oswestry.oswestry_2_text = Nothing Then
            If Not Oswestry.oswestry_2_text = "" Then
                InsertOswestry(PatientId, VisitId, 2, Oswestry.oswestry_2_text, Oswestry.oswestry_2_stmt)
            End If
        End If
        If Not Oswestry.oswestry_3_text = Nothing Then
            If Not Oswestry.oswestry_3_text = "" Then
                InsertOswestry(PatientId, VisitId, 3, Oswestry.oswestry_3_text, Oswestry.oswestry_3_stmt)
            End If
        End If
        If Not Oswestry.oswestry_4_text = Nothing Then
            If Not Oswestry.oswestry_4_text = "" Then
                InsertOswestry(PatientId, VisitId, 4, Oswestry.oswestry_4_text, Oswestry.oswestry_4_stmt)
            End If
        End If
        If Not Oswestry.oswestry_5_text = Nothing Then
            If Not Oswestry.oswestry_5_text = "" Then
                InsertOswestry(PatientId, VisitId, 5, Oswestry.oswestry_5_text, Oswestry.oswestry_5_stmt)
            End If
        End If
        If Not Oswestry.oswestry_6_text = Nothing Then
            If Not Oswestry.oswestry_6_text = "" Then
                InsertOswestry(PatientId, VisitId, 6, Oswestry.oswestry_6_text, Oswestry.oswestry_6_stmt)
            End If
        End If
        If Not Oswestry.oswestry_7_text = Nothing Then
            If Not Oswestry.oswestry_7_text = "" Then
                InsertOswestry(PatientId, VisitId, 7, Oswestry.oswestry_7_text, Oswestry.oswestry_7_stmt)
            End If
        End If
        If Not Oswestry.oswestry_8_text = Nothing Then
            If Not Oswestry.oswestry_8_text = "" Then
                InsertOswestry(PatientId, VisitId, 8, Oswestry.oswestry_8_text, Oswestry.oswestry_8_stmt)
            End If
        End If
        If Not Oswestry.oswestry_9_text = Nothing Then
            If Not Oswestry.oswestry_9_text = "" Then
                InsertOswestry(PatientId, VisitId, 9, Oswestry.oswestry_9_text, Oswestry.oswestry_9_stmt)
            End If
        End If
        If Not Oswestry.oswestry_10_text = Nothing Then
            If Not Oswestry.oswestry_10_text = "" Then
                InsertOswestry(PatientId, VisitId, 10, Oswestry.oswestry_10_text, Oswestry.oswestry_10_stmt)
            End If
        End If
        Return True
    End Function

    Private Sub InsertOswestry(ByVal PatientId As Integer, ByVal VisitId As Integer, ByVal QuestionNo As Integer, ByVal OswestryText As String, ByVal OswestryStmt As String)
        Dim InsertStmt As String
        Dim value As String = ""
        Dim response As Integer
        Dim sWFItem As String
        Dim QueryStmt As String
        sWFItem = ""

        ' The score comes from the statement's trailing number. "10" is checked first because
        ' taking only the last character would read it as "0". An answer with no statement has no
        ' score and is skipped.
        If String.IsNullOrEmpty(OswestryStmt) Then Exit Sub
        If OswestryStmt.EndsWith("10") Then
            value = "10"
        Else
            ' For any other statement the last character is taken, so "statement 4" yields "4".
            value = OswestryStmt.Substring(OswestryStmt.Length - 1, 1)
        End If


        ' Digits are shifted down by one, so a statement ending in 1 stores 0 and one ending in 10
        ' stores 9. A non-numeric last character, such as "b", is stored unchanged as text.
        If IsNumeric(value) Then
            response = Convert.ToInt32(value)
            response -= 1
            value = response.ToString
        End If

        ' A null answer text becomes empty, and in both values single quotes are doubled so the
        ' text can sit inside a SQL string literal.
        Dim safeText As String = If(OswestryText, "").Replace("'", "''")
        Dim safeValue As String = "'" + value.Replace("'", "''") + "'"

        ' There is one daily_living row per visit: the first saved question inserts it, and later
        ' questions update their own statement and score columns together on that row.
        InsertStmt = "if not exists(select * from daily_living where visit_id = " + VisitId.ToString + ")"
        InsertStmt += " begin "
        InsertStmt += " insert into daily_living (visit_id, oswestry_" + QuestionNo.ToString + "_stmt, oswestry_" + QuestionNo.ToString + "_score) values ("
        InsertStmt += VisitId.ToString + ",'" + safeText + "'," + safeValue + ") "
        InsertStmt += " end "
        InsertStmt += " else "
        InsertStmt += " begin "
        InsertStmt += " update daily_living "
        InsertStmt += " set oswestry_" + QuestionNo.ToString() + "_stmt = '" + safeText + "', "
        InsertStmt += " oswestry_" + QuestionNo.ToString + "_score = " + safeValue
        InsertStmt += " where visit_id = " + VisitId.ToString
        InsertStmt += " end"
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, InsertStmt)

        ' Question N maps to workflow item 119 + N, so 1 gives 120 and 10 gives 129. Callers pass
        ' only 1 to 10.
        If QuestionNo = 1 Then
            sWFItem = "120"
        ElseIf QuestionNo = 2 Then
            sWFItem = "121"
        ElseIf QuestionNo = 3 Then
            sWFItem = "122"
        ElseIf QuestionNo = 4 Then
            sWFItem = "123"
        ElseIf QuestionNo = 5 Then
            sWFItem = "124"
        ElseIf QuestionNo = 6 Then
            sWFItem = "125"
        ElseIf QuestionNo = 7 Then
            sWFItem = "126"
        ElseIf QuestionNo = 8 Then
            sWFItem = "127"
        ElseIf QuestionNo = 9 Then
            sWFItem = "128"
        ElseIf QuestionNo = 10 Then
            sWFItem = "129"
        End If

        ' Inserts the visit/item pair only if it is absent, so saving the same question twice for
        ' a visit keeps one visit_screens row with the first insert's server time. An answer
        ' skipped for having no statement writes to neither table.
        QueryStmt = "if not exists(select * from visit_screens where visit_id = " + VisitId.ToString + " and wf_item_id = " + sWFItem + ")"
        QueryStmt += " begin "
        QueryStmt += " insert into visit_screens(visit_id,wf_item_id,create_dt) values (" + VisitId.ToString + "," + sWFItem + ",getdate())"
        QueryStmt += " end"
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, QueryStmt)


    End Sub


End Class
