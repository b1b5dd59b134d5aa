Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
''' <summary>
''' Stores up to fifteen custom question and answer pairs against the patient, with no case or visit
''' link.
''' </summary>
Public Class CustomQs

    ''' <summary>
    ''' For each question N, QAnswerN is used whenever it is not Nothing, and QAnswerListN is read
    ''' only when QAnswerN is Nothing. An empty QAnswerN therefore hides the list and stores
    ''' nothing. Empty list items are dropped and the rest are joined with ", ", so {"Back", "",
    ''' "Neck"} is stored as "Back, Neck". If Questions is Nothing, no rows are written. Always
    ''' returns True and leaves MessageOut untouched; insert errors propagate to the caller.
    ''' </summary>
    Public Function CreateQuestions(ByVal PatientId As Integer, _
                                    ByRef Questions As PatientWebService.CustomQuestions, _
                                    ByRef MessageOut As String) As Boolean

        ' All fifteen questions share this variable. It must be reset before each one, or the
        ' previous answer would be prefixed to the next.
        Dim QAnswer As String = ""
        ' Every later check reads a member of Questions, so this one test guards all fifteen
        ' blocks. With Questions set to Nothing, control goes straight to the Return.
        If Not Questions Is Nothing Then

            ' This is a reference test, unlike the = "" tests further down, so a QAnswer1 of ""
            ' counts as present. The list branch is then skipped, and InsertQuestion drops the
            ' empty text, so question 1 gets no row.
            If Not Questions.QAnswer1 Is Nothing Then
                ' The single answer is passed on as given, with no trimming or joining. A value of
                ' "Back, Neck" here and the list {"Back", "Neck"} below therefore end up as the
                ' same stored text.
                InsertQuestion(PatientId, Questions.QText1, Questions.QAnswer1)
            Else
                ' A list that is present but empty, or that holds only Nothing and "" items, runs
                ' the loop without keeping anything and so writes no row.
                If Not Questions.QAnswerList1 Is Nothing Then
                    ' Items are visited in list order and duplicates are kept, so {"Back", "Back"}
                    ' is stored as "Back, Back". Only exact empties are skipped: an item of " " is
                    ' kept, so {" ", "Neck"} gives " , Neck".
                    For Each Item1 As String In Questions.QAnswerList1
                        ' In Visual Basic, Nothing compares equal to "", so Nothing items are
                        ' skipped here too.
                        If Not Item1 = "" Then
                            ' The separator goes only between kept items, never at the start or
                            ' end.
                            If Not QAnswer = "" Then
                                ' Trace for {"", "Back", "Neck"}: the first item is skipped.
                                ' "Back" arrives while QAnswer is still "", so no separator is
                                ' added and QAnswer becomes "Back". "Neck" then finds it
                                ' non-empty, and QAnswer becomes "Back, Neck".
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item1
                        End If
                    Next
                    ' A list with no kept items inserts no row.
                    If Not QAnswer = "" Then
                        ' Only the answer decides whether a row is written. QText1 is passed
                        ' without any check, so an answer paired with an empty question text is
                        ' still inserted.
                        InsertQuestion(PatientId, Questions.QText1, QAnswer)
                    End If
                End If
            End If

            ' The blocks for questions 2 to 15 repeat question 1 with only the index changed, so a
            ' change to one block has to be made in all of them.
            QAnswer = ""
            ' Each block must read the QAnswer, QAnswerList and QText members of one and the same
            ' index. A mixed index in one of these copies would store an answer under another
            ' question's text without raising any error.
            If Not Questions.QAnswer2 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText2, Questions.QAnswer2)
            Else
                If Not Questions.QAnswerList2 Is Nothing Then
                    For Each Item2 As String In Questions.QAnswerList2
                        If Not Item2 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item2
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText2, QAnswer)
                    End If
                End If
            End If


            ' The blocks share no state except QAnswer, so an answer for question 3 is stored
            ' whether or not questions 1 and 2 had one.
            QAnswer = ""
            If Not Questions.QAnswer3 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText3, Questions.QAnswer3)
            Else
                If Not Questions.QAnswerList3 Is Nothing Then
                    For Each Item3 As String In Questions.QAnswerList3
                        If Not Item3 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item3
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText3, QAnswer)
                    End If
                End If
            End If

            QAnswer = ""
            If Not Questions.QAnswer4 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText4, Questions.QAnswer4)
            Else
                If Not Questions.QAnswerList4 Is Nothing Then
                    For Each Item4 As String In Questions.QAnswerList4
                        If Not Item4 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item4
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText4, QAnswer)
                    End If
                End If
            End If

            ' Nothing about the answer text is checked beyond emptiness, so long free-text answers
            ' and lists with many items are passed on unchanged.
            QAnswer = ""
            If Not Questions.QAnswer5 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText5, Questions.QAnswer5)
            Else
                If Not Questions.QAnswerList5 Is Nothing Then
                    For Each Item5 As String In Questions.QAnswerList5
                        If Not Item5 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item5
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText5, QAnswer)
                    End If

                End If
            End If


            ' If InsertQuestion throws in this block or any later one, the remaining blocks do not
            ' run. Rows already written by earlier blocks are not removed by this method.
            QAnswer = ""
            If Not Questions.QAnswer6 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText6, Questions.QAnswer6)
            Else
                If Not Questions.QAnswerList6 Is Nothing Then
                    For Each Item6 As String In Questions.QAnswerList6
                        If Not Item6 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item6
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText6, QAnswer)
                    End If

                End If
            End If

            QAnswer = ""
            If Not Questions.QAnswer7 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText7, Questions.QAnswer7)
            Else
                If Not Questions.QAnswerList7 Is Nothing Then
                    For Each Item7 As String In Questions.QAnswerList7
                        If Not Item7 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item7
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText7, QAnswer)
                    End If
                End If
            End If

            QAnswer = ""
            If Not Questions.QAnswer8 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText8, Questions.QAnswer8)
            Else
                If Not Questions.QAnswerList8 Is Nothing Then
                    For Each Item8 As String In Questions.QAnswerList8
                        If Not Item8 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item8
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText8, QAnswer)
                    End If
                End If
            End If


            ' Questions are written in index order, with one separate insert statement for each
            ' answered question. A fully answered set therefore runs fifteen statements.
            QAnswer = ""
            If Not Questions.QAnswer9 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText9, Questions.QAnswer9)
            Else
                If Not Questions.QAnswerList9 Is Nothing Then
                    For Each Item9 As String In Questions.QAnswerList9
                        If Not Item9 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item9
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText9, QAnswer)
                    End If
                End If
            End If


            QAnswer = ""
            If Not Questions.QAnswer10 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText10, Questions.QAnswer10)
            Else
                If Not Questions.QAnswerList10 Is Nothing Then
                    For Each Item10 As String In Questions.QAnswerList10
                        If Not Item10 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item10
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText10, QAnswer)
                    End If
                End If
            End If

            ' Each loop variable is declared inside its own block, so it is scoped to that loop
            ' and carries nothing into the next block. Only QAnswer carries over, which is why it
            ' is reset before each block.
            QAnswer = ""
            If Not Questions.QAnswer11 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText11, Questions.QAnswer11)
            Else
                If Not Questions.QAnswerList11 Is Nothing Then
                    For Each Item11 As String In Questions.QAnswerList11
                        If Not Item11 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item11
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText11, QAnswer)
                    End If
                End If
            End If

            ' A list with a single kept item is stored without a separator, so {"", "Knee"} gives
            ' "Knee".
            QAnswer = ""
            If Not Questions.QAnswer12 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText12, Questions.QAnswer12)
            Else
                If Not Questions.QAnswerList12 Is Nothing Then
                    For Each Item12 As String In Questions.QAnswerList12
                        If Not Item12 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item12
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText12, QAnswer)
                    End If

                End If
            End If
            ' Trace for question 13 with QAnswer13 Nothing and QAnswerList13 {"Neck", Nothing,
            ' "Hip"}: Nothing compares equal to "" and is skipped, so the stored row is "Neck,
            ' Hip".
            QAnswer = ""
            If Not Questions.QAnswer13 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText13, Questions.QAnswer13)
            Else
                If Not Questions.QAnswerList13 Is Nothing Then
                    For Each Item13 As String In Questions.QAnswerList13
                        If Not Item13 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item13
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText13, QAnswer)
                    End If
                End If
            End If
            ' Example for question 14 with QAnswer14 = "Yes" and QAnswerList14 {"No"}: the single
            ' answer wins, the list is never read, and the stored text is "Yes".
            QAnswer = ""
            If Not Questions.QAnswer14 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText14, Questions.QAnswer14)
            Else
                If Not Questions.QAnswerList14 Is Nothing Then
                    For Each Item14 As String In Questions.QAnswerList14
                        If Not Item14 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item14
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText14, QAnswer)
                    End If
                End If
            End If

            QAnswer = ""
            ' Fifteen is the upper bound set by these blocks. Handling a sixteenth question needs
            ' another copy of this block here.
            If Not Questions.QAnswer15 Is Nothing Then
                InsertQuestion(PatientId, Questions.QText15, Questions.QAnswer15)
            Else
                If Not Questions.QAnswerList15 Is Nothing Then
                    For Each Item15 As String In Questions.QAnswerList15
                        If Not Item15 = "" Then
                            If Not QAnswer = "" Then
                                QAnswer = QAnswer + ", "
                            End If
                            QAnswer = QAnswer + Item15
                        End If
                    Next
                    If Not QAnswer = "" Then
                        InsertQuestion(PatientId, Questions.QText15, QAnswer)
                    End If

                End If
            End If


        End If
        ' Because the result is fixed, a caller cannot tell from it whether zero or fifteen rows
        ' were written. Only an exception signals a failed insert.
        Return True

    End Function


    ''' <summary>
    ''' Empty answers, and Nothing since it compares equal to "", are dropped here as a second
    ''' guard. Each call takes a new key, so submitting the same answers again adds another row; no
    ''' existing row for the patient is looked up or replaced.
    ''' </summary>
    Private Sub InsertQuestion(ByVal PatientId As Integer, _
                                  ByVal QText As String, _
                                  ByVal AnsText As String)

        ' For a direct QAnswerN of "" this is the only check, since CreateQuestions passes such
        ' values through unfiltered. For joined list answers it never triggers, because the caller
        ' already skips an empty join.
        If AnsText = "" Then Return

        ' The key is fetched before the statement is built, so if GetKey throws, no SQL runs for
        ' this answer.
        Dim nId As Integer
        ' Only the two texts are quoted; nId and PatientId are concatenated as bare numbers.
        ' create_dt is not sent from the client: it is whatever dbo.offsetdate returns for
        ' gTimeOffset when the statement runs.
        Dim sSql As String

        ' One key is taken per call, so a CreateQuestions run that inserts five rows takes five
        ' keys.
        nId = melralin.solutions.globals.swglobals.GetKey("patient_custom_questions", "patient_custom_question_id")

        ' Both texts go through FixQuotesForSql because they are embedded in the statement as
        ' quoted literals.
        sSql = " insert into patient_custom_questions (patient_custom_question_id, patient_id, question_txt, answer_txt, create_dt) " _
          & "values ( " _
          & nId.ToString & ", " _
          & PatientId.ToString & ", '" _
          & melralin.solutions.globals.swglobals.FixQuotesForSql(QText) & "','" _
          & melralin.solutions.globals.swglobals.FixQuotesForSql(AnsText) & "', dbo.offsetdate(" _
          & melralin.solutions.globals.swglobals.gTimeOffset.ToString & ") ) "
        ' Runs on gDBConnection5, not the gDBConnection1 used for visits and images.
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, System.Data.CommandType.Text, sSql)
    End Sub
End Class
