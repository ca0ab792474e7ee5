' Stand-in for SQL Server: the TDS pieces it needs, SQL types, a token writer and a reader of
' the types and values that the client sends.

''' <summary>
''' A column's SQL type, as text ("decimal(18,2)", "char(1)") or from a DataColumn, whose
''' extended property SqlType holds it when the type alone does not say it.
''' </summary>
Class SqlType
    Public Kind As String
    ''' <summary>The TDS type byte, for a type read from the client.</summary>
    Public Code As Integer
    Public Length As Integer
    Public Precision As Integer = 18
    Public Scale As Integer
    ''' <summary>A NOT NULL int, bit or datetime goes as the fixed-length type, as SQL Server sends it.</summary>
    Public Nullable As Boolean = True

    ''' <summary>
    ''' Every text column and every collation ENVCHANGE goes out with this one fixed collation,
    ''' whereas SQL Server reports the collation each column and database actually has.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Const CollationName As String = "SQL_Latin1_General_CP1_CI_AS"
    Public Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    Shared Function Parse(ByVal strType As String) As SqlType
        Dim parts As String() = strType.ToLowerInvariant().Split({"("c, ","c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim t As New SqlType With {.Kind = parts(0).Trim()}
        If t.Kind = "decimal" OrElse t.Kind = "numeric" Then
            t.Kind = "decimal"
            If parts.Length > 1 Then t.Precision = CInt(parts(1))
            If parts.Length > 2 Then t.Scale = CInt(parts(2))
        ElseIf parts.Length > 1 Then
            t.Length = CInt(parts(1))
        End If
        Return t
    End Function

    Shared Function OfColumn(ByVal col As DataColumn) As SqlType
        Dim strType As String = "varbinary(" & If(col.MaxLength > 0, col.MaxLength, 8000) & ")"
        Select Case Type.GetTypeCode(col.DataType)
            Case TypeCode.Int32 : strType = "int"
            Case TypeCode.Decimal : strType = "decimal(18,2)"
            Case TypeCode.DateTime : strType = "datetime"
            Case TypeCode.Boolean : strType = "bit"
            Case TypeCode.String : strType = "nvarchar(" & If(col.MaxLength > 0, col.MaxLength, 4000) & ")"
        End Select
        If col.ExtendedProperties.ContainsKey("SqlType") Then strType = CStr(col.ExtendedProperties("SqlType"))
        Dim t As SqlType = Parse(strType)
        t.Nullable = col.AllowDBNull
        Return t
    End Function

    ''' <summary>Bytes of a decimal value on the wire, sign byte included.</summary>
    Function DecimalSize() As Integer
        Return If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
    End Function

    Sub WriteInfo(ByVal w As TdsWriter)
        Select Case Kind
            Case "int" : w.B(If(Nullable, &H26, &H38)) : If Nullable Then w.B(4)
            Case "bit" : w.B(If(Nullable, &H68, &H32)) : If Nullable Then w.B(1)
            Case "datetime" : w.B(If(Nullable, &H6F, &H3D)) : If Nullable Then w.B(8)
            Case "decimal" : w.B(&H6A) : w.B(DecimalSize()) : w.B(Precision) : w.B(Scale)
            Case "char" : w.B(&HAF) : w.U16(Length) : w.Bytes(Collation)
            Case "varchar" : w.B(&HA7) : w.U16(Length) : w.Bytes(Collation)
            Case "nvarchar" : w.B(&HE7) : w.U16(Length * 2) : w.Bytes(Collation)
            Case Else : w.B(&HA5) : w.U16(Length)
        End Select
    End Sub

    Sub WriteValue(ByVal w As TdsWriter, ByVal v As Object)
        Dim bolNull As Boolean = v Is Nothing OrElse IsDBNull(v)
        Select Case Kind
            Case "int", "bit", "datetime", "decimal"
                If bolNull Then w.B(0) : Return
                Select Case Kind
                    Case "int"
                        If Nullable Then w.B(4)
                        w.I32(CInt(v))
                    Case "bit"
                        If Nullable Then w.B(1)
                        w.B(If(CBool(v), 1, 0))
                    Case "datetime"
                        Dim d As Date = CDate(v)
                        If Nullable Then w.B(8)
                        w.I32(CInt((d.Date - #1/1/1900#).TotalDays))
                        w.I32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim dec As Decimal = Math.Round(CDec(v), Scale)
                        Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(dec) * CDec(10 ^ Scale)))
                        w.B(DecimalSize()) : w.B(If(dec < 0, 0, 1))
                        For i As Integer = 0 To (DecimalSize() - 1) \ 4 - 1
                            w.I32(If(i < 3, bits(i), 0))
                        Next
                End Select
            Case Else
                If bolNull Then w.U16(&HFFFF) : Return
                Dim data As Byte()
                Select Case Kind
                    Case "char" : data = Ansi.GetBytes(CStr(v).PadRight(Length))
                    Case "varchar" : data = Ansi.GetBytes(CStr(v))
                    Case "nvarchar" : data = Encoding.Unicode.GetBytes(CStr(v))
                    Case Else : data = CType(v, Byte())
                End Select
                w.U16(data.Length) : w.Bytes(data)
        End Select
    End Sub
End Class

''' <summary>Builds a TDS message: numbers little-endian, text as UTF-16.</summary>
Class TdsWriter
    Public ReadOnly Data As New MemoryStream

    Sub B(ByVal v As Integer)
        Data.WriteByte(CByte(v And &HFF))
    End Sub
    Sub U16(ByVal v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Sub I32(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Sub I64(ByVal v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Sub Bytes(ByVal a As Byte())
        Data.Write(a, 0, a.Length)
    End Sub
    Sub BVarchar(ByVal s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub UsVarchar(ByVal s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token whose body starts with its length as two bytes.</summary>
    Sub Token(ByVal bytToken As Integer, ByVal body As Action(Of TdsWriter))
        Dim w As New TdsWriter
        body(w)
        B(bytToken) : U16(CInt(w.Data.Length)) : Bytes(w.Data.ToArray())
    End Sub

    Sub EnvChange(ByVal intType As Integer, ByVal strNew As String, ByVal strOld As String)
        Token(&HE3, Sub(w)
                        w.B(intType) : w.BVarchar(strNew) : w.BVarchar(strOld)
                    End Sub)
    End Sub

    Sub EnvChangeBytes(ByVal intType As Integer, ByVal bytNew As Byte(), ByVal bytOld As Byte())
        Token(&HE3, Sub(w)
                        w.B(intType) : w.B(bytNew.Length) : w.Bytes(bytNew) : w.B(bytOld.Length) : w.Bytes(bytOld)
                    End Sub)
    End Sub

    Sub Done(ByVal bytToken As Integer, ByVal intStatus As Integer, ByVal lngCount As Long)
        ' CurCmd is always written as 0 here, whereas SQL Server fills it with the kind of
        ' statement that finished, such as SELECT.
        B(bytToken) : U16(intStatus) : U16(0) : I64(lngCount)
    End Sub

    Sub [Error](ByVal intNumber As Integer, ByVal intClass As Integer, ByVal strMsg As String)
        Token(&HAA, Sub(w)
                        ' State is always 1, the server name always "SqlServer", the procedure
                        ' name empty and the line number 1, whereas SQL Server sends its own
                        ' instance name, the procedure the error came from and the line in the
                        ' batch.
                        w.I32(intNumber) : w.B(1) : w.B(intClass) : w.UsVarchar(strMsg)
                        w.BVarchar("SqlServer") : w.BVarchar("") : w.I32(1)
                    End Sub)
    End Sub

    ''' <summary>COLMETADATA and ROW tokens of a table, the rows left out when bolSchemaOnly.</summary>
    Sub ResultSet(ByVal dt As DataTable, ByVal bolSchemaOnly As Boolean)
        Dim types As SqlType() = dt.Columns.Cast(Of DataColumn)().Select(Function(c) SqlType.OfColumn(c)).ToArray()
        B(&H81) : U16(dt.Columns.Count)
        For i As Integer = 0 To dt.Columns.Count - 1
            Dim col As DataColumn = dt.Columns(i)
            I32(0)
            U16(If(col.AllowDBNull, 1, 0) Or If(col.AutoIncrement, &H10, &H8))
            types(i).WriteInfo(Me)
            BVarchar(col.ColumnName)
        Next
        If bolSchemaOnly Then Return
        For Each dr As DataRow In dt.Rows
            B(&HD1)
            For i As Integer = 0 To dt.Columns.Count - 1
                types(i).WriteValue(Me, dr(i))
            Next
        Next
    End Sub
End Class

''' <summary>Reads a client message: numbers, text, and the types and values of parameters and bulk rows.</summary>
Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Sub New(ByVal bytData As Byte())
        Data = bytData
    End Sub

    Function B() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Function Bytes(ByVal intCount As Integer) As Byte()
        Dim a(intCount - 1) As Byte
        Array.Copy(Data, Pos, a, 0, intCount)
        Pos += intCount
        Return a
    End Function
    Function Text(ByVal intChars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(intChars * 2))
    End Function
    Function BVarchar() As String
        Return Text(B())
    End Function

    ''' <summary>Skips ALL_HEADERS, keeping the transaction descriptor out of it.</summary>
    Sub SkipHeaders()
        Dim intTotal As Integer = I32()
        Pos += intTotal - 4
    End Sub

    ''' <summary>A TYPE_INFO: the type byte, and the length it gives (negative for a fixed length).</summary>
    Function TypeInfo() As SqlType
        Dim t As New SqlType With {.Code = B()}
        Select Case t.Code
            Case &H26, &H68, &H6D, &H6E, &H6F : t.Length = B()
            Case &H6A, &H6C : t.Length = B() : t.Precision = B() : t.Scale = B()
            Case &HE7, &HA7, &HAF, &HEF : t.Length = U16() : Pos += 5
            Case &HA5, &HAD : t.Length = U16()
            Case &H30, &H32 : t.Length = -1
            Case &H34 : t.Length = -2
            Case &H38 : t.Length = -4
            Case &H3D, &H3E, &H7F : t.Length = -8
            ' Any type byte not listed, such as uniqueidentifier or datetime2, throws here, while
            ' SQL Server accepts those types from the client.
            Case Else : Throw New InvalidDataException("Tipo TDS no soportado " & t.Code)
        End Select
        Return t
    End Function

    Function Value(ByVal t As SqlType) As Object
        Dim intType As Integer = t.Code
        Dim intLen As Integer
        If t.Length < 0 Then
            intLen = -t.Length
        ElseIf intType >= &HA5 Then
            If t.Length = &HFFFF Then Return PlpValue(intType)
            intLen = U16()
            If intLen = &HFFFF Then Return DBNull.Value
        Else
            intLen = B()
            If intLen = 0 Then Return DBNull.Value
            ' Mono's SqlClient writes a decimal as a sign and four words, whatever length it names.
            If intType = &H6A OrElse intType = &H6C Then intLen = 17
        End If
        Dim intStart As Integer = Pos
        Pos += intLen
        Select Case intType
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case intLen
                    Case 1 : Return CInt(Data(intStart))
                    Case 2 : Return CInt(BitConverter.ToInt16(Data, intStart))
                    Case 4 : Return BitConverter.ToInt32(Data, intStart)
                End Select
                Return BitConverter.ToInt64(Data, intStart)
            Case &H32, &H68 : Return Data(intStart) <> 0
            Case &H6D, &H6E, &H3E : Return If(intLen = 4, CDbl(BitConverter.ToSingle(Data, intStart)), BitConverter.ToDouble(Data, intStart))
            Case &H6F, &H3D
                If intLen = 4 Then Return #1/1/1900#.AddDays(BitConverter.ToUInt16(Data, intStart)).AddMinutes(BitConverter.ToUInt16(Data, intStart + 2))
                Return #1/1/1900#.AddDays(BitConverter.ToInt32(Data, intStart)).AddMilliseconds(Math.Round(BitConverter.ToInt32(Data, intStart + 4) / 0.3))
            Case &H6A, &H6C
                Dim bits(3) As Integer
                For i As Integer = 0 To Math.Min(3, (intLen - 1) \ 4) - 1
                    bits(i) = BitConverter.ToInt32(Data, intStart + 1 + i * 4)
                Next
                Return New Decimal(bits(0), bits(1), bits(2), Data(intStart) = 0, CByte(t.Scale))
            Case &HE7, &HEF : Return Encoding.Unicode.GetString(Data, intStart, intLen)
            Case &HA7, &HAF : Return SqlType.Ansi.GetString(Data, intStart, intLen)
        End Select
        Return Data.Skip(intStart).Take(intLen).ToArray()
    End Function

    ''' <summary>A (max) value: its length, then chunks until one of length 0.</summary>
    Private Function PlpValue(ByVal intType As Integer) As Object
        If BitConverter.ToInt64(Data, Pos) = -1 Then Pos += 8 : Return DBNull.Value
        Pos += 8
        Dim ms As New MemoryStream
        Do
            Dim intChunk As Integer = I32()
            If intChunk = 0 Then Exit Do
            ms.Write(Bytes(intChunk), 0, intChunk)
        Loop
        If intType = &HE7 Then Return Encoding.Unicode.GetString(ms.ToArray())
        If intType = &HA7 Then Return SqlType.Ansi.GetString(ms.ToArray())
        Return ms.ToArray()
    End Function
End Class
