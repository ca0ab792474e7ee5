' Stand-in for SQL Server: one client connection, as Mono's SqlClient speaks TDS 7.4 to it.

Class TdsSession
    Private ReadOnly tcp As TcpClient
    Private ReadOnly stream As NetworkStream
    Private intPacketSize As Integer = 4096
    Private strLoginDb As String = "master"
    Private strTranDb As String
    Private dsTran As DataSet
    Private lngTranId As Long

    Public Database As String = "master"
    Public FmtOnly As Boolean
    Public BulkTable As String
    ''' <summary>DONE for a batch, DONEINPROC inside sp_executesql.</summary>
    Public DoneToken As Integer = &HFD
    Public Out As New TdsWriter

    Sub New(ByVal client As TcpClient)
        tcp = client
        stream = client.GetStream()
    End Sub

    ReadOnly Property TranCount As Integer
        Get
            ' The count is never above 1, because a new BEGIN first rolls back the open
            ' transaction, whereas SQL Server nests transactions and counts each level.
            Return If(dsTran Is Nothing, 0, 1)
        End Get
    End Property

    Sub Run()
        Try
            Do
                Dim bytType As Byte, bolReset As Boolean
                Dim msg As Byte() = ReadMessage(bytType, bolReset)
                If msg Is Nothing Then Exit Do
                If bolReset Then
                    SyncLock Store.Lock
                        Rollback()
                    End SyncLock
                    Database = strLoginDb : FmtOnly = False : BulkTable = Nothing
                    Out.EnvChangeBytes(18, {}, {})
                End If
                Dim r As New TdsReader(msg)
                Select Case bytType
                    Case 18 : Prelogin()
                    Case 16 : Login(r)
                    Case 1 : Batch(r)
                    Case 3 : Rpc(r)
                    Case 14 : TransactionRequest(r)
                    Case 7 : BulkLoad(r)
                    Case 6 : Out.Done(&HFD, &H20, 0)
                End Select
                Send()
            Loop
        Catch ex As Exception
            Console.WriteLine("Conexion terminada: " & ex.Message)
        Finally
            SyncLock Store.Lock
                Rollback()
            End SyncLock
            tcp.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef bytType As Byte, ByRef bolReset As Boolean) As Byte()
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        bolReset = False
        Do
            If Not ReadExact(hdr) Then Return Nothing
            bytType = hdr(0)
            If (hdr(1) And &H18) <> 0 Then bolReset = True
            Dim body((hdr(2) * 256 + hdr(3)) - 9) As Byte
            If Not ReadExact(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (hdr(1) And 1) <> 0
        Return ms.ToArray()
    End Function

    Private Function ReadExact(ByVal buf As Byte()) As Boolean
        Dim intGot As Integer = 0
        While intGot < buf.Length
            Dim n As Integer = stream.Read(buf, intGot, buf.Length - intGot)
            If n <= 0 Then Return False
            intGot += n
        End While
        Return True
    End Function

    ''' <summary>Sends what Out holds as tabular-result packets of the agreed size.</summary>
    Private Sub Send()
        Dim data As Byte() = Out.Data.ToArray()
        Out = New TdsWriter
        Dim intPos As Integer = 0, intId As Integer = 1
        While intPos < data.Length
            Dim n As Integer = Math.Min(intPacketSize - 8, data.Length - intPos)
            Dim bolLast As Boolean = intPos + n = data.Length
            ' The SPID field is always 51, whereas SQL Server puts the session's own id there.
            stream.Write({4, CByte(If(bolLast, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(intId And 255), 0}, 0, 8)
            stream.Write(data, intPos, n)
            intPos += n : intId += 1
        End While
    End Sub

    ''' <summary>VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT, THREADID, MARS.</summary>
    Private Sub Prelogin()
        Dim opts As Byte()() = {New Byte() {13, 0, 15, 161, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim intOffset As Integer = opts.Length * 5 + 1
        For k As Integer = 0 To opts.Length - 1
            Out.B(k) : Out.B(intOffset >> 8) : Out.B(intOffset) : Out.B(0) : Out.B(opts(k).Length)
            intOffset += opts(k).Length
        Next
        Out.B(&HFF)
        For Each opt As Byte() In opts
            Out.Bytes(opt)
        Next
    End Sub

    ''' <summary>Any password is taken; the login database must exist.</summary>
    Private Sub Login(ByVal r As TdsReader)
        Dim intSize As Integer = BitConverter.ToInt32(r.Data, 8)
        r.Pos = BitConverter.ToUInt16(r.Data, 68)
        Dim strDb As String = r.Text(BitConverter.ToUInt16(r.Data, 70))
        If strDb = "" Then strDb = "master"
        SyncLock Store.Lock
            If Not Store.Databases.ContainsKey(strDb) Then
                Out.Error(4060, 11, "Cannot open database """ & strDb & """ requested by the login. The login failed.")
                Out.Done(&HFD, 2, 0)
                Return
            End If
            strDb = Store.Databases(strDb).Name
        End SyncLock
        strLoginDb = strDb : Database = strDb
        Out.EnvChange(1, strDb, "master")
        Out.EnvChangeBytes(7, SqlType.Collation, {})
        Out.EnvChange(2, "us_english", "")
        If intSize > 0 Then Out.EnvChange(4, CStr(intSize), CStr(intPacketSize))
        Out.Token(&HAD, Sub(w)
                            w.B(1) : w.Bytes({&H74, 0, 0, 4}) : w.BVarchar("Microsoft SQL Server") : w.Bytes({13, 0, 15, 161})
                        End Sub)
        Out.Done(&HFD, 0, 0)
        Send()
        If intSize > 0 Then intPacketSize = intSize
    End Sub

    Private Sub Batch(ByVal r As TdsReader)
        r.SkipHeaders()
        Dim strSql As String = r.Text((r.Data.Length - r.Pos) \ 2)
        Console.WriteLine("SQL: " & strSql)
        DoneToken = &HFD
        Out.Done(&HFD, If(Run(strSql, Nothing), 0, 2), 0)
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the named values.</summary>
    Private Sub Rpc(ByVal r As TdsReader)
        r.SkipHeaders()
        Dim intNameLen As Integer = r.U16()
        Dim strProc As String = If(intNameLen = &HFFFF, "#" & r.U16(), r.Text(intNameLen))
        r.U16()
        Dim values As New List(Of Object)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.Pos < r.Data.Length
            Dim strName As String = r.BVarchar()
            r.B()
            Dim v As Object = r.Value(r.TypeInfo())
            values.Add(v)
            If strName <> "" Then params(strName) = v
        End While
        DoneToken = &HFF
        Dim bolOk As Boolean
        ' Only sp_executesql, by name or by its id 10, is run. Every other procedure, sp_prepare
        ' and sp_execute included, gets error 2812 here, while SQL Server runs them.
        If strProc = "#10" OrElse strProc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Console.WriteLine("RPC: " & CStr(values(0)) & " " & String.Join(", ", params.Select(Function(p) p.Key & "=" & CStr(p.Value))))
            bolOk = Run(CStr(values(0)), params)
        Else
            Out.Error(2812, 16, "Could not find stored procedure '" & strProc & "'.")
        End If
        Out.B(&H79) : Out.I32(0)
        Out.Done(&HFE, If(bolOk, 0, 2), 0)
    End Sub

    ''' <summary>Runs a batch under the store's lock; an error becomes an ERROR token.</summary>
    Private Function Run(ByVal strSql As String, ByVal params As Dictionary(Of String, Object)) As Boolean
        Return Guard(Sub()
                         Dim ctx As New Ctx With {.Session = Me, .Params = params}
                         Call New SqlParser(strSql).ParseBatch().ForEach(Sub(st) st(ctx))
                     End Sub)
    End Function

    Private Function Guard(ByVal body As Action) As Boolean
        Try
            SyncLock Store.Lock
                body()
            End SyncLock
            Return True
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Out.Error(If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000), 16, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>BEGIN, COMMIT and ROLLBACK; a begun transaction keeps a copy of the database to go back to.</summary>
    Private Sub TransactionRequest(ByVal r As TdsReader)
        r.SkipHeaders()
        Dim intRequest As Integer = r.U16()
        SyncLock Store.Lock
            Select Case intRequest
                Case 5
                    Rollback()
                    lngTranId += 1
                    strTranDb = Database
                    ' BEGIN keeps a copy of the whole database and ROLLBACK puts that copy back,
                    ' so changes other sessions made to it in between are undone too, whereas SQL
                    ' Server undoes only this transaction's own work.
                    dsTran = Store.Find(Database).Data.Copy()
                    Out.EnvChangeBytes(8, BitConverter.GetBytes(lngTranId), {})
                Case 7
                    dsTran = Nothing
                    Out.EnvChangeBytes(9, {}, BitConverter.GetBytes(lngTranId))
                Case 8
                    Rollback()
                    Out.EnvChangeBytes(10, {}, BitConverter.GetBytes(lngTranId))
            End Select
        End SyncLock
        Out.Done(&HFD, 0, 0)
    End Sub

    Private Sub Rollback()
        If dsTran IsNot Nothing AndAlso Store.Databases.ContainsKey(strTranDb) Then Store.Databases(strTranDb).Data = dsTran
        dsTran = Nothing
    End Sub

    ''' <summary>The rows after an INSERT BULK: COLMETADATA, then ROW tokens; missing identity values are numbered here.</summary>
    Private Sub BulkLoad(ByVal r As TdsReader)
        Dim intRows As Integer = 0
        Dim bolOk As Boolean = Guard(Sub()
                                         If BulkTable Is Nothing OrElse r.B() <> &H81 Then Throw New SqlError(4804, "The bulk load has no INSERT BULK before it.")
                                         Dim dt As DataTable = Store.Find(Database).Data.Tables(BulkTable)
                                         Dim cols As New List(Of String), types As New List(Of SqlType)
                                         For k As Integer = 1 To r.U16()
                                             r.I32() : r.U16()
                                             types.Add(r.TypeInfo())
                                             cols.Add(r.BVarchar())
                                         Next
                                         Dim colId As DataColumn = Store.IdentityColumn(dt)
                                         While r.B() = &HD1
                                             Dim dr As DataRow = dt.NewRow()
                                             For k As Integer = 0 To cols.Count - 1
                                                 dr(cols(k)) = r.Value(types(k))
                                             Next
                                             If colId IsNot Nothing AndAlso Not cols.Contains(colId.ColumnName) Then dr(colId) = Store.NextIdentity(colId)
                                             dt.Rows.Add(dr)
                                             intRows += 1
                                         End While
                                         dt.AcceptChanges()
                                     End Sub)
        BulkTable = Nothing
        Out.Done(&HFD, If(bolOk, &H10, 2), intRows)
    End Sub
End Class
