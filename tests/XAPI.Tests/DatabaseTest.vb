Imports System.IO
Imports Mono.Data.Sqlite
Imports PatientWebService
Imports melralin.solutions.globals

' swglobals holds the connection strings for the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a fresh database: the SQL Server stand-in started in-process on a free loopback
''' port with src/Schema.sql, in a folder of its own that also serves as the scan path.
''' </summary>
Public MustInherit Class DatabaseTest
    Implements IDisposable

    Protected Const PngBase64 As String = "iVBORw0KGgoAAAANSUhEUgAAAAQAAAAECAIAAAAmkwkpAAAAEElEQVR4nGM4IScHRwzEcQCxYxBBO0tjggAAAABJRU5ErkJggg=="
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "xapi-" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly ScanPath As String = Path.Combine(Folder, "scan")
    Protected MessageOut As String
    Private ReadOnly DatabaseFile As String = Path.Combine(Folder, "clinic.db")
    Private ReadOnly Server As SqlServerStandIn.StandInServer

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Server = New SqlServerStandIn.StandInServer(0, DatabaseFile)
        Server.RunScript(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
        Server.Start()
        swglobals.gDBConnection1 = "Data Source=127.0.0.1," & Server.Port.ToString & ";User ID=test;Password=test;Initial Catalog=clinic;Encrypt=false;Pooling=false"
        swglobals.gDBConnection5 = swglobals.gDBConnection1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>An intake with demographics only; a test adds the sections it needs.</summary>
    Protected Shared Function Intake() As SubmitDataDTO
        Return New SubmitDataDTO With {.Demographics = New Demographics With {
            .FirstName = "Jane", .LastName = "Doe", .Gender = "Female", .DateOfBirth = "1980-05-01",
            .HomePhone = "555-0100", .MobilePhone = "555-0101", .MobileProvider = "3", .City = "Springfield"}}
    End Function

    ''' <summary>Calls CreatePatient as the web service does, expects True, and gives back the PatientId (and the CaseId in CaseId).</summary>
    Protected Function Import(ByVal DTO As SubmitDataDTO, Optional ByVal PatientId As Integer = 0, Optional ByRef CaseId As Integer = 0, Optional ByVal ImportDemographics As Boolean = False) As Integer
        Assert.True(New XAPI.CreatePatient().CreatePatient(PatientId, CaseId, DTO, MessageOut, ImportDemographics), MessageOut)
        Return PatientId
    End Function

    ''' <summary>Sets the clinic's scan path, under the test's folder.</summary>
    Protected Sub SetScanPath()
        Execute("insert into system_settings values ('" & ScanPath & "')")
    End Sub

    ''' <summary>Puts the clinic's lookup rows in, straight into the database file.</summary>
    Protected Sub Execute(ByVal Sql As String)
        Using oConnection As New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3"), oCommand As New SqliteCommand(Sql, oConnection)
            oConnection.Open()
            oCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Each row read back from the database file, its values joined by "|", null as "null".</summary>
    Protected Function Rows(ByVal Sql As String) As List(Of String)
        Dim oRows As New List(Of String)
        Using oConnection As New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3"), oCommand As New SqliteCommand(Sql, oConnection)
            oConnection.Open()
            Using oReader As SqliteDataReader = oCommand.ExecuteReader()
                Do While oReader.Read()
                    Dim aValues(oReader.FieldCount - 1) As String
                    For i As Integer = 0 To oReader.FieldCount - 1
                        aValues(i) = If(oReader.IsDBNull(i), "null", Convert.ToString(oReader.GetValue(i)))
                    Next
                    oRows.Add(String.Join("|", aValues))
                Loop
            End Using
        End Using
        Return oRows
    End Function

End Class
