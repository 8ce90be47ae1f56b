' Part of the SQL Server stand-in (hands everything on to PostgreSQL): reading the client's TDS messages and
' writing the server's token stream (TDS 7.4 as SqlClient speaks it, little-endian unless said otherwise).
Imports System.Data.SqlTypes

''' <summary>Reads one TDS message held in memory.</summary>
Friend Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        Me.Data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property

    Public Function [Byte]() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function [UShort]() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function Int() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function [Long]() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    Public Function Unicode(chars As Integer) As String
        Pos += chars * 2
        Return Encoding.Unicode.GetString(Data, Pos - chars * 2, chars * 2)
    End Function

    ''' <summary>A little-endian unsigned integer of n bytes (dates and times).</summary>
    Public Function UIntN(n As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or Data(Pos + i)
        Next
        Pos += n
        Return v
    End Function

    ''' <summary>A partially length-prefixed value (max types): Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        If Me.Long() = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = Int()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>Builds a server response; Send cuts it into packets.</summary>
Friend Class TdsWriter
    Private ReadOnly _ms As New MemoryStream

    Public Sub [Byte](b As Integer)
        _ms.WriteByte(CByte(b And &HFF))
    End Sub

    Public Sub Bytes(b As Byte())
        _ms.Write(b, 0, b.Length)
    End Sub

    Public Sub [UShort](v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub Int(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub [Long](v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(s As String)
        s = If(s, "")
        [Byte](s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarChar(s As String)
        Me.UShort(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A value of a max type in one chunk; Nothing writes NULL.</summary>
    Public Sub Plp(b As Byte())
        If b Is Nothing Then
            Me.Long(-1)
            Return
        End If
        Me.Long(b.Length)
        If b.Length > 0 Then
            Int(b.Length)
            Bytes(b)
        End If
        Int(0)
    End Sub

    ''' <summary>A token that starts with its own 16-bit length.</summary>
    Public Sub LengthToken(token As Integer, body As TdsWriter)
        Dim b = body._ms.ToArray()
        [Byte](token)
        Me.UShort(b.Length)
        Bytes(b)
    End Sub

    Public Sub EnvChange(kind As Integer, newValue As String, oldValue As String)
        Dim b As New TdsWriter
        b.Byte(kind)
        b.BVarChar(newValue)
        b.BVarChar(oldValue)
        LengthToken(&HE3, b)
    End Sub

    Public Sub EnvChangeBinary(kind As Integer, newValue As Byte(), oldValue As Byte())
        Dim b As New TdsWriter
        b.Byte(kind)
        b.Byte(newValue.Length) : b.Bytes(newValue)
        b.Byte(oldValue.Length) : b.Bytes(oldValue)
        LengthToken(&HE3, b)
    End Sub

    ''' <summary>DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF).</summary>
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        [Byte](token)
        Me.UShort(status)
        Me.UShort(curCmd)
        Me.Long(count)
    End Sub

    Public Sub [Error](number As Integer, severity As Integer, message As String)
        Dim b As New TdsWriter
        b.Int(number)
        b.Byte(1)
        b.Byte(severity)
        b.UsVarChar(message)
        b.BVarChar("LORROZA-PG")
        b.BVarChar("")
        b.Int(1)
        LengthToken(&HAA, b)
    End Sub

    Public Sub Append(other As TdsWriter)
        other._ms.WriteTo(_ms)
    End Sub

    ''' <summary>Sends the response as packets of type 4 (tabular result).</summary>
    Public Sub Send(stream As Stream, packetSize As Integer)
        Dim data = _ms.ToArray()
        Dim room = packetSize - 8
        Dim offset = 0
        Dim id = 1
        Do
            Dim n = Math.Min(room, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = CByte(If(last, 1, 0))
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            p(6) = CByte(id And &HFF)
            Array.Copy(data, offset, p, 8, n)
            stream.Write(p, 0, p.Length)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    ' The collation sent with every character type: Latin1_General, case-insensitive (code page 1252).
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Shared Function DecimalBytes(v As SqlDecimal) As Byte()
        Dim b(16) As Byte
        b(0) = CByte(If(v.IsPositive, 1, 0))
        Dim d = v.Data
        For i = 0 To 3
            Array.Copy(BitConverter.GetBytes(d(i)), 0, b, 1 + i * 4, 4)
        Next
        Return b
    End Function
End Class
