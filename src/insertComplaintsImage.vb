' Stores a base64-encoded body image for a patient. The scan folder is read from system_settings,
' the decoded image is saved to a timestamped file in a per-patient subfolder, and a
' patient_images row points at that file. Nothing is written when no scan path is set or the
' string is empty.
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing
Public Class InsertComplaintsImage


    Public Function CreateComplaintsImage(ByVal PatientId As Integer, _
                                          ByVal BodyImageBase64String As String, _
                                          ByRef MessageOut As String) As Boolean

        Dim sPath As String = ""
        Dim sSql As String = "select scan_path from system_settings"
        Dim drSettings As SqlDataReader = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)
        ' Only the first settings row is read. A null scan_path becomes empty, which skips the
        ' whole save.
        If drSettings.Read Then sPath = melralin.solutions.globals.swglobals.sNullToEmpty(drSettings("scan_path"))
        drSettings.Close()
        Dim bodyImage As System.Drawing.Image
        Dim imageFile As String

        Try
            'CONVERT TO IMAGE AND WRITE TO DISK
            'Build File name
            If sPath <> "" Then
                If Not BodyImageBase64String = "" Then
                    bodyImage = Base64ToImage(BodyImageBase64String)
                    ' The path takes the form <scan_path>\<PatientId>\ComplaintsImage_<time>.jpg
                    ' on a 12-hour clock with AM/PM, so names differ only to the second.
                    imageFile = CreateDirectory(sPath, PatientId.ToString) + "ComplaintsImage_" + Format(Now, "yyyy_MM_dd_hh_mm_ss_tt") + ".jpg"
                    bodyImage.Save(imageFile)
                    bodyImage.Dispose()
                    'WRITE TO DB
                    SaveImageToDB(PatientId, imageFile, "Compalaints Image")
                End If
            End If

        Catch ex As Exception
            ' Errors from decoding, saving or inserting land here. The method still returns True
            ' afterwards, so CreatePatient carries on and only MessageOut shows the error.
            MessageOut = ex.ToString

        End Try

        Return True

    End Function

    Public Function Base64ToImage(ByVal base64String As String) As System.Drawing.Image

        Dim imageBytes As Byte()
        Dim ms As MemoryStream

        ' Text that is not valid base64 throws FormatException, which CreateComplaintsImage
        ' catches.
        imageBytes = Convert.FromBase64String(base64String)
        ms = New MemoryStream(imageBytes, 0, imageBytes.Length)
        ms.Write(imageBytes, 0, imageBytes.Length)

        Return Image.FromStream(ms, True)

    End Function

    Private Function CreateDirectory(ByVal Path As String, ByVal DirectoryToCreate As String) As String

        Dim s As String = Path & "\" & DirectoryToCreate & "\"
        ' Directory.CreateDirectory also builds missing parent folders and does nothing when the
        ' folder already exists.
        Directory.CreateDirectory(s)

        Return s

    End Function
    ''' <summary>
    ''' Within one transaction, takes the largest image_id and sequence_no across the whole table
    ''' under update and hold locks and adds one to each; an empty table yields 1 and 1. The locks
    ''' stop concurrent inserts from taking the same numbers. The row uses image type 1 and
    ''' display_on_summary 'Y'.
    ''' </summary>
    Private Sub SaveImageToDB(ByVal PatientId As Integer, ByVal ImageFile As String, ByVal ImageDesc As String)
        Dim sSql As String

        sSql = "declare @nMaxId  int, @nSeqNo int "
        sSql = sSql & " begin tran select @nMaxId = max(image_id), @nSeqNo = max(sequence_no) from patient_images with (updlock, holdlock) "
        sSql = sSql & " if @nMaxId is null select @nMaxId = 0 if @nSeqNo is null select @nSeqNo = 0 "
        sSql = sSql & " select @nMaxId = @nMAxId + 1 select @nSeqNo = @nSeqNo + 1 "
        sSql = sSql & " insert into patient_images (patient_id, image_id, image_type_id, image_path, image_dt, row_version, sequence_no, description, display_on_summary) values ("
        sSql = sSql & PatientId.ToString & ", @nMaxId, 1, "
        sSql = sSql & "'" & ImageFile.Replace("'", "''") & "', dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString & "), 1, @nSeqNo, "
        sSql = sSql & "'" & ImageDesc.Replace("'", "''") & "'," & "'Y') commit tran"
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, sSql)


    End Sub

End Class
