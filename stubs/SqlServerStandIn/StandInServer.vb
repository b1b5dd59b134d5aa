' Stand-in for SQL Server: listens on 127.0.0.1 and speaks the part of TDS (MS-TDS) that
' System.Data.SqlClient uses with a plain connection string and Encrypt=false: PRELOGIN, LOGIN7,
' SQL batches and sp_executesql RPCs. SQLite, through Mono.Data.Sqlite, stores the rows.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class StandInServer
    Implements IDisposable

    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Listener As TcpListener
    Private ReadOnly Database As SqliteConnection

    ''' <summary>Port 0 takes a free port; Port then tells which.</summary>
    Public Sub New(ByVal Port As Integer, ByVal DatabaseFile As String)
        Database = New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3")
        Database.Open()
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Runs a T-SQL script, such as the schema, before any client connects.</summary>
    Public Sub RunScript(ByVal Sql As String)
        SyncLock Database
            Call New TSqlBatch(Database, New Dictionary(Of String, Object)).Run(Sql)
        End SyncLock
    End Sub

    Public Sub Start()
        Call New Thread(AddressOf Accept) With {.IsBackground = True}.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        SyncLock Database
            Database.Close()
        End SyncLock
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim oClient As TcpClient = Listener.AcceptTcpClient()
                Call New Thread(Sub() Serve(oClient)) With {.IsBackground = True}.Start()
            Loop
        Catch ex As SocketException
            ' the listener was stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Try
            Using Client
                Dim oStream As NetworkStream = Client.GetStream()
                Dim nType As Byte
                Dim aMessage As Byte() = Nothing
                Do While ReadMessage(oStream, nType, aMessage)
                    Dim oReply As New MemoryStream
                    Dim w As New BinaryWriter(oReply)
                    Select Case nType
                        Case &H12 ' PRELOGIN: VERSION, then ENCRYPTION = not supported
                            w.Write(New Byte() {&H0, &H0, 11, &H0, 6, &H1, &H0, 17, &H0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, &H2})
                        Case &H10 ' LOGIN7
                            ' The LOGIN7 body is never read, so any user name, password or
                            ' database is accepted. SQL Server refuses a login it cannot verify.
                            LoginAck(w)
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text
                            Dim nSkip As Integer = BitConverter.ToInt32(aMessage, 0)
                            Execute(w, Encoding.Unicode.GetString(aMessage, nSkip, aMessage.Length - nSkip), New Dictionary(Of String, Object))
                        Case &H3 ' RPC
                            Rpc(w, aMessage)
                    End Select
                    WriteMessage(oStream, oReply.ToArray())
                Loop
            End Using
        Catch ex As IOException
            ' the client went away
        End Try
    End Sub

    Private Shared Function ReadMessage(ByVal Stream As Stream, ByRef MessageType As Byte, ByRef Message As Byte()) As Boolean
        Dim oMessage As New MemoryStream
        Dim aHeader(7) As Byte
        Do
            If Not ReadExactly(Stream, aHeader, 8) Then Return False
            MessageType = aHeader(0)
            Dim aBody(aHeader(2) * 256 + aHeader(3) - 9) As Byte
            If Not ReadExactly(Stream, aBody, aBody.Length) Then Return False
            oMessage.Write(aBody, 0, aBody.Length)
        Loop Until (aHeader(1) And 1) = 1
        Message = oMessage.ToArray()
        Return True
    End Function

    Private Shared Function ReadExactly(ByVal Stream As Stream, ByVal Buffer As Byte(), ByVal Count As Integer) As Boolean
        Dim nRead As Integer
        Do While nRead < Count
            Dim n As Integer = Stream.Read(Buffer, nRead, Count - nRead)
            If n = 0 Then Return False
            nRead += n
        Loop
        Return True
    End Function

    ''' <summary>Sends a reply (type 4) in packets of PacketSize, the last marked end of message.</summary>
    Private Shared Sub WriteMessage(ByVal Stream As Stream, ByVal Message As Byte())
        Dim nOffset As Integer
        Dim nPacket As Integer = 1
        Do
            Dim nLength As Integer = Math.Min(PacketSize - 8, Message.Length - nOffset)
            Dim bLast As Boolean = nOffset + nLength = Message.Length
            Dim aHeader As Byte() = {4, CByte(If(bLast, 1, 0)), CByte((nLength + 8) \ 256), CByte((nLength + 8) Mod 256), 0, 0, CByte(nPacket Mod 256), 0}
            Stream.Write(aHeader, 0, 8)
            Stream.Write(Message, nOffset, nLength)
            nOffset += nLength
            nPacket += 1
            If bLast Then Exit Do
        Loop
    End Sub

    Private Shared Sub LoginAck(ByVal w As BinaryWriter)
        Const sName As String = "SqlServerStandIn"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + sName.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(w, sName)
        w.Write(New Byte() {15, 0, 7, &HD0})
        ' ENVCHANGE packet size, then SQL collation
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + 8 + 1 + 8))
        w.Write(CByte(4))
        BVarChar(w, PacketSize.ToString)
        BVarChar(w, PacketSize.ToString)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + Collation.Length + 1))
        w.Write(CByte(7))
        w.Write(CByte(Collation.Length))
        w.Write(Collation)
        w.Write(CByte(0))
        Done(w, 0, 0)
    End Sub

    ''' <summary>sp_executesql: @stmt, its parameter declaration, then the parameters' values.</summary>
    Private Sub Rpc(ByVal w As BinaryWriter, ByVal Message As Byte())
        Dim r As New BinaryReader(New MemoryStream(Message))
        r.ReadBytes(r.ReadInt32() - 4)
        ' Any RPC other than sp_executesql throws here, and Serve does not catch that exception.
        ' SQL Server runs stored procedures called by name.
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New NotSupportedException("Only sp_executesql is served.")
        r.ReadUInt16()
        Dim oValues As New List(Of KeyValuePair(Of String, Object))
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim sName As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            oValues.Add(New KeyValuePair(Of String, Object)(sName, ParameterValue(r)))
        Loop
        Dim oVariables As New Dictionary(Of String, Object)
        For i As Integer = 2 To oValues.Count - 1
            oVariables(oValues(i).Key) = oValues(i).Value
        Next
        Execute(w, CStr(oValues(0).Value), oVariables)
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value: the types SqlClient sends for String, Integer and Date.</summary>
    Private Shared Function ParameterValue(ByVal r As BinaryReader) As Object
        Dim nType As Byte = r.ReadByte()
        Select Case nType
            Case &HE7 ' NVARCHAR
                r.ReadUInt16()
                r.ReadBytes(5)
                Dim nLength As UShort = r.ReadUInt16()
                If nLength = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(nLength))
            Case &H26 ' INTN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6F ' DATETIMN: days since 1900-01-01 and 1/300 seconds
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Dim dDate As Date = New Date(1900, 1, 1).AddDays(r.ReadInt32())
                Return dDate.AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3)).ToString("yyyy-MM-dd HH:mm:ss.fff")
            Case Else
                ' Only nvarchar, intn and datetimn parameters are read. SQL Server also accepts
                ' others, such as bit, decimal and varbinary.
                Throw New NotSupportedException("Parameter type 0x" & nType.ToString("X2") & " is not served.")
        End Select
    End Function

    ''' <summary>Runs a batch and writes its results; an error ends them with ERROR and DONE (error).</summary>
    Private Sub Execute(ByVal w As BinaryWriter, ByVal Sql As String, ByVal Variables As Dictionary(Of String, Object))
        Dim oBatch As New TSqlBatch(Database, Variables)
        Dim sError As String = Nothing
        SyncLock Database
            Try
                oBatch.Run(Sql)
            Catch ex As Exception
                sError = ex.Message
            End Try
        End SyncLock
        For Each oResult As BatchResult In oBatch.Results
            If oResult.Columns IsNot Nothing Then ResultSet(w, oResult)
            Done(w, &H11, oResult.RowCount)
        Next
        If sError Is Nothing Then
            Done(w, 0, 0)
        Else
            Dim aText As Byte() = Encoding.Unicode.GetBytes(sError)
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + aText.Length + 1 + 1 + 4))
            ' Every error is sent as number 50000, state 1, class 16, whatever failed. SQL Server
            ' reports each error under its own number.
            w.Write(50000)
            w.Write(CByte(1))
            w.Write(CByte(16))
            w.Write(CUShort(sError.Length))
            w.Write(aText)
            w.Write(CByte(0))
            w.Write(CByte(0))
            w.Write(1)
            Done(w, 2, 0)
        End If
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROWs. A column whose values are all whole numbers goes as bigint, all
    ''' numbers as float, anything else as nvarchar.
    ''' </summary>
    Private Shared Sub ResultSet(ByVal w As BinaryWriter, ByVal Result As BatchResult)
        Dim aTypes(Result.Columns.Length - 1) As Byte
        For i As Integer = 0 To aTypes.Length - 1
            aTypes(i) = &H26
            For Each aRow As Object() In Result.Rows
                ' Column types come from the values, not the table's declared types. Dates
                ' therefore arrive as nvarchar text, where SQL Server would send datetime.
                If TypeOf aRow(i) Is Double AndAlso aTypes(i) = &H26 Then aTypes(i) = &H6D
                If Not (IsDBNull(aRow(i)) OrElse TypeOf aRow(i) Is Double OrElse TypeOf aRow(i) Is Long OrElse TypeOf aRow(i) Is Integer) Then aTypes(i) = &HE7
            Next
        Next
        w.Write(CByte(&H81))
        w.Write(CUShort(aTypes.Length))
        For i As Integer = 0 To aTypes.Length - 1
            w.Write(0)
            w.Write(CUShort(1)) ' nullable
            w.Write(aTypes(i))
            If aTypes(i) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            BVarChar(w, Result.Columns(i))
        Next
        For Each aRow As Object() In Result.Rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To aTypes.Length - 1
                If aTypes(i) = &HE7 Then
                    If IsDBNull(aRow(i)) Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        Dim sText As String = If(TypeOf aRow(i) Is Date, CDate(aRow(i)).ToString("yyyy-MM-dd HH:mm:ss.fff"), aRow(i).ToString)
                        ' Text longer than 4000 characters is cut to 4000, while SQL Server
                        ' returns nvarchar(max) values in full.
                        Dim aText As Byte() = Encoding.Unicode.GetBytes(Left(sText, 4000))
                        w.Write(CUShort(aText.Length))
                        w.Write(aText)
                    End If
                ElseIf IsDBNull(aRow(i)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If aTypes(i) = &H26 Then w.Write(CLng(aRow(i))) Else w.Write(CDbl(aRow(i)))
                End If
            Next
        Next
    End Sub

    ''' <summary>DONE: status (1 more results, 2 error, &amp;H10 count valid) and row count.</summary>
    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal Status As Integer, ByVal RowCount As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(Status))
        w.Write(CUShort(0))
        w.Write(RowCount)
    End Sub

    Private Shared Sub BVarChar(ByVal w As BinaryWriter, ByVal Text As String)
        w.Write(CByte(Text.Length))
        w.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

End Class
