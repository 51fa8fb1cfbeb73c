' Stand-in for SQL Server: a small TDS 7.4 server on 127.0.0.1 that speaks as much of the protocol
' as System.Data.SqlClient needs for clsDataStore's calls. A database named X is the SQLite file
' X.db in the server's folder, and every statement runs on the SQLite engine of stubs/OleDb, where
' @@IDENTITY and procedures live; GETDATE() is added to each session's connection.

''' <summary>
''' Listens on 127.0.0.1 at the port given (0 takes a free one, then read Port). Each client session
''' runs on its own thread with its own SQLite connection, as @@IDENTITY is per connection.
''' </summary>
Public Class TdsServer

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly listener As TcpListener
    Private ReadOnly sl_login As String
    Private ReadOnly sl_password As String
    Private ReadOnly sl_folder As String

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub New(ByVal port As Integer, ByVal login As String, ByVal password As String, ByVal folder As String)
        sl_login = login
        sl_password = password
        sl_folder = folder
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim locAccept As New Thread(Sub()
                                        Do
                                            Dim locClient As TcpClient = listener.AcceptTcpClient
                                            Dim locSession As New Thread(Sub() wf_Session(locClient)) With {.IsBackground = True}
                                            locSession.Start()
                                        Loop
                                    End Sub) With {.IsBackground = True}
        locAccept.Start()
    End Sub

    Private Sub wf_Session(ByVal client As TcpClient)
        Dim loccon As OleDbConnection = Nothing
        Dim oTransaction As SqliteTransaction = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream
            Do
                Dim locHeader(7) As Byte
                Dim locMessage As New MemoryStream
                Do
                    stream.ReadExactly(locHeader)
                    Dim locBody(locHeader(2) * 256 + locHeader(3) - 9) As Byte
                    stream.ReadExactly(locBody)
                    locMessage.Write(locBody)
                Loop Until (locHeader(1) And 1) = 1
                Dim data As Byte() = locMessage.ToArray
                Dim w As New BinaryWriter(New MemoryStream)
                ' Batch, RPC and transaction requests start with ALL_HEADERS, whose first four bytes give its length.
                Dim pos As Integer = If(locHeader(0) = &H1 OrElse locHeader(0) = &H3 OrElse locHeader(0) = &HE, BitConverter.ToInt32(data, 0), 0)

                Select Case locHeader(0)
                    Case &H12
                        ' PRELOGIN: version, encryption NOT_SUP (so no TLS), instance ok, no MARS.
                        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                            15, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10
                        ' LOGIN7: user name, password (each byte's nibbles swapped, then XOR A5) and database.
                        Dim locPassword As Byte() = data.Skip(BitConverter.ToUInt16(data, 44)).Take(BitConverter.ToUInt16(data, 46) * 2).
                            Select(Function(b) CByte((((b Xor &HA5) << 4) Or ((b Xor &HA5) >> 4)) And &HFF)).ToArray
                        Dim locUser As String = wf_LoginText(data, 40)
                        Dim locFile As String = Path.Combine(sl_folder, wf_LoginText(data, 68) & ".db")
                        If locUser <> sl_login OrElse Encoding.Unicode.GetString(locPassword) <> sl_password Then
                            wf_Error(w, 18456, "Login failed for user '" & locUser & "'.")
                        ElseIf Not File.Exists(locFile) Then
                            ' 18456 rather than 4060, which the client takes as transient and retries for seconds.
                            wf_Error(w, 18456, "Cannot open database """ & wf_LoginText(data, 68) & """ requested by the login.")
                        Else
                            loccon = New OleDbConnection With {.ConnectionString = "data source=" & locFile}
                            loccon.CreateFunction("GETDATE", Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                            loccon.Open()
                            wf_Token(w, &HE3, Sub(t)
                                                  t.Write(CByte(7))
                                                  t.Write(CByte(5))
                                                  t.Write(Collation)
                                                  t.Write(CByte(0))
                                              End Sub)
                            wf_Token(w, &HAD, Sub(t)
                                                  t.Write(New Byte() {1, &H74, 0, 0, 4})
                                                  wf_BVarchar(t, "LansaRa stand-in")
                                                  t.Write(New Byte() {15, 0, 0, 0})
                                              End Sub)
                            wf_Done(w, &HFD, 0, 0)
                        End If
                    Case &H1
                        ' SQL batch: the rest is the statement text.
                        Dim oComm As New OleDbCommand With {.Connection = loccon, .Transaction = oTransaction,
                            .CommandText = Encoding.Unicode.GetString(data, pos, data.Length - pos)}
                        wf_Results(w, oComm, &HFD)
                    Case &H3
                        ' RPC: the procedure's name, option flags, then NVARCHAR parameters.
                        Dim locNameLength As Integer = BitConverter.ToUInt16(data, pos)
                        Dim oComm As New OleDbCommand With {.Connection = loccon, .Transaction = oTransaction,
                            .CommandType = CommandType.StoredProcedure, .CommandText = Encoding.Unicode.GetString(data, pos + 2, locNameLength * 2)}
                        pos += 4 + locNameLength * 2
                        Do While pos < data.Length
                            Dim locParameterName As String = Encoding.Unicode.GetString(data, pos + 1, data(pos) * 2)
                            pos += 1 + data(pos) * 2
                            ' Status, type 0xE7 (NVARCHAR), its maximum length and collation, then the value's length.
                            If data(pos + 1) <> &HE7 Then Throw New NotSupportedException("Only NVARCHAR parameters are taken.")
                            Dim locLength As Integer = BitConverter.ToUInt16(data, pos + 9)
                            pos += 11
                            If locLength = &HFFFF Then
                                oComm.Parameters.AddWithValue(locParameterName, DBNull.Value)
                            Else
                                oComm.Parameters.AddWithValue(locParameterName, Encoding.Unicode.GetString(data, pos, locLength))
                                pos += locLength
                            End If
                        Loop
                        wf_Results(w, oComm, &HFE)
                    Case &HE
                        ' Transaction manager: 5 begins, 7 commits and 8 rolls back, each answered
                        ' with the ENVCHANGE (8, 9 or 10) that carries the transaction descriptor.
                        Dim locRequest As Integer = BitConverter.ToUInt16(data, pos)
                        If locRequest = 5 Then
                            oTransaction = loccon.BeginTransaction
                        ElseIf locRequest = 7 Then
                            oTransaction.Commit()
                        Else
                            oTransaction.Rollback()
                        End If
                        wf_Token(w, &HE3, Sub(t)
                                              If locRequest = 5 Then
                                                  t.Write(New Byte() {8, 8})
                                                  t.Write(1L)
                                                  t.Write(CByte(0))
                                              Else
                                                  t.Write(New Byte() {If(locRequest = 7, 9, 10), 0, 8})
                                                  t.Write(1L)
                                              End If
                                          End Sub)
                        If locRequest <> 5 Then oTransaction = Nothing
                        wf_Done(w, &HFD, 0, 0)
                    Case &H6
                        wf_Done(w, &HFD, &H20, 0)
                End Select

                wf_Send(stream, CType(w.BaseStream, MemoryStream).ToArray)
                If locHeader(0) = &H10 AndAlso loccon Is Nothing Then Exit Do
            Loop
        Catch ex As Exception
            ' The client went away, or the request could not be read: the session ends.
        Finally
            If Not IsNothing(loccon) Then loccon.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the command and writes each result set as COLMETADATA, ROW tokens and a DONE with its
    ''' count, then a closing DONE (DONEPROC for an RPC) with the rows affected; a failure is an ERROR.
    ''' </summary>
    Private Sub wf_Results(ByVal w As BinaryWriter, ByVal oComm As OleDbCommand, ByVal doneToken As Byte)
        Try
            Using reader As SqliteDataReader = oComm.ExecuteReader
                Do While reader.FieldCount > 0
                    Dim locRows As New List(Of Object())
                    Do While reader.Read
                        Dim locValues(reader.FieldCount - 1) As Object
                        reader.GetValues(locValues)
                        locRows.Add(locValues)
                    Loop
                    ' Each column is BIGINT (INTN) when its values are all integers, FLOAT (FLTN)
                    ' when all are numbers, else NVARCHAR; every column is marked nullable.
                    Dim locTypes(reader.FieldCount - 1) As Byte
                    w.Write(CByte(&H81))
                    w.Write(CUShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim locColumn As List(Of Object) = locRows.Select(Function(row) row(i)).Where(Function(value) Not IsDBNull(value)).ToList
                        locTypes(i) = &HE7
                        If locColumn.Count > 0 AndAlso locColumn.All(Function(value) TypeOf value Is Long) Then
                            locTypes(i) = &H26
                        ElseIf locColumn.Count > 0 AndAlso locColumn.All(Function(value) TypeOf value Is Long OrElse TypeOf value Is Double) Then
                            locTypes(i) = &H6D
                        End If
                        w.Write(0)
                        w.Write(CUShort(1))
                        w.Write(locTypes(i))
                        If locTypes(i) = &HE7 Then
                            w.Write(CUShort(8000))
                            w.Write(Collation)
                        Else
                            w.Write(CByte(8))
                        End If
                        wf_BVarchar(w, reader.GetName(i))
                    Next
                    For Each locValues As Object() In locRows
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To locValues.Length - 1
                            If locTypes(i) = &HE7 Then
                                Dim locText As Byte() = If(IsDBNull(locValues(i)), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(locValues(i))))
                                w.Write(CUShort(If(IsNothing(locText), &HFFFF, locText.Length)))
                                If Not IsNothing(locText) Then w.Write(locText)
                            ElseIf IsDBNull(locValues(i)) Then
                                w.Write(CByte(0))
                            Else
                                w.Write(CByte(8))
                                If locTypes(i) = &H26 Then w.Write(CLng(locValues(i))) Else w.Write(CDbl(locValues(i)))
                            End If
                        Next
                    Next
                    wf_Done(w, &HFD, &H11, locRows.Count, &HC1)
                    If Not reader.NextResult Then Exit Do
                Loop
                wf_Done(w, doneToken, If(reader.RecordsAffected >= 0, &H10, 0), Math.Max(reader.RecordsAffected, 0))
            End Using
        Catch ex As Exception
            wf_Error(w, 50000, ex.Message)
        Finally
            oComm.Dispose()
        End Try
    End Sub

    Private Shared Function wf_LoginText(ByVal data As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), BitConverter.ToUInt16(data, at + 2) * 2)
    End Function

    Private Shared Sub wf_BVarchar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>
    ''' Writes a token whose content follows a two-byte length.
    ''' </summary>
    Private Shared Sub wf_Token(ByVal w As BinaryWriter, ByVal token As Byte, ByVal content As Action(Of BinaryWriter))
        Dim locContent As New MemoryStream
        content(New BinaryWriter(locContent))
        w.Write(token)
        w.Write(CUShort(locContent.Length))
        w.Write(locContent.ToArray)
    End Sub

    Private Shared Sub wf_Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long, Optional ByVal command As Integer = 0)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    ''' <summary>
    ''' An ERROR token of class 16, which the client throws as a SqlException, and a DONE with the error flag.
    ''' </summary>
    Private Shared Sub wf_Error(ByVal w As BinaryWriter, ByVal number As Integer, ByVal message As String)
        wf_Token(w, &HAA, Sub(t)
                              t.Write(number)
                              t.Write(New Byte() {1, 16})
                              t.Write(CUShort(message.Length))
                              t.Write(Encoding.Unicode.GetBytes(message))
                              wf_BVarchar(t, "127.0.0.1")
                              wf_BVarchar(t, "")
                              t.Write(1)
                          End Sub)
        wf_Done(w, &HFD, 2, 0)
    End Sub

    ''' <summary>
    ''' Sends the response as tabular-result packets of at most 4096 bytes, the last marked end of message.
    ''' </summary>
    Private Shared Sub wf_Send(ByVal stream As NetworkStream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packet As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packet, 0})
            stream.Write(data, offset, size)
            offset += size
            packet = CByte((packet + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

End Class
