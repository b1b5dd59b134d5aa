Imports System.Data.SqlClient
''' <summary>
''' Records insurance sent for a patient in two places: as popup text on the case, and as card
''' images saved under the scan path, each with a patient_images row.
''' </summary>
Public Class Insurance

    ''' <summary>
    ''' Steps run in a fixed order: case text, then the scan path lookup, then the front and back
    ''' images. Errors propagate as exceptions, and each path that finishes returns True. With an
    ''' empty InsuranceName no text is written, even when a policy number is given.
    ''' </summary>
    Public Function CreateInsurance(ByVal PatientId As Integer, ByVal CaseId As Integer, ByRef Insurance As PatientWebService.Insurance, ByRef MessageOut As String) As Boolean

        Dim sScanPath As String = ""
        Dim sSql As String
        Dim rs As SqlClient.SqlDataReader
        Dim sImageFile As String
        Dim sCic As String

        If Insurance.InsuranceName <> "" Then
            sCic = "Insurance: " & Insurance.InsuranceName
            If Insurance.PolicyNumber <> "" Then
                sCic = sCic & vbCrLf & "Policy #: " & Insurance.PolicyNumber
            End If
            ' Overwrites the case's contraindications and sets the popup flag to 'Y'. For example,
            ' name "ABC" and policy "77" give "Insurance: ABC", a line break, then "Policy #: 77".
            sSql = "update cases set popup_contra_indications = 'Y', contraindications = '" & _
                melralin.solutions.globals.swglobals.FixQuotesForSql(sCic) & "' where patient_id = " & PatientId.ToString & _
                " and case_id = " & CaseId.ToString
            melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)
        End If


        sSql = "select scan_path from system_settings"
        rs = melralin.solutions.swdbhelper.dbHelper.ExecuteReader(melralin.solutions.globals.swglobals.gDBConnection5, CommandType.Text, sSql)
        ' Only the first system_settings row is read. No row, or a null value, leaves the path
        ' empty, so no image is saved.
        If rs.Read Then
            sScanPath = melralin.solutions.globals.swglobals.sNullToEmpty(rs.Item("scan_path"))
        End If
        rs.Close()

        If sScanPath <> "" Then
            Dim sImageDirectory As String
            Dim bmp As System.Drawing.Image
            If Insurance.FrontImageBase64String <> "" Then
                bmp = Base64ToImage(Insurance.FrontImageBase64String)
                sImageDirectory = Me.CreateDirectory(sScanPath, PatientId.ToString)
                ' Seconds are the finest unit in the name, so two saves of the same side within
                ' one second get the same file name.
                sImageFile = sImageDirectory & "InsuranceFront_" & Format(Now, "yyyy_MM_dd_hh_mm_ss_tt") & ".jpg"
                bmp.Save(sImageFile)
                bmp.Dispose()
                SaveImageToDB(PatientId, sImageFile, "Insurance Card Front")
            End If
            If Insurance.BackImageBase64String <> "" Then
                bmp = Base64ToImage(Insurance.BackImageBase64String)
                sImageDirectory = Me.CreateDirectory(sScanPath, PatientId.ToString)
                sImageFile = sImageDirectory & "InsuranceBack_" & Format(Now, "yyyy_MM_dd_hh_mm_ss_tt") & ".jpg"
                bmp.Save(sImageFile)
                bmp.Dispose()
                SaveImageToDB(PatientId, sImageFile, "Insurance Card Back")
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Invalid base64 makes Convert.FromBase64String throw before any folder or file is made. The
    ''' stream stays open because a GDI+ image reads from its source stream for as long as the image
    ''' lives.
    ''' </summary>
    Public Function Base64ToImage(ByVal base64String As String) As System.Drawing.Image

        Dim bytes As Byte() = Convert.FromBase64String(base64String)
        Dim memstream As New IO.MemoryStream(bytes, 0, bytes.Length)
        memstream.Write(bytes, 0, bytes.Length)

        Return Drawing.Image.FromStream(memstream, True)
    End Function

    ''' <summary>
    ''' Returns Path\DirectoryToCreate\ with a trailing backslash, so a file name can be appended
    ''' directly. An existing folder is left as it is.
    ''' </summary>
    Private Function CreateDirectory(ByVal Path As String, ByVal DirectoryToCreate As String) As String

        Dim sImageDirectory As String = Path & "\" & DirectoryToCreate & "\"
        IO.Directory.CreateDirectory(sImageDirectory)

        Return sImageDirectory
    End Function

    Private Sub SaveImageToDB(ByVal PatientId As Integer, ByVal ImageFile As String, ByVal ImageDesc As String)

        Dim sSql As String

        sSql = "declare @nMaxId  int, @nSeqNo int "
        ' The update and hold locks keep the max read locked until commit, so concurrent inserts
        ' cannot take the same number. image_id and sequence_no are each the table-wide maximum
        ' plus one: 41 and 7 give 42 and 8, and an empty table gives 1 and 1.
        sSql = sSql & " begin tran select @nMaxId = max(image_id), @nSeqNo = max(sequence_no) from patient_images with (updlock, holdlock) "
        sSql = sSql & " if @nMaxId is null select @nMaxId = 0 if @nSeqNo is null select @nSeqNo = 0 "
        sSql = sSql & " select @nMaxId = @nMAxId + 1 select @nSeqNo = @nSeqNo + 1 "
        sSql = sSql & " insert into patient_images (patient_id, image_id, image_type_id, image_path, image_dt, row_version, sequence_no, description, display_on_summary) values ("
        sSql = sSql & PatientId.ToString & ", @nMaxId, 1, "
        sSql = sSql & "'" & Replace(ImageFile, "'", "''") & "', dbo.offsetdate(" & melralin.solutions.globals.swglobals.gTimeOffset.ToString & "), 1, @nSeqNo, "
        sSql = sSql & "'" & Replace(ImageDesc, "'", "''") & "','Y') commit tran"
        melralin.solutions.swdbhelper.dbHelper.ExecuteNonQuery(melralin.solutions.globals.swglobals.gDBConnection1, CommandType.Text, sSql)
    End Sub

End Class
