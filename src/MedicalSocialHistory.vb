Imports System.Data.SqlClient

''' <summary>
''' Writes intake history answers for a case into medicalhistory columns and medical_history_custom
''' rows, with one statement per answer.
''' </summary>
Public Class MedicalSocialHistory

    ''' <summary>
    ''' The three condition lists are parsed the same way and differ only in the history type passed
    ''' for custom entries: 2 for CurrentConditions, 3 for PastConditions and 4 for FamilyHistory.
    ''' Lifestyle answers follow. Each path that finishes returns True, and errors propagate as
    ''' exceptions.
    ''' </summary>
    Public Function CreateMedicalSocialHistory(ByVal PatientId As Integer, ByVal CaseId As Integer, ByRef MedicalHistory As PatientWebService.MedicalHistory, ByRef MessageOut As String) As Boolean

        Dim sColumn As String
        Dim sData As String
        Dim sMedId As String

        If Not MedicalHistory.CurrentConditions Is Nothing Then
            If MedicalHistory.CurrentConditions.Count > 0 Then
                For Each sMedId In MedicalHistory.CurrentConditions
                    ' An "OtherProblem" entry is passed over and writes nothing.
                    If sMedId = "OtherProblem" Then

                    Else
                        ' An entry such as "column_diabetes___Type_2" names a column and a value.
                        ' The prefix ends at 7 and "___" sits at 15, so the column is the 8
                        ' characters "diabetes". The value "Type_2" becomes "Type 2". The length
                        ' assumes the prefix opens the string, and an entry without "___" makes
                        ' Substring throw and ends the method.
                        If sMedId.IndexOf("column_") >= 0 Then
                            sColumn = sMedId.Substring(sMedId.IndexOf("column_") + 7, sMedId.IndexOf("___") - 7)
                            sData = sMedId.Substring(sMedId.IndexOf("___") + 3, sMedId.Length - (sMedId.IndexOf("___") + 3))
                            sData = sData.Replace("_", " ")
                            UpdateTable(CaseId, sColumn, sData)
                        Else
                            ' Any other entry is read as a custom condition id: "custom_12___Y"
                            ' has "___" at 9, giving the 2 characters "12". UpdateTableCustom then
                            ' checks that the id is an integer.
                            sData = sMedId.Substring(sMedId.IndexOf("custom_") + 7, sMedId.IndexOf("___") - 7)
                            UpdateTableCustom(CaseId, "2", sData)
                        End If
                    End If
                Next
            End If
        End If

        If Not MedicalHistory.PastConditions Is Nothing Then
            If MedicalHistory.PastConditions.Count > 0 Then
                For Each sMedId In MedicalHistory.PastConditions
                    If sMedId = "OtherProblem" Then

                    Else
                        If sMedId.IndexOf("column_") >= 0 Then
                            sColumn = sMedId.Substring(sMedId.IndexOf("column_") + 7, sMedId.IndexOf("___") - 7)
                            sData = sMedId.Substring(sMedId.IndexOf("___") + 3, sMedId.Length - (sMedId.IndexOf("___") + 3))
                            sData = sData.Replace("_", " ")
                            UpdateTable(CaseId, sColumn, sData)
                        Else
                            sData = sMedId.Substring(sMedId.IndexOf("custom_") + 7, sMedId.IndexOf("___") - 7)
                            UpdateTableCustom(CaseId, "3", sData)
                        End If
                    End If
                Next
            End If
        End If

        If Not MedicalHistory.FamilyHistory Is Nothing Then
            If MedicalHistory.FamilyHistory.Count > 0 Then
                For Each sMedId In MedicalHistory.FamilyHistory
                    If sMedId = "OtherProblem" Then

                    Else
                        If sMedId.IndexOf("column_") >= 0 Then
                            sColumn = sMedId.Substring(sMedId.IndexOf("column_") + 7, sMedId.IndexOf("___") - 7)
                            sData = sMedId.Substring(sMedId.IndexOf("___") + 3, sMedId.Length - (sMedId.IndexOf("___") + 3))
                            sData = sData.Replace("_", " ")
                            UpdateTable(CaseId, sColumn, sData)
                        Else
                            sData = sMedId.Substring(sMedId.IndexOf("custom_") + 7, sMedId.IndexOf("___") - 7)
                            UpdateTableCustom(CaseId, "4", sData)
                        End If
                    End If
                Next
            End If
        End If

        'smoker
        If Not MedicalHistory.Cigarettes Is Nothing AndAlso Not MedicalHistory.PacksPerDay Is Nothing Then
            ' Both Cigarettes and PacksPerDay must be non-null even when only the status is
            ' stored. The emptiness test uses Cigarettes, but the stored values come from the
            ' Trans fields, and packs are written unless the status is "Never Smoker".
            If MedicalHistory.Cigarettes <> "" Then
                If MedicalHistory.CigarettesTrans <> "Never Smoker" Then
                    UpdateTable(CaseId, "smoker", MedicalHistory.CigarettesTrans)
                    UpdateTable(CaseId, "smoker_packs", MedicalHistory.PacksPerDayTrans)
                Else
                    UpdateTable(CaseId, "smoker", MedicalHistory.CigarettesTrans)
                End If
            End If
        End If

        'drinker
        If Not MedicalHistory.Alcohol Is Nothing AndAlso Not MedicalHistory.DrinksPerWeek Is Nothing Then
            If MedicalHistory.Alcohol <> "" Then
                ' Here the raw Alcohol value is both tested and stored. Drinks per week are added
                ' only when it is exactly "Drinker".
                If MedicalHistory.Alcohol = "Drinker" Then
                    UpdateTable(CaseId, "drinker", MedicalHistory.Alcohol)
                    UpdateTable(CaseId, "drinker_drinks", MedicalHistory.DrinksPerWeekTrans)
                Else
                    UpdateTable(CaseId, "drinker", MedicalHistory.Alcohol)
                End If
            End If
        End If

        'caffeine
        If Not MedicalHistory.CoffeeCaffeine Is Nothing AndAlso Not MedicalHistory.DrinksPerDay Is Nothing Then
            If MedicalHistory.CoffeeCaffeine <> "" Then
                ' Cups are stored only when CoffeeCaffeine is exactly "Yes". Any other non-empty
                ' value stores the caffeine answer alone.
                If MedicalHistory.CoffeeCaffeine = "Yes" Then
                    UpdateTable(CaseId, "caffeine", MedicalHistory.CoffeeCaffeine)
                    UpdateTable(CaseId, "caffeine_cups", MedicalHistory.DrinksPerDayTrans)
                Else
                    UpdateTable(CaseId, "caffeine", MedicalHistory.CoffeeCaffeine)
                End If
            End If
        End If

        'exercise
        If Not MedicalHistory.Exercise Is Nothing AndAlso Not MedicalHistory.HoursPerWeek Is Nothing Then
            If MedicalHistory.Exercise <> "" Then
                ' Hours are stored unless ExcerciseTrans is "None". The emptiness test uses
                ' Exercise, while the stored value comes from the Trans field.
                If MedicalHistory.ExcerciseTrans <> "None" Then
                    UpdateTable(CaseId, "exercise", MedicalHistory.ExcerciseTrans)
                    UpdateTable(CaseId, "exercise_hours", MedicalHistory.HoursPerWeekTrans)
                Else
                    UpdateTable(CaseId, "exercise", MedicalHistory.ExcerciseTrans)
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Makes sure the case has a medicalhistory row, inserting one with getdate() and row_version 1
    ''' if it is missing, then sets one column on it. Each answer is its own call, so a later answer
    ''' for the same column overwrites an earlier one.
    ''' </summary>
    Private Sub UpdateTable(ByVal CaseId As Integer, ByVal Column As String, ByVal Data As String)

        Dim sSql As String

        ' Column is pasted into the SQL as a name, so any name with characters other than word
        ' characters is dropped without writing.
        If Not System.Text.RegularExpressions.Regex.IsMatch(Column, "^\w+$") Then Exit Sub

        sSql = "if not exists (select * from medicalhistory where case_id = " & CaseId.ToString & ") "
        sSql = sSql & " begin "
        sSql = sSql & " insert into medicalhistory (case_id, create_dt, row_version) values (" & CaseId.ToString & ", getdate(), 1) "
        sSql = sSql & " end"
        ' Single quotes in Data are doubled, so the value stays inside one string literal and is
        ' always written as text.
        sSql = sSql & " update medicalhistory set " & Column & " = '" & Replace(Data, "'", "''") & "' where case_id = " & CaseId.ToString

        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)
    End Sub

    ''' <summary>
    ''' Marks a custom condition as 'Y' for the case and history type. A non-integer id is dropped.
    ''' An existing row for the same case, type and condition is left unchanged, so a duplicate in
    ''' the list adds nothing.
    ''' </summary>
    Private Sub UpdateTableCustom(ByVal CaseId As Integer, ByVal HistoryTypeId As String, ByVal Data As String)

        Dim sSql As String
        Dim nCondId As Integer

        If Not Integer.TryParse(Data, nCondId) Then Exit Sub

        sSql = "if not exists (select * from medical_history_custom where case_id = " & CaseId.ToString & " and med_history_type = " & _
            HistoryTypeId & " and med_cond_id = " & nCondId.ToString & ") "
        sSql = sSql & " begin "
        sSql = sSql & " insert into medical_history_custom (case_id, med_cond_id, med_history_type, value) values (" & CaseId.ToString & ", " & _
            nCondId.ToString & ", " & HistoryTypeId & ", 'Y' )"
        sSql = sSql & " end"

        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)
    End Sub

End Class
