' Imports an external patient submission into the database in a fixed order: the patient row, then
' a case, then a new visit, then each optional section of the submission. The ids from the early
' steps are carried into the later ones, and the encounter sections are keyed by the visit created
' in the same call. Each section goes to its own helper object. The first helper that reports
' failure ends the run with False and leaves its text in MessageOut. The ids are written back to
' the caller only after every present section has succeeded.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing

Public Class CreatePatient

    ''' <summary>
    ''' Working ids for the current call. The patient and case ids start from the caller's values
    ''' and are passed to the table helpers, while the visit id is assigned only by CreateVisit.
    ''' </summary>
    Private _PatientId As Integer
    Private _CaseId As Integer
    Private _VisitId As Integer

#Region "DEFINE OBJECTS IN XAPI CLASS"
    ' General tables
    Private Patient As New Patient
    ''' <summary>
    ''' Each helper object is created with this instance and reused by every CreatePatient call made
    ''' on it.
    ''' </summary>
    Private Cases As New Cases
    ' Incident tables
    Private Accident As New Accident
    Private Medications As New Medications
    Private MedicalSocialHistory As New MedicalSocialHistory
    Private PatientComplaints As New PatientComplaints
    Private Insurance As New Insurance
    ' Encounter tables
    Private Oswestry As New Oswestry
    Private NeckDisability As New NeckDisability
    Private PainDisability As New PainDisability
    Private RolandMorris As New RolandMorris
    Private InsertComplaintsImage As New InsertComplaintsImage
    Private Functionals As New FunctionalLimits
    Private CustomQuestions As New CustomQs
#End Region

