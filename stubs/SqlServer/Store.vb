' Stand-in for SQL Server: the attached databases. A data file (standing for an MDF) is the
' database's tables as a DataSet written as XML with its schema; the log file holds nothing.

Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Sub New(ByVal intNumber As Integer, ByVal strMessage As String)
        MyBase.New(strMessage)
        Number = intNumber
    End Sub
End Class

Class Db
    Public Name As String
    Public Files As List(Of String)
    Public Data As DataSet
End Class

Module Store
    ''' <summary>Taken while a request runs, so one request at a time sees the databases.</summary>
    Public ReadOnly Lock As New Object
    Public ReadOnly Databases As New Dictionary(Of String, Db)(StringComparer.OrdinalIgnoreCase) From
        {{"master", New Db With {.Name = "master", .Files = New List(Of String), .Data = New DataSet("master")}}}

    Function Find(ByVal strName As String) As Db
        If Not Databases.ContainsKey(strName) Then Throw New SqlError(911, "Database '" & strName & "' does not exist. Make sure that the name is entered correctly.")
        Return Databases(strName)
    End Function

    Sub Attach(ByVal strName As String, ByVal files As List(Of String))
        If Databases.ContainsKey(strName) Then Throw New SqlError(1801, "Database '" & strName & "' already exists. Choose a different database name.")
        For Each strFile As String In files
            If Not File.Exists(strFile) Then Throw New SqlError(5120, "Unable to open the physical file """ & strFile & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
        Next
        Dim ds As New DataSet
        Try
            ds.ReadXml(files(0), XmlReadMode.ReadSchema)
        Catch ex As Exception
            Throw New SqlError(5172, "The header for file '" & files(0) & "' is not a valid database file header.")
        End Try
        Databases(strName) = New Db With {.Name = strName, .Files = files, .Data = ds}
    End Sub

    Sub Detach(ByVal strName As String)
        Dim db As Db = Find(strName)
        For Each dt As DataTable In db.Data.Tables
            Dim col As DataColumn = IdentityColumn(dt)
            If col IsNot Nothing Then col.ExtendedProperties("IdentCurrent") = If(CurrentIdentity(col), "").ToString()
        Next
        db.Data.WriteXml(db.Files(0), XmlWriteMode.WriteSchema)
        Databases.Remove(strName)
    End Sub

    ''' <summary>Forgets an attached database and deletes its files.</summary>
    Sub Drop(ByVal strName As String)
        Dim db As Db = Find(strName)
        Databases.Remove(strName)
        db.Files.ForEach(Sub(f) File.Delete(f))
    End Sub

    Function IdentityColumn(ByVal dt As DataTable) As DataColumn
        Return dt.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) c.AutoIncrement)
    End Function

    ''' <summary>
    ''' The last identity value given, Nothing when none was given since the table was made or
    ''' truncated. A data file without it counts from the highest value in the table.
    ''' </summary>
    Function CurrentIdentity(ByVal col As DataColumn) As Long?
        If col.ExtendedProperties.ContainsKey("IdentCurrent") Then
            Dim strCur As String = CStr(col.ExtendedProperties("IdentCurrent"))
            Return If(strCur = "", Nothing, CType(CLng(strCur), Long?))
        End If
        If col.Table.Rows.Count = 0 Then Return Nothing
        Return col.Table.Rows.Cast(Of DataRow)().Max(Function(r) CLng(r(col)))
    End Function

    ''' <summary>SQL Server's rule: the seed when none was given yet, else the last plus the step.</summary>
    Function NextIdentity(ByVal col As DataColumn) As Long
        Dim cur As Long? = CurrentIdentity(col)
        Dim lngNext As Long = If(cur.HasValue, cur.Value + col.AutoIncrementStep, col.AutoIncrementSeed)
        col.ExtendedProperties("IdentCurrent") = CStr(lngNext)
        Return lngNext
    End Function

    ''' <summary>DBCC CHECKIDENT RESEED: with no value given yet, the next row gets the new value itself.</summary>
    Sub Reseed(ByVal col As DataColumn, ByVal lngValue As Long)
        If CurrentIdentity(col).HasValue Then
            col.ExtendedProperties("IdentCurrent") = CStr(lngValue)
        Else
            col.AutoIncrementSeed = lngValue
            col.ExtendedProperties("IdentCurrent") = ""
        End If
    End Sub
End Module
