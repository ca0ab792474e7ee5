''' <summary>
''' Shared steps of the tests: a fresh working folder, a message loop that runs until a condition
''' holds, timers that answer the dialogs a step opens, the SQL Server stand-in and the samples.
''' </summary>
Module TestHelp
    ''' <summary>
    ''' Makes a new temporary folder the working folder, so the program's C: is its C: folder.
    ''' </summary>
    Function NewWorkDir() As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "SepPdvTest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Directory.SetCurrentDirectory(strDir)
        Return strDir
    End Function

    Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal intSeconds As Integer = 60) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(intSeconds)
        Do Until cond()
            If Date.Now > dtEnd Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>While it runs, closes every form not in keep (message boxes), recording its title.</summary>
    Function CloseOthers(ByVal seen As List(Of String), ByVal ParamArray keep() As Form) As Timer
        Return AnswerDialogs(New Queue(Of String), seen, keep)
    End Function

    ''' <summary>
    ''' As CloseOthers, but answers each file dialog with the next of files, as a user typing its
    ''' name in the folder the dialog opens and clicking Open.
    ''' </summary>
    Function AnswerDialogs(ByVal files As Queue(Of String), ByVal seen As List(Of String), ByVal ParamArray keep() As Form) As Timer
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                     If keep.Contains(frm) Then Continue For
                                     If frm.Text = "Open" AndAlso files.Count > 0 Then
                                         Dim ctls As List(Of Control) = frm.Controls.Cast(Of Control)().ToList()
                                         ctls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = Path.GetFileName(files.Dequeue())
                                         ctls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                     Else
                                         seen.Add(frm.Text)
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Return tmr
    End Function

    ReadOnly Property RepoRoot As String
        Get
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        End Get
    End Property

    Private srvProcess As Process
    Private strServer As String

    ''' <summary>The SQL Server stand-in, started once on a free port; its Instancia name.</summary>
    Function Server() As String
        If strServer IsNot Nothing Then Return strServer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim intPort As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        srvProcess = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(RepoRoot, "stubs", "SqlServer", "bin", "SqlServer.exe") & """ " & intPort) With
                                   {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler srvProcess.OutputDataReceived, Sub(o, e) File.AppendAllText(Path.Combine(Path.GetTempPath(), "SepPdvSqlServer.log"), e.Data & vbLf)
        srvProcess.BeginOutputReadLine()
        Assert.True(WaitFor(Function()
                                Try
                                    Using tcp As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                                        Return True
                                    End Using
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Function, 30))
        strServer = "127.0.0.1," & intPort
        Return strServer
    End Function

    Sub StopServer()
        If srvProcess IsNot Nothing AndAlso Not srvProcess.HasExited Then srvProcess.Kill()
    End Sub

    ''' <summary>A file in this year's backup folder, where the file dialogs open.</summary>
    Function Backup(ByVal strName As String) As String
        Return Path.GetFullPath("C:/SierraBDBak/Pdv/" & Date.Now.Year & "/" & strName)
    End Function

    ''' <summary>The folder of a sample sale in stubs/SqlServer/samples, as its backup zip holds it.</summary>
    Function SampleDir(ByVal strDay As String) As String
        Return Path.Combine(RepoRoot, "stubs", "SqlServer", "samples", "BK" & strDay)
    End Function

    ''' <summary>Zips a sample sale of stubs/SqlServer/samples, by default as the backup BK(day).zip of this year.</summary>
    Function ZipSample(ByVal strDay As String, Optional ByVal strZip As String = Nothing) As String
        Return Zip(If(strZip, Backup("BK" & strDay & ".zip")), SampleDir(strDay))
    End Function

    ''' <summary>Zips what a folder holds, with 7za.</summary>
    Function Zip(ByVal strZip As String, ByVal strSrc As String) As String
        SevenZip("a -tzip """ & strZip & """ """ & strSrc & "/*""")
        Return strZip
    End Function

    Private Sub SevenZip(ByVal strArgs As String)
        Using p As Process = Process.Start(New ProcessStartInfo("7za", strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Copies a sample sale's data files into tmpBD/(name)/bdpdv under the name SQLCmdAttach looks
    ''' for there: the database name without "_SepPdv".
    ''' </summary>
    Function CopySample(ByVal strDay As String, ByVal strName As String) As String
        Dim strBd As String = mPathRootBin & "tmpBD/" & strName & "/bdpdv/"
        Directory.CreateDirectory(strBd)
        For Each strEnd As String In {"_Data.MDF", "_Log.LDF"}
            File.Copy(Path.Combine(SampleDir(strDay), "bdpdv", "BDPdv" & strDay & strEnd), strBd & strName.Replace("_SepPdv", "") & strEnd)
        Next
        Return strBd
    End Function

    ''' <summary>The tables of a sample sale, read from its data file.</summary>
    Function Sample(ByVal strDay As String) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(SampleDir(strDay), "bdpdv", "BDPdv" & strDay & "_Data.MDF"), XmlReadMode.ReadSchema)
        Return ds
    End Function

    ''' <summary>The tables of the data file inside a backup zip, extracted with 7za.</summary>
    Function ReadZip(ByVal strZip As String) As DataSet
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "SepPdvZip_" & Guid.NewGuid().ToString("N"))
        SevenZip("x -y """ & strZip & """ -o""" & strDir & """")
        Dim ds As New DataSet
        ds.ReadXml(Directory.GetFiles(Path.Combine(strDir, "bdpdv"), "*_Data.MDF").Single(), XmlReadMode.ReadSchema)
        Return ds
    End Function

    Function Column(Of T)(ByVal dt As DataTable, ByVal strColumn As String) As List(Of T)
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CType(r(strColumn), T)).ToList()
    End Function
End Module

''' <summary>
''' Every test class is in this one collection: they run one at a time, and the stand-in server
''' stops after the last.
''' </summary>
<CollectionDefinition("Forms")>
Public Class FormsCollection
    Implements ICollectionFixture(Of ServerStopper)
End Class

Public Class ServerStopper
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        StopServer()
    End Sub
End Class
