Imports System.Data.SqlClient
Imports melralin.solutions
Imports melralin.solutions.globals
Imports melralin.solutions.swdbhelper

''' <summary>
''' Writes the accident section of the intake onto the patient's case row.
''' </summary>
Public Class Accident

    ''' <summary>
    ''' Returns True with "Success" in MessageOut once the case row is updated, or False with the
    ''' full exception text. An accident date that is no date is stored as null.
    ''' </summary>
    Public Function CreateAccident(ByVal PatientId As Integer, ByVal CaseId As Integer, ByRef Accident As PatientWebService.Accident, ByRef MessageOut As String) As Boolean
        Dim strSQL As String
        Dim oAccidentDt As Object = DBNull.Value

        If IsDate(Accident.AccidentDate) Then oAccidentDt = CDate(Accident.AccidentDate)

        strSQL = "update cases set accident_dt = @accident_dt, accident_type = @accident_type, auto_accident = @auto_accident, "
        strSQL = strSQL & "accident_description = @accident_description where patient_id = @patient_id and case_id = @case_id"
        Try
            dbHelper.ExecuteNonQuery(swglobals.gDBConnection5, CommandType.Text, strSQL, _
                New SqlParameter("@accident_dt", SqlDbType.DateTime) With {.Value = oAccidentDt}, _
                New SqlParameter("@accident_type", swglobals.sNullToEmpty(Accident.AccidentType)), _
                New SqlParameter("@auto_accident", swglobals.sNullToEmpty(Accident.AutoAccident)), _
                New SqlParameter("@accident_description", swglobals.sNullToEmpty(Accident.AccidentDescription)), _
                New SqlParameter("@patient_id", PatientId), _
                New SqlParameter("@case_id", CaseId))
            MessageOut = "Success"
        Catch ex As Exception
            MessageOut = ex.ToString
            Return False
        End Try

        Return True
    End Function

End Class
