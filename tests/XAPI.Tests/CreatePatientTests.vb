Imports PatientWebService

''' <summary>The patient, case and visit steps of CreatePatient, and its failure path.</summary>
Public Class CreatePatientTests
    Inherits DatabaseTest

    <Fact>
    Public Sub NewPatientGetsPatientCaseVisitAndAuditRows()
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Demographics.Gender = "Male"
        Dim nCaseId As Integer

        ' Passing PatientId 0 makes CreatePatient add a patient. The new case id comes back
        ' through the ByRef CaseId into nCaseId. Both ids are 1 only because DatabaseTest gives
        ' each test an empty database.
        Assert.Equal(1, Import(DTO, 0, nCaseId))
        Assert.Equal(1, nCaseId)

        ' Gender "Male" is expected to give the title "Mr.". The MobileProvider "3" from Intake is
        ' stored as sms_provider_id 3. date() is SQLite's, since Rows reads the database file
        ' directly.
        Assert.Equal({"1|Mr.|Jane|Doe|Male|1980-05-01|3"}, Rows("select patient_id, title, first_name, last_name, sex, date(date_of_birth), sms_provider_id from patient"))
        Assert.Equal({"1|1|Imported Case"}, Rows("select patient_id, case_id, case_description from cases"))
        Assert.Equal({"1|1|1|" & Today.ToString("yyyy-MM-dd")}, Rows("select patient_id, case_id, visit_id, date(visit_date) from visits"))
        ' The audit rows come back without an order by. Types 203 and 202 carry visit 0 and type
        ' 201 carries visit 1, so the list checks both the row order and which audit row names the
        ' visit.
        Assert.Equal({"203|1|0", "202|1|0", "201|1|1"}, Rows("select audit_type, patient_id, visit_id from audit"))
    End Sub

    <Fact>
    Public Sub ImportDemographicsUpdatesOnlyTheFieldsGiven()
        Dim nPatientId As Integer = Import(Intake())
        Dim DTO As New SubmitDataDTO With {.Demographics = New Demographics With {.City = "Shelbyville"}}

        ' ImportDemographics True with patient 1 and case 1: the patient id passes through
        ' unchanged.
        Assert.Equal(nPatientId, Import(DTO, nPatientId, 1, True))

        ' Only City was set, yet first name and phone keep their first-import values, so
        ' demographics left as Nothing do not overwrite stored columns.
        Assert.Equal({"1|Jane|Shelbyville|555-0100"}, Rows("select patient_id, first_name, city, phone_1 from patient"))
        Assert.Equal(1, Rows("select * from cases").Count)
        ' No second case is added, but the second import still adds a visit.
        Assert.Equal(2, Rows("select * from visits").Count)
    End Sub

    <Fact>
    Public Sub ExistingPatientAndCaseWithoutDemographicsOnlyAddAVisit()
        Dim nPatientId As Integer = Import(Intake())
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Demographics.FirstName = "Janet"

        ' With ImportDemographics False, the changed first name "Janet" must not reach the patient
        ' row.
        Import(DTO, nPatientId, 1, False)

        Assert.Equal({"Jane"}, Rows("select first_name from patient"))
        Assert.Equal(1, Rows("select * from cases").Count)
        Assert.Equal({"1|1|1", "1|1|2"}, Rows("select patient_id, case_id, visit_id from visits"))
    End Sub

    <Fact>
    Public Sub DemographicsRules()
        ' Female gives Ms.; a birth date that is no date, a phone over 14 characters and a mobile
        ' provider of -1 or not a number are all stored as nothing.
        Dim DTO As SubmitDataDTO = Intake()
        DTO.Demographics.DateOfBirth = "someday"
        DTO.Demographics.HomePhone = "555-0100 ext 123"
        DTO.Demographics.MobileProvider = "-1"
        Import(DTO)
        DTO = Intake()
        DTO.Demographics.MobileProvider = "Verizon"
        Import(DTO)

        ' "555-0100 ext 123" is 16 characters, and the expected phone_1 is an empty string, not
        ' null. The bad date and both provider values come back null. The second row keeps every
        ' other Intake value.
        Assert.Equal({"Ms.|null||555-0101|null", "Ms.|1980-05-01|555-0100|555-0101|null"},
                     Rows("select title, date(date_of_birth), phone_1, mobile_phone_1, sms_provider_id from patient order by patient_id"))
    End Sub

    <Fact>
    Public Sub UnreachableDatabaseReturnsFalseWithTheError()
        melralin.solutions.globals.swglobals.gDBConnection5 = "Data Source=127.0.0.1,1;User ID=test;Password=test;Encrypt=false;Pooling=false;Connect Timeout=5"

        ' This calls CreatePatient directly, since Import would assert True. The failure must come
        ' back as False with the exception text in MessageOut.
        Assert.False(New XAPI.CreatePatient().CreatePatient(0, 0, Intake(), MessageOut, False))

        Assert.Contains("SqlException", MessageOut)
    End Sub

End Class
