' Holds the column values of one case record as properties and creates a new, numbered case row
' for a patient. CreateCase builds one T-SQL batch that, inside a transaction, locks the cases
' table's highest case_id, adds one, inserts a minimal row with fixed values, commits and selects
' the new number back. The method reads that number into its ByRef CaseId, writes an audit entry,
' and reports the outcome through its Boolean result and MessageOut. CreateCase works only from
' its parameters and globals and neither reads nor sets the class's properties.
Imports System.Data.SqlClient
Imports melralin.solutions
Imports melralin.solutions.globals
Imports melralin.solutions.swdbhelper

Public Class Cases

    ''' <summary>
    ''' patient_id and case_id are the two identifiers CreateCase writes into a new row, with
    ''' case_id numbered across all patients.
    ''' </summary>
    Public Property patient_id() As Integer
    Public Property case_id() As Integer
    ''' <summary>
    ''' Nullable value types let a property hold Nothing where the matching column can be NULL,
    ''' unlike the plain Integer identifiers above.
    ''' </summary>
    Public Property visits_allowed() As Short?
    ''' <summary>
    ''' CreateCase inserts -5 into this column for every imported case.
    ''' </summary>
    Public Property case_type_id() As Integer?
    Public Property accident_dt() As Date?
    Public Property status() As String
    Public Property chief_complaint() As String
    Public Property diagnosis() As String
    Public Property prognosis() As String
    Public Property accident_description() As String
    Public Property medical_history() As String
    Public Property final_exam_notes() As String
    ''' <summary>
    ''' A new row created by CreateCase starts with row_version 1.
    ''' </summary>
    Public Property row_version() As Short?
    Public Property contraindications() As String
    Public Property job_duties() As String
    Public Property occupation() As String
    Public Property employer_name() As String
    ''' <summary>
    ''' On insert, provider_id comes from the global main provider id and office_id is fixed at 1.
    ''' </summary>
    Public Property provider_id() As Integer?
    Public Property office_id() As Integer?
    Public Property insurance_id() As Integer?
    Public Property referral_id() As Integer?
    Public Property work_activity() As String
    Public Property insur_policy_no() As String
    Public Property insur_group_no() As String
    Public Property eclipse_case_no() As Integer?
    Public Property create_dt() As Date?
    Public Property create_employee_id() As Integer?
    Public Property update_dt() As Date?
    Public Property update_employee_id() As Integer?
    Public Property insur_name() As String
    Public Property insur_claim_no() As String
    ''' <summary>
    ''' Kept as a raw byte array, so the property carries the image bytes rather than a path to
    ''' them.
    ''' </summary>
    Public Property summary_image() As Byte()
    Public Property auto_accident() As String
    Public Property ext_case_type_id() As Integer?
    Public Property accident_description_pre() As String
    Public Property accident_description_post() As String
    Public Property medical_history_pre() As String
    Public Property medical_history_post() As String
    Public Property accident_type() As String
    Public Property popup_contra_indications() As String
    ''' <summary>
    ''' Rows made by CreateCase get the text 'Imported Case' here.
    ''' </summary>
    Public Property case_description() As String
    Public Property hide_soap_opening_sentence() As String
    Public Property outcome_1() As Integer?
    Public Property outcome_1_every() As String
    Public Property outcome_2() As Integer?
    Public Property outcome_2_every() As String
    Public Property outcome_3() As Integer?
    Public Property outcome_3_every() As String
    Public Property default_exam_wf_id() As Integer?
    Public Property default_soap_wf_id() As Integer?
    Public Property start_visit_count_at() As Integer?
    Public Property kiosk_case() As String
    Public Property sign_in_only() As String
    Public Property force_outcome_1() As String
    Public Property force_outcome_2() As String
    Public Property force_outcome_3() As String
    Public Property transition_in() As String
    Public Property transition_from() As String
    Public Property transition_to() As String
    Public Property transition_out() As String
    Public Property fee_profile_id() As Integer?
    Public Property print_referred_by() As String
    Public Property insur_copay() As String
    Public Property form_group_id() As Integer?
    Public Property print_employer_in_header() As String
    Public Property ins_thru_dt() As Date?
    Public Property outcome_1_after() As Date?
    Public Property outcome_2_after() As Date?
    Public Property outcome_3_after() As Date?
    Public Property visit_count_start_dt() As Date?
    Public Property insur_rel_to_patient() As String
    Public Property insur_effective_dt() As Date?
    Public Property insur_group_name() As String
    Public Property insur_prior_auth() As String
    Public Property insur_signature_dt() As Date?
    Public Property insur_accept_assignment() As String
    Public Property insur_release_funds() As String
    ''' <summary>
    ''' Insurance slots 2 to 4 repeat the first slot's fields with a numeric suffix, so a change to
    ''' one slot's fields usually has to be made in all four.
    ''' </summary>
    Public Property insurance_id2() As Integer?
    Public Property insurance_id3() As Integer?
    Public Property insurance_id4() As Integer?
    Public Property insur_rel_to_patient2() As String
    Public Property insur_effective_dt2() As Date?
    Public Property insur_group_name2() As String
    Public Property insur_prior_auth2() As String
    Public Property insur_signature_dt2() As Date?
    Public Property insur_accept_assignment2() As String
    Public Property insur_release_funds2() As String
    Public Property insur_policy_no2() As String
    Public Property insur_group_no2() As String
    Public Property insur_claim_no2() As String
    Public Property insur_copay2() As String
    Public Property ins_thru_dt2() As Date?
    Public Property insur_rel_to_patient3() As String
    Public Property insur_effective_dt3() As Date?
    Public Property insur_group_name3() As String
    Public Property insur_prior_auth3() As String
    Public Property insur_signature_dt3() As Date?
    Public Property insur_accept_assignment3() As String
    Public Property insur_release_funds3() As String
    Public Property insur_policy_no3() As String
    Public Property insur_group_no3() As String
    Public Property insur_claim_no3() As String
    Public Property insur_copay3() As String
    Public Property ins_thru_dt3() As Date?
    Public Property insur_rel_to_patient4() As String
    Public Property insur_effective_dt4() As Date?
    Public Property insur_group_name4() As String
    Public Property insur_prior_auth4() As String
    Public Property insur_signature_dt4() As Date?
    Public Property insur_accept_assignment4() As String
    Public Property insur_release_funds4() As String
    Public Property insur_policy_no4() As String
    Public Property insur_group_no4() As String
    Public Property insur_claim_no4() As String
    Public Property insur_copay4() As String
    Public Property ins_thru_dt4() As Date?
    Public Property insured_id() As Integer?
    Public Property insured_type() As String
    Public Property insured_id2() As Integer?
    Public Property insured_type2() As String
    Public Property insured_id3() As Integer?
    Public Property insured_type3() As String
    Public Property insured_id4() As Integer?
    Public Property insured_type4() As String
    Public Property auto_place() As String
    Public Property auto_place2() As String
    Public Property auto_place3() As String
    Public Property auto_place4() As String
    Public Property pay_type() As String
    Public Property deductible() As Decimal?
    Public Property coverage_percent() As Decimal?
    Public Property pay_type2() As String
    Public Property deductible2() As Decimal?
    Public Property coverage_percent2() As Decimal?
    Public Property pay_type3() As String
    Public Property deductible3() As Decimal?
    Public Property coverage_percent3() As Decimal?
    Public Property pay_type4() As String
    Public Property deductible4() As Decimal?
    Public Property coverage_percent4() As Decimal?
    Public Property outcome_1_every_days() As Integer?
    Public Property outcome_2_every_days() As Integer?
    Public Property outcome_3_every_days() As Integer?
    Public Property referred_by_on_claim() As String
    Public Property lawyer_id() As Integer?
    Public Property adjuster_info() As String
    Public Property medicare_ins_type_code2() As String
    Public Property medicare_ins_type_code3() As String
    Public Property suspend_billing() As String
    Public Property suspended_dt() As Date?
    Public Property ins1_verification_status() As String
    Public Property ins2_verification_status() As String
    Public Property ins3_verification_status() As String
    Public Property deductible_start_dt() As Date?
    Public Property guarantor_id() As Integer?
    Public Property guarantor_type() As String


    ''' <summary>
    ''' Returns True only when no exception escapes; on success CaseId holds the new number and
    ''' MessageOut is "Success", on failure MessageOut holds the exception text and CaseId is not
    ''' assigned by this call.
    ''' </summary>
    Public Function CreateCase(ByVal PatientId As Integer, ByRef CaseId As Integer, ByRef MessageOut As String) As Boolean
        Dim strSQL As String
        Dim rdr As SqlDataReader = Nothing
        ' All statements go to the server as one command text, so the transaction opened here
        ' spans the lookup, the insert and the commit.
        strSQL = "declare @nCaseId int, @nProviderId int begin tran "
        ' The global provider id is spliced into the SQL as text rather than passed as a
        ' parameter.
        strSQL = strSQL & "select @nproviderId = " & swglobals.gMainProviderId.ToString
        ' Case numbers count across the whole cases table, not per patient.
        ' The lock is held until commit, so a second import waits here rather than taking the same number.
        strSQL = strSQL & " select @nCaseId = max(case_id) from cases with (updlock, holdlock) "
        ' With no rows in cases, max returns NULL, so the counter starts from 0 and the first case
        ' ever created gets number 1.
        strSQL = strSQL & "if @nCaseId is null select @nCaseId = 0 "
        ' For example, if the highest existing case_id is 41, the new case becomes 42 whichever
        ' patient owns case 41.
        strSQL = strSQL & "select @nCaseId = @nCaseId + 1 "
        ' Only these eight columns are given values; every other column of the new row is left to
        ' the table's defaults or NULL.
        strSQL = strSQL & " insert into cases(patient_id, case_id, case_type_id, row_version, provider_id, office_id,create_dt, case_description) values ("
        ' PatientId is an Integer, so its string form is only digits; the creation date is
        ' computed by dbo.offsetdate on the server from the global time offset.
        strSQL = strSQL & PatientId.ToString & ",@nCaseId, -5, 1,@nProviderId,1,dbo.offsetdate(" & swglobals.gTimeOffset.ToString & "), 'Imported Case')"
        ' The batch hands back the number it inserted, whatever other clients insert meanwhile.
        strSQL = strSQL & " commit tran select @nCaseId cmax"
        Try
            ' The batch runs on the gDBConnection5 connection; any SQL error surfaces as an
            ' exception and goes to the Catch.
            rdr = dbHelper.ExecuteReader(globals.swglobals.gDBConnection5, CommandType.Text, strSQL)
            ' The result of Read is not checked: the batch's last select always yields one row.
            rdr.Read()
            ' The value is read by its column alias cmax and passed through intNullToEmpty before
            ' it reaches the caller's variable.
            CaseId = swglobals.intNullToEmpty(rdr.Item("cmax"))
            ' The reader is closed before the audit call, so that call runs with no open result
            ' set from this method.
            rdr.Close()
            ' This runs after the insert has committed; if it throws, the method still returns
            ' False even though the new case row already exists.
            globals.swglobals.AuditInsert(202, PatientId, 0, 0, "Create case from external source", "", "cases", "case_id", "C")
            MessageOut = "Success"
        Catch ex As Exception
            ' ex.ToString gives the exception type, message and stack trace, not only the message.
            MessageOut = ex.ToString
            Return False
        End Try

        Return True
    End Function

End Class
