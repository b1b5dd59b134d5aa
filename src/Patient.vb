Imports System.Data.SqlClient
Imports PatientWebService
Imports melralin.solutions
Imports melralin.solutions.globals

''' <summary>
''' Holds the columns of one patient row as properties. CreatePatient reads title, phone_2, ssn and
''' marital_status from this object and sets title, phone_1 and mobile_phone_1 on it. Every other
''' value it writes comes from the Demographics argument.
''' </summary>
Public Class Patient

    ''' <summary>
    ''' CreatePatient does not read or set this property. The patient id travels through its ByRef
    ''' PatientId argument instead.
    ''' </summary>
    Property patient_id As Integer
    Property title As String
	Property first_name As String
	Property last_name As String
	Property middle_initial As String
	Property address_1 As String
	Property address_2 As String
	Property city As String
	Property state As String
	Property zip As String
	Property phone_1 As String
	Property phone_2 As String
	Property ext_1 As String
	Property ext_2 As String
	Property date_of_birth As Nullable(Of Date)
	Property ssn As String
	Property sex As String
	Property email_address As String
	Property pref_lang As Nullable(Of Short)
	Property external_case As String
	Property marital_status As String
	Property drinker As String
	Property smoker As String
	Property race As String
	''' <summary>
	''' New rows inserted by CreatePatient start with row_version 1. The update path leaves the
	''' column untouched.
	''' </summary>
	Property row_version As Nullable(Of Short)
	Property drinker_drinks As String
	Property smoker_packs As String
	Property caffeine As String
	Property caffeine_cups As String
	Property exercise As String
	Property eclipse_patient_id As Nullable(Of Integer)
	Property license_no As String
	Property referral As String
	Property fax1 As String
	Property fax2 As String
	Property create_dt As Nullable(Of DateTime)
	Property create_employee_id As Nullable(Of Integer)
	Property update_dt As Nullable(Of DateTime)
	Property update_employee_id As Nullable(Of Integer)
	Property exercise_hours As String
	Property external_patient_id As String
	Property status As String
	Property scenario_patient As String
	Property scanned_id As String
	Property pin As String
	Property nick_name As String
	Property external_patient_no As String
	Property credentials As String
	Property ethnicity_id As Nullable(Of Integer)
	Property language_id As Nullable(Of Integer)
	Property contact_pref As String
	Property rcopia_id As String
	Property last_med_update As Nullable(Of DateTime)
	Property last_allergy_update As Nullable(Of DateTime)
	Property secret_question As String
	Property secret_answer As String
	Property last_rx_update As Nullable(Of DateTime)
	Property alert_on_checkout As String
	Property alert_on_appointment_booked As String
	Property alert_on_checkin As String
	Property mobile_phone_1 As String
	Property sms_gateway As String
	''' <summary>
	''' CreatePatient fills the sms_provider_id column from Demographics.MobileProvider, not from
	''' this property.
	''' </summary>
	Property sms_provider_id As Nullable(Of Integer)
	Property reminder_pref As String
	Property protect_info As String
	Property kin_first_name As String
	Property kin_last_name As String
	Property kin_address As String
	Property kin_country As String
	Property kin_local_number As String
	Property kin_state As String
	Property kin_city As String
	Property kin_zip_code As String
	Property kin_relationship As String
	Property mother_maiden_name As String
	Property kin_area_code As String
	Property mother_given_name As String
	Property suffix As String
	Property direct_email As String
	Property rep_email_address As String
	Property county_code As String
	Property formulary As String
	Property company_name As String
	Property general_note As String
	Property tax_ein_no As String
	Property npi As String
	Property contact_type As String
	Property upin As String
	Property taxonomy_code As String
	Property commercial_no As String
	Property industrial_acc_no As String
	Property location_no As String
	Property clia_no As String
	Property source_id As Nullable(Of Integer)

    ''' <summary>
    ''' A PatientId of zero or less inserts a new row and hands the new id back through PatientId.
    ''' Any positive id updates that row instead. MessageOut receives "Success" or the exception
    ''' text. False is returned only when a database or audit call throws.
    ''' </summary>
    Function CreatePatient(ByRef PatientId As Integer, ByRef Demographics As PatientWebService.Demographics, ByRef MessageOut As String) As Boolean

        Dim strSql As String
        Dim rdr As SqlDataReader
        Dim strDob As String
        Dim strMobileProviderId As String
        Dim nProviderId As Integer
        Dim strUpdatePatientSql As String = ""
        ' Writing the trimmed value back changes the caller's Demographics object. Both the title
        ' check and both SQL statements see the trimmed gender.
        Demographics.Gender = Demographics.Gender.Trim

        ' Title is defaulted only when empty, and the comparison is exact and case-sensitive, so
        ' "male" leaves it empty. An empty title is inserted as '' but skipped by the update.
        If title = "" Then
            If Demographics.Gender = "Male" Then
                title = "Mr."
            ElseIf Demographics.Gender = "Female" Then
                title = "Ms."
            End If
        End If
        ' A non-date becomes the bare word null for the SQL text. A date such as "1980-05-17" is
        ' wrapped in quotes as '1980-05-17' and embedded as given.
        If Not IsDate(Demographics.DateOfBirth) Then
            strDob = "null"
        Else
            strDob = "'" & Demographics.DateOfBirth & "'"
        End If
        ' make sure the phone and mobile phone are not too long
        phone_1 = Demographics.HomePhone
        ' A number longer than 14 characters is dropped to "". The insert then stores '' and the
        ' update leaves the column as it was.
        If Demographics.HomePhone.Length > 14 Then phone_1 = ""
        mobile_phone_1 = Demographics.MobilePhone
        If Demographics.MobilePhone.Length > 14 Then mobile_phone_1 = ""

        ' "" and "-1" mean no provider, and any non-integer also falls back to null. For example,
        ' "12" is embedded as 12 while "abc" becomes null.
        If Demographics.MobileProvider <> "" And Demographics.MobileProvider <> "-1" Then
            strMobileProviderId = Demographics.MobileProvider
            If Not Integer.TryParse(strMobileProviderId, nProviderId) Then strMobileProviderId = "null"
        Else
            strMobileProviderId = "null"
        End If

        ' Insert path. The whole id allocation, insert and id return run as one SQL batch.
        If PatientId <= 0 Then
            strSql = "declare @nPatientId int begin tran "
            ' updlock with holdlock keeps the max lookup locked until commit. Two concurrent
            ' callers therefore cannot compute the same next id.
            strSql &= "select @nPatientId = max(patient_id) from patient with (updlock, holdlock) "
            ' An empty table yields a null max, so the first patient gets id 1.
            strSql &= "if @nPatientId is null select @nPatientId = 0 "
            strSql &= "select @nPatientId = @nPatientId + 1 "
            strSql &= " insert into patient(patient_id,title,first_name,last_name,middle_initial, address_1, address_2,city,state,"
            strSql &= "zip,phone_1,phone_2,mobile_phone_1,date_of_birth,ssn,marital_status,sex,email_address, row_version, sms_provider_id,create_dt) "
            strSql &= " values (@nPatientId,"
            strSql &= "'" & Replace(title, "'", "''") & "',"
            strSql &= "'" & swglobals.FixQuotesForSql(Demographics.FirstName.Trim) & "',"
            strSql &= "'" & swglobals.FixQuotesForSql(Demographics.LastName.Trim) & "',"
            strSql &= "'" & swglobals.FixQuotesForSql(Demographics.MiddleName) & "',"
            strSql &= "'" & swglobals.FixQuotesForSql(Demographics.Address1) & "',"
            strSql &= "'" & swglobals.FixQuotesForSql(Demographics.Address2) & "',"
            strSql &= "'" & swglobals.FixQuotesForSql(Demographics.City) & "',"
            strSql &= "'" & Replace(Demographics.State, "'", "''") & "',"
            strSql &= "'" & Replace(Demographics.Zip, "'", "''") & "',"
            strSql &= "'" & Replace(phone_1, "'", "''") & "',"
            strSql &= "'" & Replace(phone_2, "'", "''") & "',"
            strSql &= "'" & Replace(mobile_phone_1, "'", "''") & "',"
            strSql &= strDob & ","
            strSql &= "'" & Replace(ssn, "'", "''") & "',"
            strSql &= "'" & Replace(marital_status, "'", "''") & "',"
            strSql &= "'" & Replace(Demographics.Gender, "'", "''") & "',"
            strSql &= "'" & Replace(Demographics.Email, "'", "''") & "',"
            ' row_version starts at 1. create_dt comes from dbo.offsetdate using the global time
            ' offset.
            strSql &= "1,"
            strSql &= strMobileProviderId
            strSql &= ",dbo.offsetdate(" & swglobals.gTimeOffset.ToString & "))  "
            ' get the new patient ID from the batch that inserted it
            strSql &= "commit tran select @nPatientId pmax"
            Try
                rdr = swdbhelper.dbHelper.ExecuteReader(swglobals.gDBConnection5, CommandType.Text, strSql)
                rdr.Read()
                ' The new id overwrites the caller's PatientId before the audit runs. If the audit
                ' throws, the row is already committed and PatientId holds its id even though
                ' False is returned.
                PatientId = swglobals.intNullToEmpty(rdr("pmax"))
                rdr.Close()
                ' Audit code 203 is shared with the update path. Only the description text tells a
                ' create from an update.
                swglobals.AuditInsert(203, PatientId, 0, 0, "Create patient from external source", "", "patient", "patient_id", "C")
                MessageOut = "Success"
            Catch ex As Exception
                MessageOut = ex.ToString
                Return False
            End Try

        Else
            ' update the patient if we have an id 
            If title <> "" Then strUpdatePatientSql += " title = '" & Replace(title, "'", "''") & "',"
            ' Update path. A "col = value," fragment is appended only for non-blank inputs, so
            ' blank inputs never overwrite stored values and a field cannot be cleared here.
            ' Blankness is tested on the trimmed value, but middle name, address, city, state and
            ' zip are written untrimmed.
            If Demographics.FirstName.Trim <> "" Then strUpdatePatientSql += " first_name = '" & swglobals.FixQuotesForSql(Demographics.FirstName.Trim) & "',"
            If Demographics.LastName.Trim <> "" Then strUpdatePatientSql += " last_name = '" & swglobals.FixQuotesForSql(Demographics.LastName.Trim) & "',"
            If Demographics.MiddleName.Trim <> "" Then strUpdatePatientSql += " middle_initial = '" & swglobals.FixQuotesForSql(Demographics.MiddleName) & "',"
            If Demographics.Address1.Trim <> "" Then strUpdatePatientSql += " address_1 = '" & swglobals.FixQuotesForSql(Demographics.Address1) & "',"
            If Demographics.Address2.Trim <> "" Then strUpdatePatientSql += " address_2 = '" & swglobals.FixQuotesForSql(Demographics.Address2) & "',"
            If Demographics.City.Trim <> "" Then strUpdatePatientSql += " city = '" & swglobals.FixQuotesForSql(Demographics.City) & "',"
            If Demographics.State.Trim <> "" Then strUpdatePatientSql += " state = '" & Replace(Demographics.State, "'", "''") & "',"
            If Demographics.Zip.Trim <> "" Then strUpdatePatientSql += " zip = '" & Replace(Demographics.Zip, "'", "''") & "',"
            ' phone_1 and mobile_phone_1 already hold the length-checked values, so an over-long
            ' number is skipped here.
            If phone_1 <> "" Then strUpdatePatientSql += " phone_1 = '" & Replace(phone_1, "'", "''") & "',"
            If mobile_phone_1 <> "" Then strUpdatePatientSql += " mobile_phone_1 = '" & Replace(mobile_phone_1, "'", "''") & "',"
            ' "null" is the marker set above for a missing or invalid date, so the stored birth
            ' date is kept.
            If strDob <> "null" Then strUpdatePatientSql += " date_of_birth = " & strDob & ","
            If Demographics.Gender <> "" Then strUpdatePatientSql += " sex = '" & Replace(Demographics.Gender, "'", "''") & "',"
            If Demographics.Email <> "" Then strUpdatePatientSql += " email_address = '" & Replace(Demographics.Email, "'", "''") & "',"
            If strMobileProviderId <> "null" Then strUpdatePatientSql += " sms_provider_id = " & strMobileProviderId & ","
            ' When every input is blank, no statement and no audit run. MessageOut is left as
            ' passed in and the method still returns True.
            If strUpdatePatientSql <> "" Then
                ' Removes the trailing comma of the last fragment. For example, " city = 'X', zip
                ' = '1'," becomes " city = 'X', zip = '1'".
                strUpdatePatientSql = strUpdatePatientSql.Substring(0, strUpdatePatientSql.Length - 1)
                strSql = "update patient set " & strUpdatePatientSql & " where patient_id = " & PatientId.ToString
                Try
                    swdbhelper.dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, strSql)
                    swglobals.AuditInsert(203, PatientId, 0, 0, "Update patient from external source", "", "patient", "patient_id", "C")
                    MessageOut = "Success"
                Catch ex As Exception
                    MessageOut = ex.ToString
                    Return False
                End Try
            End If
        End If
        ' Reached after a successful insert or update, or when the update had nothing to change.
        Return True
    End Function

End Class