#Region "MAIN ROUTINE CALLED BY WEBSERVICE - CreatePatientXml"
    ''' <summary>
    ''' Sections run in a set order, and each one is skipped when its part of the DTO is Nothing, so
    ''' a submission may carry any subset of them. Earlier writes are not undone here when a later
    ''' step fails. PatientId and CaseId keep their input values on failure because they are
    ''' assigned only at the end. A visit row is created on every call that gets past the case step,
    ''' even when an existing case is reused.
    ''' </summary>
    Public Function CreatePatient(ByRef PatientId As Integer, _
                                  ByRef CaseId As Integer, _
                                  ByRef DTO As PatientWebService.SubmitDataDTO, _
                                  ByRef MessageOut As String, _
                                  ByVal ImportDemographics As Boolean _
                                  ) As Boolean

        ' Reused for each section's result; only the latest value is checked.
        Dim bOk As Boolean

        'set all datatypes with datasets --> string.empty unless modality is selected
        DTO.SetValuesEmpty(DTO.Demographics)

        _PatientId = PatientId      ' IF LoadDemographics is set we will call CreatePateint with the PatientId to update, otherwise 0 to create new.
        _CaseId = CaseId
        '#############################################################################################
        ' Patient (demographics) table
        '#############################################################################################

        If PatientId <= 0 Or ImportDemographics = True Then
            ' Runs for a new patient (id 0 or less) or when the caller asks to overwrite the
            ' demographics of an existing one. With PatientId 25 and ImportDemographics False,
            ' this step is skipped and 25 is used as is.
            bOk = Patient.CreatePatient(_PatientId, DTO.Demographics, MessageOut)
            If bOk = False Then
                Return False
            End If
        End If

        '#############################################################################################
        '  case
        '#############################################################################################
        If CaseId <= 0 Then
            ' A case is opened only when none is supplied: CaseId 0 creates one, while CaseId 12
            ' is used unchanged for every later step.
            bOk = Cases.CreateCase(_PatientId, _CaseId, MessageOut)
            If bOk = False Then
                Return False
            End If
        End If

        ' Need to also insert a visit so cases header form will 
        ' allow the update complaint, accident, etc. and we don't orphan the data.
        _VisitId = CreateVisit(_PatientId, _CaseId)

        '#############################################################################################
        '  accident
        '#############################################################################################
        If Not DTO.Accident Is Nothing Then

            ' Accident, medications and medical history are keyed by patient and case only, not by
            ' the visit.
            bOk = Accident.CreateAccident(_PatientId, _CaseId, DTO.Accident, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If

        '#############################################################################################
        '  medications
        '#############################################################################################
        If Not DTO.Medications Is Nothing Then

            bOk = Medications.CreateMedications(_PatientId, _CaseId, DTO.Medications, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If
        '#############################################################################################
        '  medical social history
        '#############################################################################################
        If Not DTO.MedicalHistory Is Nothing Then

            bOk = MedicalSocialHistory.CreateMedicalSocialHistory(_PatientId, _CaseId, DTO.MedicalHistory, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If

        '#############################################################################################
        '  patient complaints
        '#############################################################################################
        If Not DTO.Complaints Is Nothing Then

            ' Complaints receive the whole DTO rather than only its Complaints part, plus the new
            ' visit id.
            bOk = PatientComplaints.CreateComplaints(_PatientId, _CaseId, _VisitId, DTO, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If


        '#############################################################################################
        '  insurance
        '#############################################################################################
        If Not DTO.Insurance Is Nothing Then

            bOk = Insurance.CreateInsurance(_PatientId, _CaseId, DTO.Insurance, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If


        '###########################################################################
        'Oswestry
        '###########################################################################

        If Not DTO.Oswestry Is Nothing Then


            ' Oswestry, neck disability, pain disability and functional limits are recorded
            ' against the visit made above, so each call adds a fresh set under a new visit.
            bOk = Oswestry.CreateOswestry(_PatientId, _CaseId, _VisitId, DTO.Oswestry, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If


        '###########################################################################
        'Neck Disability
        '###########################################################################
        If Not DTO.NeckDisability Is Nothing Then

            bOk = NeckDisability.CreateNeckDisability(_PatientId, _CaseId, _VisitId, DTO.NeckDisability, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If

        '###########################################################################
        'Pain Disability 
        '###########################################################################

        If Not DTO.PainDisability Is Nothing Then

            bOk = PainDisability.CreatePainDisability(_PatientId, _CaseId, _VisitId, DTO.PainDisability, MessageOut)
            If bOk = False Then
                Return False
            End If

        End If


        '#############################################################################################
        '  Body Image
        '#############################################################################################
        If Not DTO.BodyImageBase64String Is Nothing Then
            If DTO.BodyImageBase64String <> "" Then
                ' The body image is keyed by patient alone, and an empty string is treated like a
                ' missing image and skipped.
                bOk = InsertComplaintsImage.CreateComplaintsImage(_PatientId, DTO.BodyImageBase64String, MessageOut)
                If bOk = False Then
                    Return False
                End If
            End If
        End If


        '#############################################################################################
        '    Functional Limits
        '#############################################################################################
        If Not DTO.FunctionalLimitations Is Nothing Then
            bOk = Functionals.CreateFunctionalLimits(_PatientId, _CaseId, _VisitId, DTO.FunctionalLimitations, MessageOut)
            If bOk = False Then
                Return False
            End If
        End If


        '#############################################################################################
        '    Custom Questions
        '#############################################################################################
        If Not DTO.CustomQuestions Is Nothing Then
            ' Custom answers are keyed by patient only.
            bOk = CustomQuestions.CreateQuestions(_PatientId, DTO.CustomQuestions, MessageOut)
            If bOk = False Then
                Return False
            End If
        End If

        ' Both ids go back to the caller, the new ones where a patient or case was created above.
        PatientId = _PatientId
        CaseId = _CaseId

        ' Reached only when every section present in the DTO reported success.
        Return True

    End Function
#End Region


    ''' <summary>
    ''' Inserts a visit for the patient and case and returns its new id, which CreatePatient passes
    ''' to the encounter sections.
    ''' </summary>
    Private Function CreateVisit(ByVal PatientId As Integer, _
                                 ByVal CaseId As Integer _
                                 ) As Integer

        Dim nVisitId As Integer
        Dim sSql As String
        Dim sToday As String

        ' The id comes from the shared key generator for visits.visit_id, not from the database
        ' insert.
        nVisitId = melralin.solutions.globals.swglobals.GetKey("visits", "visit_id")
        ' Format "u" starts with the date as yyyy-MM-dd, so the first ten characters give the date
        ' with no time part.
        sToday = Today.ToString("u").Substring(0, 10)

        ' Visit type 1 and row version 1 are fixed. create_dt is computed in the database by
        ' dbo.offsetdate using the global time offset.
        sSql = "insert into visits (patient_id,	case_id, visit_id, visit_date, visit_type_id, row_version, create_dt) values (" _
          & PatientId.ToString & "," _
          & CaseId.ToString & "," _
          & nVisitId.ToString & ",'" _
          & sToday & "', 1, 1, dbo.offsetdate(" _
          & melralin.solutions.globals.swglobals.gTimeOffset.ToString & "))"

        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, sSql)

        ' An audit row with code 201 and action "C" records the visit under the same patient, case
        ' and visit ids.
        melralin.solutions.globals.swglobals.AuditInsert(201, _
                                      PatientId, _
                                      CaseId, _
                                      nVisitId, _
                                      "Create Visit - external source", _
                                      Today.ToShortDateString, _
                                      "visits", _
                                      "", _
                                      "C")

        Return nVisitId

    End Function

End Class
