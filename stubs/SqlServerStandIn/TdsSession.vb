' Part of the SQL Server stand-in (see Program.vb): one client connection, speaking TDS 7.2 as the
' MS-TDS specification describes it, with only the messages and tokens the clients here use.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Serves one client connection on its own thread. It reads each TDS message, answers pre-login and
''' login with fixed tokens, runs SQL batches and sp_executesql calls against the shared Database,
''' and writes the results back through TokenWriter in packets of the size the login asked for.
''' Unlike SQL Server, it never encrypts, and it ends the connection on any read failure.
''' </summary>
Public Class TdsSession

    Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, SQLBATCH As Byte = 1, RPC As Byte = 3
    Private Const ATTENTION As Byte = 6, TABULAR As Byte = 4
    Private Const DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As Database
    Private intPacketSize As Integer = 4096
    Private bytPacketId As Byte

    Public Sub New(ByVal tcp As TcpClient, ByVal database As Database)
        client = tcp
        stream = tcp.GetStream()
        db = database
    End Sub

    Public Sub Run()
        Try
            Do
                Dim bytType As Byte
                Dim payload() As Byte = ReadMessage(bytType)
                If payload Is Nothing Then Exit Do
                Select Case bytType
                    Case PRELOGIN
                        SendPreLoginResponse()
                    Case LOGIN7
                        SendLoginResponse(payload)
                    Case SQLBATCH
                        Dim intStart As Integer = SkipAllHeaders(payload)
                        SendResults(db.Execute(Encoding.Unicode.GetString(payload, intStart, payload.Length - intStart), _
                            New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)), False)
                    Case RPC
                        RunRpc(payload)
                    Case ATTENTION
                        ' Each batch has already been answered before the next message is read, so
                        ' an attention gets only its acknowledging DONE, with nothing left to
                        ' cancel.
                        Dim w As New TokenWriter
                        w.Done(&HFD, DONE_ATTN, 0, 0)
                        Send(w.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end-of-message; returns their data, or Nothing once the
    ''' client has closed the connection.
    ''' </summary>
    Private Function ReadMessage(ByRef bytType As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim header(7) As Byte
            If Not ReadFully(header) Then Return Nothing
            bytType = header(0)
            Dim body(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadFully(ByVal buffer() As Byte) As Boolean
        Dim intRead As Integer = 0
        While intRead < buffer.Length
            Dim n As Integer = stream.Read(buffer, intRead, buffer.Length - intRead)
            If n = 0 Then Return False
            intRead += n
        End While
        Return True
    End Function

    Private Sub Send(ByVal data() As Byte)
        Dim intOffset As Integer = 0
        Do
            Dim intChunk As Integer = Math.Min(intPacketSize - 8, data.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intChunk >= data.Length
            Dim packet(intChunk + 7) As Byte
            packet(0) = TABULAR
            packet(1) = CByte(If(blnLast, 1, 0))
            packet(2) = CByte((intChunk + 8) >> 8)
            packet(3) = CByte((intChunk + 8) And &HFF)
            bytPacketId = CByte((bytPacketId + 1) And &HFF)
            packet(6) = bytPacketId
            Buffer.BlockCopy(data, intOffset, packet, 8, intChunk)
            stream.Write(packet, 0, packet.Length)
            intOffset += intChunk
            If blnLast Then Exit Do
        Loop
    End Sub

    Private Sub SendPreLoginResponse()
        ' VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT, MARS
        Dim data() As Byte = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, _
                              9, 0, 7, &HD0, 0, 0, 2, 0, 0}
        Send(data)
    End Sub

    ''' <summary>
    ''' Every login is accepted without checking user or password, and the session is set to
    ''' Northwind whatever database the login names. SQL Server checks the credentials and opens the
    ''' requested or default database.
    ''' </summary>
    Private Sub SendLoginResponse(ByVal login() As Byte)
        intPacketSize = BitConverter.ToInt32(login, 8)
        Dim w As New TokenWriter
        w.EnvChange(1, "Northwind", "master")
        w.WriteBytes(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        w.EnvChange(4, intPacketSize.ToString(), "4096")
        ' LOGINACK: SQL language, TDS 7.2, program name and version 9.0.2000
        Dim strProg As String = "SQL Server stand-in"
        w.WriteByte(&HAD)
        w.WriteUShort(1 + 4 + 1 + strProg.Length * 2 + 4)
        w.WriteBytes(New Byte() {1, &H72, 9, 0, 2})
        w.BVarchar(strProg)
        w.WriteBytes(New Byte() {9, 0, 7, &HD0})
        w.Done(&HFD, 0, 0, 0)
        Send(w.ToArray())
    End Sub

    Private Shared Function SkipAllHeaders(ByVal payload() As Byte) As Integer
        Return BitConverter.ToInt32(payload, 0)
    End Function

    ''' <summary>
    ''' sp_executesql: the statement, the parameter declarations, then the parameter values.
    ''' </summary>
    Private Sub RunRpc(ByVal payload() As Byte)
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        r.BaseStream.Position = SkipAllHeaders(payload)
        Dim intNameLen As Integer = r.ReadUInt16()
        Dim strProc As String = If(intNameLen = &HFFFF, "#" & r.ReadUInt16(), New String(r.ReadChars(intNameLen)))
        r.ReadUInt16()
        Dim alValues As New List(Of Object)
        Dim dicParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim strName As String = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            Dim value As Object = ReadParamValue(r)
            alValues.Add(value)
            If alValues.Count > 2 Then dicParams(strName) = value
        End While
        Dim w As New TokenWriter
        ' Only sp_executesql requested by its procedure ID is run. Any other procedure, even
        ' sp_executesql given by name, gets this error, where SQL Server would run it.
        If strProc <> "#10" Then
            w.ErrorToken("Could not find stored procedure '" & strProc & "'.")
            w.Done(&HFD, DONE_ERROR, 0, 0)
            Send(w.ToArray())
            Return
        End If
        SendResults(db.Execute(CStr(alValues(0)), dicParams), True)
    End Sub

    Private Shared Function ReadParamValue(ByVal r As BinaryReader) As Object
        Dim bytType As Byte = r.ReadByte()
        Select Case bytType
            Case &H26 ' INTN: the programs' @OrderID
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return r.ReadInt32()
            Case &HE7 ' NVARCHAR: sp_executesql's statement and parameter list
                Dim intMax As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If intMax = &HFFFF Then Return ReadPlp(r)
                Dim intLen As Integer = r.ReadUInt16()
                If intLen = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(intLen))
            Case &H63 ' NTEXT: a statement longer than 4,000 characters
                r.ReadInt32()
                r.ReadBytes(5)
                Dim intLen As Integer = r.ReadInt32()
                If intLen = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(intLen))
            Case Else
                ' Only int, nvarchar and ntext parameters are read. Any other type throws here,
                ' and Run then closes the connection without a reply, where SQL Server accepts the
                ' type.
                Throw New IOException("Parameter type " & bytType & " isn't supported")
        End Select
    End Function

    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Object
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
        Dim ms As New MemoryStream
        Do
            Dim intChunk As Integer = r.ReadInt32()
            If intChunk = 0 Then Exit Do
            ms.Write(r.ReadBytes(intChunk), 0, intChunk)
        Loop
        Return Encoding.Unicode.GetString(ms.ToArray())
    End Function

    ''' <summary>
    ''' Sends each statement's result set, error and DONE token; inside an RPC as DONEINPROC, closed
    ''' by the return status and DONEPROC.
    ''' </summary>
    Private Sub SendResults(ByVal results As List(Of SqlResult), ByVal blnRpc As Boolean)
        Dim w As New TokenWriter
        Dim bytDone As Byte = CByte(If(blnRpc, &HFF, &HFD))
        For Each res As SqlResult In results
            If res.ErrorMessage IsNot Nothing Then
                w.ErrorToken(res.ErrorMessage)
                w.Done(bytDone, DONE_MORE Or DONE_ERROR, 0, 0)
                Continue For
            End If
            If res.Columns IsNot Nothing Then
                w.ColMetadata(res.Columns)
                For Each row() As Object In res.Rows
                    w.Row(res.Columns, row)
                Next
                w.Done(bytDone, DONE_MORE Or DONE_COUNT, &HC1, res.Rows.Count)
            ElseIf res.Count >= 0 Then
                w.Done(bytDone, DONE_MORE Or DONE_COUNT, &HC5, res.Count)
            Else
                w.Done(bytDone, DONE_MORE, 0, 0)
            End If
        Next
        If blnRpc Then
            w.WriteByte(&H79)
            w.WriteInt(0)
            w.Done(&HFE, 0, 0, 0)
        Else
            w.Done(&HFD, 0, 0, 0)
        End If
        Send(w.ToArray())
    End Sub

End Class

''' <summary>
''' Builds the token stream of one response, little-endian as TDS sends it.
''' </summary>
Public Class TokenWriter

    Private Const PLP_CHUNK As Integer = 2000
    Private ReadOnly ms As New MemoryStream
    Private ReadOnly bw As New BinaryWriter(ms)

    Public Function ToArray() As Byte()
        bw.Flush()
        Return ms.ToArray()
    End Function

    Public Sub WriteByte(ByVal b As Integer)
        bw.Write(CByte(b))
    End Sub

    Public Sub WriteBytes(ByVal b() As Byte)
        bw.Write(b)
    End Sub

    Public Sub WriteUShort(ByVal n As Integer)
        bw.Write(CUShort(n))
    End Sub

    Public Sub WriteInt(ByVal n As Integer)
        bw.Write(n)
    End Sub

    Public Sub BVarchar(ByVal s As String)
        bw.Write(CByte(s.Length))
        bw.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(ByVal intType As Integer, ByVal strNew As String, ByVal strOld As String)
        WriteByte(&HE3)
        WriteUShort(3 + 2 * (strNew.Length + strOld.Length))
        WriteByte(intType)
        BVarchar(strNew)
        BVarchar(strOld)
    End Sub

    Public Sub Done(ByVal bytToken As Byte, ByVal intStatus As Integer, ByVal intCmd As Integer, ByVal lngCount As Long)
        WriteByte(bytToken)
        WriteUShort(intStatus)
        WriteUShort(intCmd)
        bw.Write(lngCount)
    End Sub

    Public Sub ErrorToken(ByVal strMessage As String)
        Dim strServer As String = "STANDIN"
        WriteByte(&HAA)
        WriteUShort(4 + 1 + 1 + 2 + strMessage.Length * 2 + 1 + strServer.Length * 2 + 1 + 4)
        WriteInt(50000)
        WriteByte(1)
        WriteByte(16)
        WriteUShort(strMessage.Length)
        bw.Write(Encoding.Unicode.GetBytes(strMessage))
        BVarchar(strServer)
        BVarchar("")
        WriteInt(1)
    End Sub

    Public Sub ColMetadata(ByVal columns As List(Of ResultColumn))
        WriteByte(&H81)
        WriteUShort(columns.Count)
        For Each col As ResultColumn In columns
            WriteInt(0)
            ' Every column is reported as nullable with user type 0. SQL Server reports each
            ' column's own nullability.
            WriteUShort(1)
            Select Case col.SqlType
                Case "int" : WriteBytes(New Byte() {&H26, 4})
                Case "smallint" : WriteBytes(New Byte() {&H26, 2})
                Case "bigint" : WriteBytes(New Byte() {&H26, 8})
                Case "bit" : WriteBytes(New Byte() {&H68, 1})
                Case "money" : WriteBytes(New Byte() {&H6E, 8})
                Case "real" : WriteBytes(New Byte() {&H6D, 4})
                Case "float" : WriteBytes(New Byte() {&H6D, 8})
                Case "datetime" : WriteBytes(New Byte() {&H6F, 8})
                Case "xml" : WriteBytes(New Byte() {&HF1, 0})
                ' Any other type name is announced as nvarchar(max), and its values are sent as
                ' text. SQL Server describes each column by its own type.
                Case Else : WriteBytes(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End Select
            BVarchar(col.Name)
        Next
    End Sub

    Public Sub Row(ByVal columns As List(Of ResultColumn), ByVal values() As Object)
        WriteByte(&HD1)
        For i As Integer = 0 To columns.Count - 1
            Dim value As Object = values(i)
            Dim blnNull As Boolean = value Is Nothing OrElse value Is DBNull.Value
            Select Case columns(i).SqlType
                Case "int" : FixedValue(blnNull, 4, Sub() bw.Write(CInt(value)))
                Case "smallint" : FixedValue(blnNull, 2, Sub() bw.Write(CShort(value)))
                Case "bigint" : FixedValue(blnNull, 8, Sub() bw.Write(CLng(value)))
                Case "bit" : FixedValue(blnNull, 1, Sub() bw.Write(CBool(value)))
                Case "real" : FixedValue(blnNull, 4, Sub() bw.Write(CSng(value)))
                Case "float" : FixedValue(blnNull, 8, Sub() bw.Write(CDbl(value)))
                Case "money"
                    FixedValue(blnNull, 8, _
                        Sub()
                            Dim lng As Long = CLng(Math.Round(CDec(value) * 10000D))
                            bw.Write(CInt(lng >> 32))
                            bw.Write(CUInt(lng And &HFFFFFFFFL))
                        End Sub)
                Case "datetime"
                    FixedValue(blnNull, 8, _
                        Sub()
                            Dim dt As DateTime = CDate(value)
                            bw.Write(CInt((dt.Date - New DateTime(1900, 1, 1)).TotalDays))
                            bw.Write(CUInt(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3)))
                        End Sub)
                Case Else
                    If blnNull Then
                        bw.Write(&HFFFFFFFFFFFFFFFFUL)
                    Else
                        Dim data() As Byte = Encoding.Unicode.GetBytes(CStr(value))
                        bw.Write(CULng(data.Length))
                        For intOffset As Integer = 0 To data.Length - 1 Step PLP_CHUNK
                            Dim intChunk As Integer = Math.Min(PLP_CHUNK, data.Length - intOffset)
                            bw.Write(intChunk)
                            bw.Write(data, intOffset, intChunk)
                        Next
                        bw.Write(0)
                    End If
            End Select
        Next
    End Sub

    Private Sub FixedValue(ByVal blnNull As Boolean, ByVal intLen As Integer, ByVal write As Action)
        If blnNull Then
            WriteByte(0)
        Else
            WriteByte(intLen)
            write()
        End If
    End Sub

End Class
