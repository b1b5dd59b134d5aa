Imports PatientWebService

''' <summary>The incident sections: accident, medications, history, complaints and insurance.</summary>
Public Class IncidentTests
    Inherits DatabaseTest

    <Fact>
    Public Sub AccidentIsWrittenOntoTheCase()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Accident = New PatientWebService.Accident With {.AccidentDate = "2026-11-30", .AccidentType = "Auto", .AutoAccident = "Y", .AccidentDescription = "Rear-ended"}

        Import(DTO)

        ' The accident goes onto the single case row itself. The date reads back as 2026-11-30
        ' through SQLite's date().
        Assert.Equal({"2026-11-30|Auto|Y|Rear-ended"}, Rows("select date(accident_dt), accident_type, auto_accident, accident_description from cases"))
    End Sub

    <Fact>
    Public Sub MedicationsOnlyForKnownIds()
        ' "-1", a non-number and an id missing from the lookup are skipped.
        Execute("insert into medications values (1, 'Ibuprofen'); insert into medications values (2, 'Aspirin')")
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Medications = New PatientWebService.Medications With {.Medication1 = "2", .MedicationIDs = New List(Of String) From {"1", "-1", "null", "99"}}

        Import(DTO)

        ' Both sources are used: Medication1 "2" gives Aspirin and list id 1 gives Ibuprofen.
        ' Names come from the medications lookup, each with status "Active". Ids 99, "-1" and
        ' "null" add no rows.
        Assert.Equal({"1|Aspirin|Active", "1|Ibuprofen|Active"}, Rows("select patient_id, medication, status from patient_medications order by medication"))
    End Sub

    <Fact>
    Public Sub HistoryItemsGoToTheirColumnsAndCustomRows()
        ' OtherProblem and a column name that is not a plain word are skipped; custom items take
        ' type 2, 3 or 4 by their list.
        Dim DTO As SubmitDataDTO = Intake()
        ' Each entry is a kind and name joined to its value by "___". Underscores in a column
        ' value become spaces, as "Three_times" reads back "Three times".
        DTO.MedicalHistory = New MedicalHistory With {
            .CurrentConditions = New List(Of String) From {"column_exercise___Three_times", "OtherProblem", "custom_7___Y", "column_smoker=1;x___Y"},
            .PastConditions = New List(Of String) From {"custom_8___Y"},
            .FamilyHistory = New List(Of String) From {"custom_9___Y"}}

        Import(DTO)

        ' smoker is null because "smoker=1;x" is not accepted as a column name.
        Assert.Equal({"Three times|null"}, Rows("select exercise, smoker from medicalhistory"))
        ' Custom ids 7, 8 and 9 take types 2, 3 and 4 from CurrentConditions, PastConditions and
        ' FamilyHistory. All three are written on case 1.
        Assert.Equal({"1|7|2|Y", "1|8|3|Y", "1|9|4|Y"}, Rows("select case_id, med_cond_id, med_history_type, value from medical_history_custom order by med_cond_id"))
    End Sub

    <Fact>
    Public Sub SocialHistoryBranches()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.MedicalHistory = New MedicalHistory With {
            .Cigarettes = "2", .CigarettesTrans = "Current Smoker", .PacksPerDay = "1", .PacksPerDayTrans = "1 pack",
            .Alcohol = "Drinker", .DrinksPerWeek = "2", .DrinksPerWeekTrans = "3-5",
            .CoffeeCaffeine = "Yes", .DrinksPerDay = "1", .DrinksPerDayTrans = "2 cups",
            .Exercise = "1", .ExcerciseTrans = "Daily", .HoursPerWeek = "1", .HoursPerWeekTrans = "5 hours"}
        Import(DTO)
        DTO.MedicalHistory = New MedicalHistory With {
            .Cigarettes = "0", .CigarettesTrans = "Never Smoker", .PacksPerDay = "1", .PacksPerDayTrans = "1 pack",
            .Alcohol = "Non-drinker", .DrinksPerWeek = "2", .DrinksPerWeekTrans = "3-5",
            .CoffeeCaffeine = "No", .DrinksPerDay = "1", .DrinksPerDayTrans = "2 cups",
            .Exercise = "0", .ExcerciseTrans = "None", .HoursPerWeek = "1", .HoursPerWeekTrans = "5 hours"}
        ' Import with PatientId 0 again adds a second patient, so the second history lands on case
        ' 2.
        Import(DTO)

        ' Row 1 stores every Trans text. In row 2 each main answer of "0", "Non-drinker" or "No"
        ' still stores its Trans text. Its follow-up columns (packs, drinks, cups, hours) are null
        ' even though values were sent.
        Assert.Equal({"1|Current Smoker|1 pack|Drinker|3-5|Yes|2 cups|Daily|5 hours", "2|Never Smoker|null|Non-drinker|null|No|null|None|null"},
                     Rows("select case_id, smoker, smoker_packs, drinker, drinker_drinks, caffeine, caffeine_cups, exercise, exercise_hours from medicalhistory order by case_id"))
    End Sub

    <Fact>
    Public Sub ComplaintsWithBodySideAndMatchedOptions()
        ' F gives Anterior, B Posterior, any other area none; an option type with no lookup row is skipped.
        Execute("insert into image_areas values (5, 'F'); insert into image_areas values (6, 'B'); insert into image_areas values (7, 'Bot');" &
                "insert into image_areas_options values (11, 5, 'Provocative')")
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Complaints = New List(Of Complaint) From {
            New Complaint With {.Id = "5", .StartedOn = "2026-12-01", .Location = "Neck", .SeverityText = "Moderate", .IntensityText = "6", .FrequencyTrans = "Constant",
                                .Provocative = New List(Of String) From {"3"}, .Pallative = New List(Of String) From {"4"}},
            New Complaint With {.Id = "6", .StartedOn = "last spring"},
            New Complaint With {.Id = "7"}}

        Import(DTO)

        ' sequence_no follows list order 1, 2, 3. "last spring" is no date, so onset is null.
        ' Areas F, B and "Bot" give Anterior, Posterior and an empty body_side. Unsent text fields
        ' read back empty, not null, and every pain_type is "Pain".
        Assert.Equal({"1|5|1|2026-12-01|Neck|Moderate|6|Constant|Anterior|Pain", "2|6|2|null|||||Posterior|Pain", "3|7|3|null||||||Pain"},
                     Rows("select complaint_id, image_areas_id, sequence_no, date(onset), location, severity, pain_level, frequency, body_side, pain_type from patient_complaints order by complaint_id"))
        ' The Provocative value 3 matches option 11, the 'Provocative' row for area 5, and is
        ' stored as option_type_id 3. Pallative 4 has no lookup row and adds nothing.
        Assert.Equal({"1|11|3"}, Rows("select complaint_id, option_id, option_type_id from patient_complaints_detail"))
    End Sub

    <Fact>
    Public Sub InsuranceSetsThePopUpTextAndSavesTheCards()
        SetScanPath()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Insurance = New PatientWebService.Insurance With {.InsuranceName = "Acme", .PolicyNumber = "A-1", .FrontImageBase64String = PngBase64, .BackImageBase64String = PngBase64}

        Import(DTO)

        ' The case's popup flag becomes Y. The contraindications text is "Insurance: " with the
        ' name, a CRLF, then "Policy #: " with the policy number.
        Assert.Equal({"Y|Insurance: Acme" & vbCrLf & "Policy #: A-1"}, Rows("select popup_contra_indications, contraindications from cases"))
        Dim oImages As List(Of String) = Rows("select image_path from patient_images order by image_id")
        ' The front card is saved before the back, as image_id order shows.
        Assert.Equal({"Insurance Card Front", "Insurance Card Back"}, Rows("select description from patient_images order by image_id"))
        ' Every saved card must load back as an image 4 pixels wide.
        Assert.All(oImages, Sub(sPath) Assert.Equal(4, Drawing.Image.FromFile(sPath).Width))
    End Sub

End Class
