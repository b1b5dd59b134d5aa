Imports System.Configuration
Imports System.Xml.Serialization
Imports melralin.solutions.globals

''' <summary>
''' Plays the web service's part: reads an intake file (a SubmitDataDTO as XML) and hands it to
''' CreatePatient. Arguments: INTAKE-FILE [PatientId] [CaseId] [ImportDemographics].
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 when no intake file is given, 0 when CreatePatient returns True and 1 when it
    ''' returns False. An unreadable file or malformed XML throws instead.
    ''' </summary>
    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 1 Then
            Console.WriteLine("usage: XAPI.Example.exe INTAKE-FILE [PatientId] [CaseId] [ImportDemographics]")
            Return 2
        End If

        Dim DTO As PatientWebService.SubmitDataDTO
        Using oReader As New IO.StreamReader(Args(0))
            DTO = CType(New XmlSerializer(GetType(PatientWebService.SubmitDataDTO)).Deserialize(oReader), PatientWebService.SubmitDataDTO)
        End Using
        ' Missing arguments fall back to 0 and False. CInt and CBool throw on text they cannot
        ' convert, so a bad argument ends in an exception rather than the usage message.
        Dim nPatientId As Integer = If(Args.Length > 1, CInt(Args(1)), 0)
        Dim nCaseId As Integer = If(Args.Length > 2, CInt(Args(2)), 0)
        Dim bImportDemographics As Boolean = Args.Length > 3 AndAlso CBool(Args(3))
        Dim MessageOut As String = ""

        ' Both connection globals get the Clinic connection string, since writers such as
        ' Accident.CreateAccident use gDBConnection5.
        swglobals.gDBConnection1 = ConfigurationManager.ConnectionStrings("Clinic").ConnectionString
        swglobals.gDBConnection5 = swglobals.gDBConnection1

        Dim bOk As Boolean = New XAPI.CreatePatient().CreatePatient(nPatientId, nCaseId, DTO, MessageOut, bImportDemographics)
        Console.WriteLine("Result: " & bOk.ToString)
        Console.WriteLine("PatientId: " & nPatientId.ToString)
        Console.WriteLine("MessageOut: " & MessageOut)
        Return If(bOk, 0, 1)
    End Function

End Module
