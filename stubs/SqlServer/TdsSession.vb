' Part of the SQL Server stand-in (see Program.vb): one client connection speaking TDS 7.4.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlServer
''' <summary>
''' Column and parameter types the stand-in reads and writes.
''' </summary>
Friend Enum SqlType
    NVarChar
    Int
    Bit
    DateTime
    UniqueIdentifier
End Enum

''' <summary>
''' A result set: column names and types, then rows of values (Nothing is NULL).
''' </summary>
Friend Class ResultSet
    Public Names() As String
    Public Types() As SqlType
    Public Rows As New List(Of Object())

    Public Sub New(ByVal names() As String, ByVal types() As SqlType)
        Me.Names = names
        Me.Types = types
    End Sub
End Class

''' <summary>
''' A failure reported to the client as an ERROR token.
''' </summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>
''' Reads client messages (PRELOGIN, LOGIN7, SQL batch, RPC, attention) and answers each with
''' one tabular-result message. No encryption is offered, so the client sends everything in clear.
''' </summary>
Friend Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _reply As New MemoryStream
    Private ReadOnly _out As New BinaryWriter(_reply, Encoding.Unicode)
    Private _store As MembershipStore

    Public Sub New(ByVal client As TcpClient)
        _client = client
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte
            Dim payload() As Byte = Nothing
            Do While ReadMessage(type, payload)
                Select Case type
                    Case &H12
                        WritePreLogin()
                    Case &H10
                        Login(payload)
                    Case &H1
                        Batch(payload)
                    Case &H3
                        Rpc(payload)
                    Case &H6
                        WriteDone(&HFD, &H20, 0, 0)
                    Case Else
                        WriteError(New SqlError(40000, String.Format("Message type {0} is not supported by the stand-in.", type)))
                        WriteDone(&HFD, &H2, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Finally
            _client.Close()
        End Try
    End Sub

#Region " Packets "
    ''' <summary>
    ''' Joins packets up to the one marked end-of-message. False when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef payload() As Byte) As Boolean
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header, 8) Then Return False
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3) - 8
            Dim data(length - 1) As Byte
            If Not ReadFully(data, length) Then Return False
            message.Write(data, 0, length)
            If (header(1) And &H1) <> 0 Then Exit Do
        Loop
        payload = message.ToArray()
        Return True
    End Function

    Private Function ReadFully(ByVal buffer() As Byte, ByVal count As Integer) As Boolean
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = _stream.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends the reply built so far as tabular-result packets.
    ''' </summary>
    Private Sub Flush()
        _out.Flush()
        Dim data() As Byte = _reply.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim header() As Byte = {&H4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            _stream.Write(header, 0, 8)
            _stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
        _reply.SetLength(0)
    End Sub
#End Region

#Region " Login "
    ''' <summary>
    ''' VERSION, ENCRYPTION (not supported), INSTOPT and MARS, then the terminator.
    ''' </summary>
    Private Sub WritePreLogin()
        Dim options()() As Byte = {New Byte() {&H0, &HF, &H0, &H7, &HD0, &H0, &H0}, New Byte() {&H1, &H2}, New Byte() {&H2, &H0}, New Byte() {&H4, &H0}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each opt As Byte() In options
            _out.Write(opt(0))
            WriteBigEndian(offset)
            WriteBigEndian(opt.Length - 1)
            offset += opt.Length - 1
        Next
        _out.Write(CByte(&HFF))
        For Each opt As Byte() In options
            _out.Write(opt, 1, opt.Length - 1)
        Next
    End Sub

    Private Sub WriteBigEndian(ByVal value As Integer)
        _out.Write(CByte(value >> 8))
        _out.Write(CByte(value And &HFF))
    End Sub

    ''' <summary>
    ''' Any user and password are taken; the database named in LOGIN7 picks the store.
    ''' </summary>
    Private Sub Login(ByVal payload() As Byte)
        Dim offset As Integer = BitConverter.ToUInt16(payload, 68)
        Dim length As Integer = BitConverter.ToUInt16(payload, 70)
        Dim database As String = Encoding.Unicode.GetString(payload, offset, length * 2)
        ' An empty database name falls back to master here, whereas SQL Server would use the
        ' default database set for the login.
        If database.Length = 0 Then database = "master"
        _store = MembershipStore.Open(database)

        WriteEnvChange(1, database, "master")
        _out.Write(CByte(&HE3))
        _out.Write(CUShort(3 + Collation.Length))
        _out.Write(CByte(7))
        _out.Write(CByte(Collation.Length))
        _out.Write(Collation)
        _out.Write(CByte(0))
        ' The packet size is fixed at 4096 whatever size LOGIN7 asked for, where SQL Server
        ' confirms the size the client requested.
        WriteEnvChange(4, PacketSize.ToString, PacketSize.ToString)

        Dim program As String = "Microsoft SQL Server"
        _out.Write(CByte(&HAD))
        _out.Write(CUShort(1 + 4 + 1 + program.Length * 2 + 4))
        _out.Write(CByte(1))
        ' LOGINACK always claims TDS 7.4 and a fixed server version, while SQL Server answers with
        ' the TDS version it has agreed on with the client and its own build.
        _out.Write(New Byte() {&H74, &H0, &H0, &H4})
        WriteBVarChar(program)
        _out.Write(New Byte() {15, 0, 7, &HD0})
        WriteDone(&HFD, 0, 0, 0)
    End Sub

    Private Sub WriteEnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        _out.Write(CByte(&HE3))
        _out.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        _out.Write(type)
        WriteBVarChar(newValue)
        WriteBVarChar(oldValue)
    End Sub
#End Region

#Region " Batches and RPC "
    Private Shared ReadOnly CreateProcedurePattern As New Regex("^\s*create\s+proc(edure)?\s+(\[?dbo\]?\.)?\[?(?<name>\w+)\]?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly RoutinesPattern As New Regex("^\s*select\s+\*\s+from\s+INFORMATION_SCHEMA\.ROUTINES\s+where\s+ROUTINE_NAME\s*=\s*'(?<name>\w+)'\s*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The two kinds of batch the callers send: a CREATE PROCEDURE, and the ROUTINES query.
    ''' </summary>
    Private Sub Batch(ByVal payload() As Byte)
        Dim headersLength As Integer = BitConverter.ToInt32(payload, 0)
        Dim text As String = Encoding.Unicode.GetString(payload, headersLength, payload.Length - headersLength)
        Try
            Dim m As Match = CreateProcedurePattern.Match(text)
            If m.Success Then
                _store.CreateProcedure(m.Groups("name").Value)
                WriteDone(&HFD, 0, &HC6, 0)
                Return
            End If
            m = RoutinesPattern.Match(text)
            If m.Success Then
                Dim routines As ResultSet = _store.Routines(m.Groups("name").Value)
                WriteResultSet(routines)
                WriteDone(&HFD, &H10, &HC1, routines.Rows.Count)
                Return
            End If
            ' Any statement that matches neither pattern fails here with error 102, where SQL
            ' Server would parse and run it.
            Throw New SqlError(102, "The stand-in does not run this statement: " & text)
        Catch ex As SqlError
            WriteError(ex)
            WriteDone(&HFD, &H2, 0, 0)
        End Try
    End Sub

    Private Shared ReadOnly ExecPattern As New Regex("^\s*exec(ute)?\s+(?<name>[\w\.\[\]]+)(\s+(?<arg>@\w+)(\s*,\s*(?<arg>@\w+))*)?\s*;?\s*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' One stored procedure call with named parameters, or sp_executesql (procedure id 10)
    ''' running "EXEC name @a, @b", which passes the values by position.
    ''' </summary>
    Private Sub Rpc(ByVal payload() As Byte)
        Dim reader As New PayloadReader(payload)
        reader.Position = BitConverter.ToInt32(payload, 0)
        Dim nameLength As Integer = reader.ReadUInt16()
        Dim procName As String
        If nameLength = &HFFFF Then
            procName = "#" & reader.ReadUInt16().ToString
        Else
            procName = reader.ReadUnicode(nameLength)
        End If
        reader.ReadUInt16()

        Dim names As New List(Of String)
        Dim types As New List(Of SqlType)
        Dim outputs As New List(Of Boolean)
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim statement As String = Nothing
            Do While reader.Position < payload.Length
                Dim name As String = reader.ReadUnicode(reader.ReadByte())
                Dim status As Byte = reader.ReadByte()
                Dim type As SqlType
                ' Only character, int, bit, datetime and uniqueidentifier parameters are read
                ' here; any other type fails with error 8016, though SQL Server would take it.
                Dim value As Object = reader.ReadValue(type)
                If name.Length = 0 Then
                    ' sp_executesql's statement, then its parameter declarations.
                    If statement Is Nothing Then statement = CStr(value)
                    Continue Do
                End If
                names.Add(name)
                types.Add(type)
                outputs.Add((status And &H1) <> 0)
                ' A parameter sent as default takes the procedure's default, which is NULL here.
                If (status And &H2) = 0 Then args(name) = value
            Loop
            If procName = "#10" Then
                Dim m As Match = ExecPattern.Match(If(statement, String.Empty))
                If Not m.Success Then Throw New SqlError(102, "The stand-in does not run this statement: " & statement)
                procName = m.Groups("name").Value
                Dim declared() As String = MembershipStore.Parameters(procName)
                Dim positional As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To m.Groups("arg").Captures.Count - 1
                    If i >= declared.Length Then Throw New SqlError(8144, String.Format("Procedure or function {0} has too many arguments specified.", procName))
                    Dim value As Object = Nothing
                    args.TryGetValue(m.Groups("arg").Captures(i).Value, value)
                    positional(declared(i)) = value
                Next
                args = positional
                outputs.Clear()
                names.Clear()
            End If

            Dim result As ProcedureResult = _store.Execute(procName, args)
            ' Mono's SqlMembershipProvider reads the return value (the member count of a page)
            ' before it closes its reader, so the status also goes ahead of the rows.
            If result.ResultSets.Count > 0 Then
                _out.Write(CByte(&H79))
                _out.Write(result.ReturnStatus)
            End If
            For Each rs As ResultSet In result.ResultSets
                WriteResultSet(rs)
                WriteDone(&HFF, &H11, &HC1, rs.Rows.Count)
            Next
            ' When the procedure returned rows, the return status is written here a second time,
            ' so the client gets two RETURNSTATUS tokens, while SQL Server sends one, after the
            ' rows.
            _out.Write(CByte(&H79))
            _out.Write(result.ReturnStatus)
            For i As Integer = 0 To names.Count - 1
                If outputs(i) Then
                    Dim value As Object = Nothing
                    If Not result.Outputs.TryGetValue(names(i), value) Then args.TryGetValue(names(i), value)
                    _out.Write(CByte(&HAC))
                    _out.Write(CUShort(i))
                    WriteBVarChar(names(i))
                    _out.Write(CByte(1))
                    _out.Write(0)
                    _out.Write(CUShort(1))
                    WriteTypeInfo(types(i))
                    WriteValue(types(i), value)
                End If
            Next
            WriteDone(&HFE, 0, &HE0, 0)
        Catch ex As SqlError
            WriteError(ex)
            WriteDone(&HFE, &H2, &HE0, 0)
        End Try
    End Sub
#End Region

#Region " Tokens "
    Private Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal rowCount As Long)
        _out.Write(token)
        _out.Write(CUShort(status))
        _out.Write(CUShort(command))
        _out.Write(rowCount)
    End Sub

    Private Sub WriteError(ByVal ex As SqlError)
        Dim server As String = "standin"
        _out.Write(CByte(&HAA))
        _out.Write(CUShort(4 + 1 + 1 + 2 + ex.Message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        _out.Write(ex.Number)
        _out.Write(CByte(1))
        _out.Write(CByte(16))
        _out.Write(CUShort(ex.Message.Length))
        _out.Write(Encoding.Unicode.GetBytes(ex.Message))
        WriteBVarChar(server)
        WriteBVarChar(String.Empty)
        _out.Write(1)
    End Sub

    Private Sub WriteBVarChar(ByVal text As String)
        _out.Write(CByte(text.Length))
        _out.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteResultSet(ByVal rs As ResultSet)
        _out.Write(CByte(&H81))
        _out.Write(CUShort(rs.Names.Length))
        For i As Integer = 0 To rs.Names.Length - 1
            _out.Write(0)
            _out.Write(CUShort(1))
            WriteTypeInfo(rs.Types(i))
            WriteBVarChar(rs.Names(i))
        Next
        For Each row As Object() In rs.Rows
            _out.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                WriteValue(rs.Types(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteTypeInfo(ByVal type As SqlType)
        Select Case type
            Case SqlType.NVarChar
                _out.Write(CByte(&HE7))
                _out.Write(CUShort(8000))
                _out.Write(Collation)
            Case SqlType.Int
                _out.Write(New Byte() {&H26, 4})
            Case SqlType.Bit
                _out.Write(New Byte() {&H68, 1})
            Case SqlType.DateTime
                _out.Write(New Byte() {&H6F, 8})
            Case SqlType.UniqueIdentifier
                _out.Write(New Byte() {&H24, 16})
        End Select
    End Sub

    Private Sub WriteValue(ByVal type As SqlType, ByVal value As Object)
        If value Is Nothing OrElse TypeOf value Is DBNull Then
            If type = SqlType.NVarChar Then _out.Write(CUShort(&HFFFF)) Else _out.Write(CByte(0))
            Return
        End If
        Select Case type
            Case SqlType.NVarChar
                Dim bytes() As Byte = Encoding.Unicode.GetBytes(CStr(value))
                _out.Write(CUShort(bytes.Length))
                _out.Write(bytes)
            Case SqlType.Int
                _out.Write(CByte(4))
                _out.Write(CInt(value))
            Case SqlType.Bit
                _out.Write(CByte(1))
                _out.Write(CByte(If(CBool(value), 1, 0)))
            Case SqlType.DateTime
                Dim d As Date = CDate(value)
                Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                Dim days As Integer = (d.Date - BaseDate).Days
                If ticks >= 25920000 Then
                    days += 1
                    ticks = 0
                End If
                _out.Write(CByte(8))
                _out.Write(days)
                _out.Write(CUInt(ticks))
            Case SqlType.UniqueIdentifier
                _out.Write(CByte(16))
                _out.Write(CType(value, Guid).ToByteArray())
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Reads RPC parameter values of the types SqlClient sends for the membership calls.
    ''' </summary>
    Private Class PayloadReader
        Private ReadOnly _data() As Byte
        Public Position As Integer

        Public Sub New(ByVal data() As Byte)
            _data = data
        End Sub

        Public Function ReadByte() As Byte
            Position += 1
            Return _data(Position - 1)
        End Function

        Public Function ReadUInt16() As Integer
            Position += 2
            Return BitConverter.ToUInt16(_data, Position - 2)
        End Function

        Public Function ReadBytes(ByVal count As Integer) As Byte()
            Dim bytes(count - 1) As Byte
            Array.Copy(_data, Position, bytes, 0, count)
            Position += count
            Return bytes
        End Function

        Public Function ReadUnicode(ByVal chars As Integer) As String
            Return Encoding.Unicode.GetString(ReadBytes(chars * 2))
        End Function

        ''' <summary>
        ''' TYPE_INFO then the value; NULL comes back as Nothing.
        ''' </summary>
        Public Function ReadValue(ByRef type As SqlType) As Object
            Dim tdsType As Byte = ReadByte()
            Select Case tdsType
                Case &HE7, &HEF, &HA7, &HAF
                    type = SqlType.NVarChar
                    Dim maxLength As Integer = ReadUInt16()
                    ReadBytes(5)
                    Dim bytes() As Byte = If(maxLength = &HFFFF, ReadPlp(), ReadShortBytes())
                    If bytes Is Nothing Then Return Nothing
                    If tdsType = &HE7 OrElse tdsType = &HEF Then Return Encoding.Unicode.GetString(bytes)
                    ' Single-byte character parameters are decoded with Encoding.Default, not with
                    ' the code page of the collation sent alongside them as SQL Server does.
                    Return Encoding.Default.GetString(bytes)
                Case &H26, &H68, &H6F, &H24
                    type = If(tdsType = &H26, SqlType.Int, If(tdsType = &H68, SqlType.Bit, If(tdsType = &H6F, SqlType.DateTime, SqlType.UniqueIdentifier)))
                    ReadByte()
                    Dim length As Integer = ReadByte()
                    If length = 0 Then Return Nothing
                    Dim bytes() As Byte = ReadBytes(length)
                    Select Case type
                        Case SqlType.Int
                            If length = 8 Then Return CInt(BitConverter.ToInt64(bytes, 0))
                            If length = 2 Then Return CInt(BitConverter.ToInt16(bytes, 0))
                            If length = 1 Then Return CInt(bytes(0))
                            Return BitConverter.ToInt32(bytes, 0)
                        Case SqlType.Bit
                            Return bytes(0) <> 0
                        Case SqlType.DateTime
                            If length = 4 Then Return BaseDate.AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2))
                            Return BaseDate.AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytes, 4) / 0.3))
                        Case Else
                            Return New Guid(bytes)
                    End Select
                Case Else
                    Throw New SqlError(8016, String.Format("Parameter type 0x{0:X2} is not supported by the stand-in.", tdsType))
            End Select
        End Function

        Private Function ReadShortBytes() As Byte()
            Dim length As Integer = ReadUInt16()
            If length = &HFFFF Then Return Nothing
            Return ReadBytes(length)
        End Function

        ''' <summary>
        ''' A partially length-prefixed value: total length, then chunks up to a zero chunk.
        ''' </summary>
        Private Function ReadPlp() As Byte()
            Dim total As Long = BitConverter.ToInt64(ReadBytes(8), 0)
            If total = -1 Then Return Nothing
            Dim value As New MemoryStream
            Do
                Dim chunk As Integer = BitConverter.ToInt32(ReadBytes(4), 0)
                If chunk = 0 Then Exit Do
                value.Write(ReadBytes(chunk), 0, chunk)
            Loop
            Return value.ToArray()
        End Function
    End Class

End Class
End Namespace
