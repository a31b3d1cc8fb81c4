' Part of the SQL Server stand-in: the TDS tokens it answers with, and the values it reads and
' writes (nvarchar, int, bigint, bit, float, decimal, datetime, nulls).
Imports System.IO
Imports System.Text

Friend Enum ColumnKind
    NVarChar
    Int
    BigInt
    Bit
    Float
    DateTime
End Enum

Friend Class TdsWriter
    Private ReadOnly buffer As New MemoryStream
    Private ReadOnly w As New BinaryWriter(buffer)
    ' LCID 1033, case-insensitive, sort id 52
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub Bytes(ParamArray ByVal values As Byte())
        w.Write(values)
    End Sub

    Public Sub Token(ByVal value As Byte)
        w.Write(value)
    End Sub

    Public Sub Int(ByVal value As Integer)
        w.Write(value)
    End Sub

    Private Sub BVarChar(ByVal value As String)
        w.Write(CByte(value.Length))
        w.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>The body written so far, cut into TDS packets of the given type.</summary>
    Public Function Packets(ByVal type As Byte) As List(Of Byte())
        Dim data = buffer.ToArray()
        Dim result As New List(Of Byte())
        Dim offset = 0
        Dim id = 1
        Do
            Dim size = Math.Min(4096 - 8, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = type
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(5) = 51
            packet(6) = CByte(id And &HFF)
            Array.Copy(data, offset, packet, 8, size)
            result.Add(packet)
            offset += size
            id += 1
            If last Then Exit Do
        Loop
        Return result
    End Function

    Public Sub Done(ByVal status As Integer, ByVal rowCount As Long, Optional ByVal tokenType As Byte = &HFD)
        w.Write(tokenType)
        w.Write(CUShort(status))
        w.Write(CUShort(&HC1))
        w.Write(rowCount)
    End Sub

    Public Sub Err(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        Dim server = "SqlServerStandIn"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server)
        BVarChar("")
        w.Write(1)
    End Sub

    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2))
        w.Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChangeCollation()
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + Collation.Length + 1))
        w.Write(CByte(7))
        w.Write(CByte(Collation.Length))
        w.Write(Collation)
        w.Write(CByte(0))
    End Sub

    Public Sub LoginAck()
        Dim name = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(name)
        w.Write(New Byte() {11, 0, 0, 0})
    End Sub

    Public Sub ColMetadata(ByVal names As String(), ByVal kinds As ColumnKind())
        w.Write(CByte(&H81))
        w.Write(CUShort(names.Length))
        For c = 0 To names.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(c)
                Case ColumnKind.NVarChar : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                Case ColumnKind.Int : w.Write(New Byte() {&H26, 4})
                Case ColumnKind.BigInt : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
            End Select
            BVarChar(names(c))
        Next
    End Sub

    Public Sub Row(ByVal values As Object(), ByVal kinds As ColumnKind())
        w.Write(CByte(&HD1))
        For c = 0 To values.Length - 1
            Dim v = values(c)
            If kinds(c) = ColumnKind.NVarChar Then
                If v Is Nothing Then
                    w.Write(CUShort(&HFFFF))
                Else
                    Dim text = Encoding.Unicode.GetBytes(TdsValue.AsText(v))
                    w.Write(CUShort(Math.Min(text.Length, 8000)))
                    w.Write(text, 0, Math.Min(text.Length, 8000))
                End If
            ElseIf v Is Nothing Then
                w.Write(CByte(0))
            Else
                Select Case kinds(c)
                    Case ColumnKind.Int : w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                    Case ColumnKind.BigInt : w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                    Case ColumnKind.Bit : w.Write(CByte(1)) : w.Write(If(Convert.ToBoolean(v), CByte(1), CByte(0)))
                    Case ColumnKind.Float : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                    Case ColumnKind.DateTime
                        Dim d = If(TypeOf v Is Date, CDate(v), Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture))
                        w.Write(CByte(8))
                        w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                        w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
                End Select
            End If
        Next
    End Sub
End Class

Friend Module TdsValue
    ''' <summary>Reads a parameter's TYPE_INFO and value from an RPC request.</summary>
    Public Function Read(ByVal r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF ' nvarchar, varchar, nchar, char
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                Dim unicode = (type = &HE7 OrElse type = &HEF)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                    If data Is Nothing Then Return Nothing
                Else
                    Dim length = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    data = r.ReadBytes(length)
                End If
                Return If(unicode, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
            Case &H26, &H68, &H6D, &H6F ' intn, bitn, fltn, datetimen
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim data = r.ReadBytes(length)
                Select Case type
                    Case &H26
                        Return If(length = 1, CLng(data(0)), If(length = 2, CLng(BitConverter.ToInt16(data, 0)), If(length = 4, CLng(BitConverter.ToInt32(data, 0)), BitConverter.ToInt64(data, 0))))
                    Case &H68 : Return data(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case Else
                        If length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(data, 4) * TimeSpan.TicksPerSecond / 300.0 / 10000.0)) * 10000)
                End Select
            Case &H6A, &H6C ' decimal, numeric
                r.ReadByte()
                r.ReadByte()
                Dim scale = r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim positive = r.ReadByte() = 1
                Dim magnitude = r.ReadBytes(length - 1).Reverse().Aggregate(0D, Function(acc, b) acc * 256D + b)
                Return If(positive, 1D, -1D) * magnitude / CDec(Math.Pow(10, scale))
            Case Else
                Throw New NotSupportedException("Parameter type " & type)
        End Select
    End Function

    Private Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function

    ''' <summary>The value as SQLite keeps it: datetimes as text, bits as 0 or 1.</summary>
    Public Function ToSqlite(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is Date OrElse TypeOf value Is Boolean Then Return AsText(value)
        Return value
    End Function

    Public Function AsText(ByVal value As Object) As String
        If TypeOf value Is Date Then
            Dim d = CDate(value)
            Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Globalization.CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A result column's TDS type, from its declared type or else from a value.</summary>
    Public Function Kind(ByVal declared As String, ByVal sample As Object) As ColumnKind
        declared = If(declared, "").ToUpperInvariant()
        If declared.StartsWith("BIGINT") Then Return ColumnKind.BigInt
        If declared.StartsWith("INT") OrElse declared.StartsWith("SMALLINT") OrElse declared.StartsWith("TINYINT") Then Return ColumnKind.Int
        If declared.StartsWith("BIT") Then Return ColumnKind.Bit
        If declared.StartsWith("DATETIME") OrElse declared = "DATE" Then Return ColumnKind.DateTime
        If declared.StartsWith("FLOAT") OrElse declared.StartsWith("REAL") OrElse declared.StartsWith("DECIMAL") OrElse declared.StartsWith("NUMERIC") Then Return ColumnKind.Float
        If declared = "" Then
            If TypeOf sample Is Long OrElse TypeOf sample Is Integer Then Return ColumnKind.BigInt
            If TypeOf sample Is Double Then Return ColumnKind.Float
        End If
        Return ColumnKind.NVarChar
    End Function
End Module
