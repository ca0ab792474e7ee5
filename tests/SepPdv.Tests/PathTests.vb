''' <summary>
''' Checks that FrmMain and FrmJuntar each rename a database's data and log files inside its bdpdv
''' subfolder. Both tests pass the form's RenameDBFiles to CheckRename as a function, so the two
''' forms face the same assertions. Each form is shown before the call.
''' </summary>
<Collection("Forms")>
Public Class PathTests
    <Fact>
    Sub MainRenamesDataFilesInBdpdv()
        ' A fresh working folder keeps files left by earlier tests out of the rename.
        NewWorkDir()
        Using frm As New FrmMain
            frm.Show()
            ' The lambda adapts RenameDBFiles to the Func shape: old name, new name, then the
            ' folder that holds bdpdv.
            CheckRename(Function(a, b, p) frm.RenameDBFiles(a, b, p))
        End Using
    End Sub

    <Fact>
    Sub JuntarRenamesDataFilesInBdpdv()
        NewWorkDir()
        Using frm As New FrmJuntar
            frm.Show()
            CheckRename(Function(a, b, p) frm.RenameDBFiles(a, b, p))
        End Using
    End Sub

    ''' <summary>
    ''' Both files are renamed to the new name; a new-name file already there is kept, and so is
    ''' the old file beside it.
    ''' </summary>
    Private Sub CheckRename(ByVal rename As Func(Of String, String, String, Object))
        Dim strFolder As String = mPathRootBin & "tmpBD/BDPdv20261205"
        Dim strBd As String = strFolder & "/bdpdv/"
        Directory.CreateDirectory(strBd)
        File.WriteAllText(strBd & "BDPdv20261201_Data.MDF", "datos")
        File.WriteAllText(strBd & "BDPdv20261201_Log.LDF", "log")
        Assert.True(rename("BDPdv20261201", "BDPdv20261205", strFolder))
        Assert.Equal("datos", File.ReadAllText(strBd & "BDPdv20261205_Data.MDF"))
        Assert.Equal("log", File.ReadAllText(strBd & "BDPdv20261205_Log.LDF"))
        ' Only the old data file's absence is checked; the log file is checked just by its new
        ' name's content.
        Assert.False(File.Exists(strBd & "BDPdv20261201_Data.MDF"))

        File.WriteAllText(strBd & "BDPdv20261201_Data.MDF", "otra")
        Assert.True(rename("BDPdv20261201", "BDPdv20261205", strFolder))
        ' The target still reads "datos" after the second call, so an existing new-name file is
        ' never replaced, yet the call still reports success.
        Assert.Equal("datos", File.ReadAllText(strBd & "BDPdv20261205_Data.MDF"))
        Assert.Equal("otra", File.ReadAllText(strBd & "BDPdv20261201_Data.MDF"))
    End Sub
End Class
