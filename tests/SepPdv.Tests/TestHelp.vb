<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared steps of the tests: a fresh working folder, a message loop that runs until a condition
''' holds, and a timer that closes the dialogs a step opens.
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

    ''' <summary>
    ''' While it runs, closes every open form whose title is not in keep, and records the titles.
    ''' </summary>
    Function CloseOthers(ByVal seen As List(Of String), ByVal ParamArray keep() As Form) As Timer
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                     If Not keep.Contains(frm) Then
                                         seen.Add(frm.Text)
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Return tmr
    End Function
End Module
