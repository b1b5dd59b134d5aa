Imports System.Data.SqlClient
Imports melralin.solutions

''' <summary>
''' Adds medications to a patient's list by catalog id, copying each name from the medications table
''' into patient_medications.
''' </summary>
Public Class Medications
    ''' <summary>
    ''' The ten fixed slots are read first, then the MedicationIDs list. Each non-empty value is
    ''' handed to InsertMedication as an id, so a medication given twice is added twice. Each path
    ''' that finishes returns True.
    ''' </summary>
    Public Function CreateMedications(ByVal PatientId As Integer, ByVal CaseId As Integer, ByRef Medications As PatientWebService.Medications, ByRef MessageOut As String) As Boolean

        Dim sMedId As String

        If Not Medications.Medication1 = Nothing Then
            If Medications.Medication1 <> "" Then
                InsertMedication(PatientId, Medications.Medication1)
            End If
        End If

        If Not Medications.Medication2 = Nothing Then
            If Medications.Medication2 <> "" Then
                InsertMedication(PatientId, Medications.Medication2)
            End If
        End If

        If Not Medications.Medication3 = Nothing Then
            If Medications.Medication3 <> "" Then
                InsertMedication(PatientId, Medications.Medication3)
            End If
        End If

        If Not Medications.Medication4 = Nothing Then
            If Medications.Medication4 <> "" Then
                InsertMedication(PatientId, Medications.Medication4)
            End If
        End If

        If Not Medications.Medication5 = Nothing Then
            If Medications.Medication5 <> "" Then
                InsertMedication(PatientId, Medications.Medication5)
            End If
        End If

        If Not Medications.Medication6 = Nothing Then
            If Medications.Medication6 <> "" Then
                InsertMedication(PatientId, Medications.Medication6)
            End If
        End If

        If Not Medications.Medication7 = Nothing Then
            If Medications.Medication7 <> "" Then
                InsertMedication(PatientId, Medications.Medication7)
            End If
        End If

        If Not Medications.Medication8 = Nothing Then
            If Medications.Medication8 <> "" Then
                InsertMedication(PatientId, Medications.Medication8)
            End If
        End If

        If Not Medications.Medication9 = Nothing Then
            If Medications.Medication9 <> "" Then
                InsertMedication(PatientId, Medications.Medication9)
            End If
        End If

        If Not Medications.Medication10 = Nothing Then
            If Medications.Medication10 <> "" Then
                InsertMedication(PatientId, Medications.Medication10)
            End If
        End If

        If Not Medications.MedicationIDs Is Nothing Then
            ' Every list entry reaches InsertMedication, which drops "-1" and any text that is not
            ' an integer, such as "null".
            For Each sMedId In Medications.MedicationIDs
                If sMedId <> "-1" Or sMedId <> "null" Then
                    InsertMedication(PatientId, sMedId)
                End If
            Next
        End If

        Return True
    End Function

    Private Sub InsertMedication(ByVal PatientId As Integer, ByVal MedicationId As String)

        Dim sSql As String
        Dim nMedicationId As Integer

        If MedicationId = "-1" Then Exit Sub
        ' TryParse returns False for null, empty or non-numeric text, so the id is an integer
        ' before it goes into the SQL.
        If Not Integer.TryParse(MedicationId, nMedicationId) Then Exit Sub

        sSql = "declare @sMedication varchar(100), @nId int "
        sSql = sSql & " select @sMedication = medication from medications where medications_id = " & nMedicationId.ToString
        sSql = sSql & " if @sMedication is not null "
        sSql = sSql & " begin "
        ' The update and hold locks keep the max read until commit, so concurrent inserts cannot
        ' take the same number. The new medications_id is the table-wide maximum plus one (41
        ' gives 42, and an empty table gives 1), so it numbers rows rather than holding the
        ' catalog id.
        sSql = sSql & " begin tran select @nId = max(medications_id) from patient_medications with (updlock, holdlock) "
        sSql = sSql & " if @nId is null select @nId = 1 else select @nId = @nId + 1"
        sSql = sSql & " insert into patient_medications (patient_id, medications_id, medication, status,create_dt) values ( "
        ' Each row starts as 'Active' and is stamped with the server's getdate().
        sSql = sSql & PatientId.ToString & ", @nId, @sMedication, 'Active',getdate()) "
        sSql = sSql & " commit tran end "
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)
    End Sub


End Class
