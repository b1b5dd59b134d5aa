Imports PatientWebService

''' <summary>The visit's questionnaires, the body image, functional limits and custom questions.</summary>
Public Class EncounterTests
    Inherits DatabaseTest

    <Fact>
    Public Sub OswestryScoresAreOneBelowTheStatementNumber()
        ' A statement ending "10" scores 9, not -1 from its last digit; an answer with no statement is skipped.
        Dim DTO As SubmitDataDTO = Intake()
        ' The text fields land in the *_stmt columns, and each score comes from the number that
        ' ends the matching statement field.
        DTO.Oswestry = New PatientWebService.Oswestry With {.oswestry_1_text = "I can tolerate the pain", .oswestry_1_stmt = "oswestry_1_stmt3",
                                          .oswestry_2_text = "I can look after myself", .oswestry_2_stmt = "",
                                          .oswestry_10_text = "My pain is severe", .oswestry_10_stmt = "oswestry_10_stmt10"}

        Import(DTO)

        ' Worked through: "oswestry_1_stmt3" gives 3 - 1 = 2, and "oswestry_10_stmt10" gives 10 -
        ' 1 = 9. Oswestry 2 has text but an empty statement, so its column stays null.
        Assert.Equal({"1|I can tolerate the pain|2|null|My pain is severe|9"}, Rows("select visit_id, oswestry_1_stmt, oswestry_1_score, oswestry_2_stmt, oswestry_10_stmt, oswestry_10_score from daily_living"))
        ' An Oswestry section is expected to add exactly the screen rows 120 and 129. The order by
        ' keeps the assert independent of insert order.
        Assert.Equal({"120", "129"}, Rows("select wf_item_id from visit_screens order by wf_item_id"))
    End Sub

    <Fact>
    Public Sub NeckDisabilityScoresAndScreens()
        Dim DTO As SubmitDataDTO = Intake()
        ' neck_1 has text but no statement, so it is skipped. "neck_2_stmt2" scores 2 - 1 = 1.
        DTO.NeckDisability = New PatientWebService.NeckDisability With {.neck_1_text = "No pain", .neck_2_text = "Mild pain", .neck_2_stmt = "neck_2_stmt2"}

        Import(DTO)

        Assert.Equal({"1|null|Mild pain|1"}, Rows("select visit_id, neck_1_stmt, neck_2_stmt, neck_2_score from daily_living"))
        Assert.Equal({"131"}, Rows("select wf_item_id from visit_screens"))
    End Sub

    <Fact>
    Public Sub PainDisabilityScoresTotalAndOneScreenPerGroup()
        ' The field name prefix is stripped from a score.
        Dim DTO As SubmitDataDTO = Intake()
        DTO.PainDisability = New PatientWebService.PainDisability With {.pdq_score = 20}
        For i As Integer = 1 To 15
            ' CallByName sets the fifteen string score properties by name. Item 7 alone gets a
            ' prefixed value, so storing 3 proves the prefix is stripped.
            CallByName(DTO.PainDisability, "pdq_" & i.ToString & "_score", CallType.Set, If(i = 7, "pdq_7_score3", "1"))
        Next

        Import(DTO)

        Assert.Equal({"1|1|3|1|20"}, Rows("select visit_id, pdq_1_score, pdq_7_score, pdq_15_score, pdq_score from daily_living_1_to_10"))
        ' Fifteen items yield five screen rows, 140 to 152 in steps of 3.
        Assert.Equal({"140", "143", "146", "149", "152"}, Rows("select wf_item_id from visit_screens order by wf_item_id"))
    End Sub

    <Fact>
    Public Sub PainDisabilityZeroTotalIsNotWritten()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.PainDisability = New PatientWebService.PainDisability With {.pdq_1_score = "4", .pdq_score = 0}

        Import(DTO)

        ' The item score is stored while the total stays null, because a pdq_score of 0 is left
        ' unwritten.
        Assert.Equal({"4|null"}, Rows("select pdq_1_score, pdq_score from daily_living_1_to_10"))
    End Sub

    <Fact>
    Public Sub BodyImageIsSavedUnderTheScanPath()
        ' SetScanPath puts the scan path into system_settings. Without it no image is saved, as
        ' the next test shows.
        SetScanPath()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.BodyImageBase64String = PngBase64

        Import(DTO)

        ' The query matches the description spelled exactly "Compalaints Image", as CreatePatient
        ' stores it.
        Dim sPath As String = Rows("select image_path from patient_images where description = 'Compalaints Image' and patient_id = 1")(0)
        ' The expected path is the scan path, a backslash, patient id 1, then a file name
        ' beginning "ComplaintsImage_".
        Assert.StartsWith(ScanPath & "\1\ComplaintsImage_", sPath)
        ' Loading the file as an image and reading height 4 shows the decoded bytes were written
        ' out whole.
        Assert.Equal(4, Drawing.Image.FromFile(sPath).Height)
    End Sub

    <Fact>
    Public Sub WithoutScanPathNoImageIsWritten()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.BodyImageBase64String = PngBase64
        DTO.Insurance = New PatientWebService.Insurance With {.FrontImageBase64String = PngBase64}

        Import(DTO)

        Assert.Empty(Rows("select * from patient_images"))
        ' Only clinic.db remains in the test folder, so neither the body image nor the insurance
        ' card made a scan folder.
        Assert.Single(IO.Directory.GetFileSystemEntries(Folder))
    End Sub

    <Fact>
    Public Sub BodyImageThatIsNoImageLeavesItsErrorAndTheImportGoesOn()
        SetScanPath()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.BodyImageBase64String = "bm90IGFuIGltYWdl"
        DTO.CustomQuestions = New CustomQuestions With {.QText1 = "Referred by?", .QAnswer1 = "A friend"}

        Import(DTO)

        ' Import still asserted True, so a failed body image only leaves its exception text in
        ' MessageOut. The custom questions after it are still saved.
        Assert.Contains("Exception", MessageOut)
        Assert.Empty(Rows("select * from patient_images"))
        Assert.Equal({"A friend"}, Rows("select answer_txt from patient_custom_questions"))
    End Sub

    <Fact>
    Public Sub FunctionalLimitsTakeTheItemId()
        ' Each id is item id__answer id__onset date; "-1" and "null" are skipped.
        Dim DTO As SubmitDataDTO = Intake()
        DTO.FunctionalLimitations = New FunctionalLimitations With {.FunctionalIDs = New List(Of String) From {"-1", "null", "3__1__2026-12-01"}}

        Import(DTO)

        ' Of the three ids, "-1" and "null" add nothing. From "3__1__2026-12-01" only the part
        ' before the first "__" is stored.
        Assert.Equal({"1|3"}, Rows("select visit_id, functional_item_id from phys_exam_function_limits"))
    End Sub

    <Fact>
    Public Sub CustomQuestionsFromTheAnswerOrTheJoinedList()
        ' An answer goes before its list; empty list items are dropped.
        Dim DTO As SubmitDataDTO = Intake()
        DTO.CustomQuestions = New CustomQuestions With {
            .QText1 = "Referred by?", .QAnswer1 = "A friend", .QAnswerList1 = New List(Of String) From {"Ad"},
            .QText2 = "Which days?", .QAnswerList2 = New List(Of String) From {"Monday", "", "Friday"}}

        Import(DTO)

        ' Question 1 stores only its answer "A friend", and its "Ad" list item does not appear.
        ' Question 2 joins its non-empty items with ", ". Ids 1 and 2 follow the question numbers.
        Assert.Equal({"1|1|Referred by?|A friend", "2|1|Which days?|Monday, Friday"},
                     Rows("select patient_custom_question_id, patient_id, question_txt, answer_txt from patient_custom_questions order by 1"))
    End Sub

End Class
