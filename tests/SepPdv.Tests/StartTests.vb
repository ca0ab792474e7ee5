''' <summary>
''' Checks FrmMain's start-up and two simple interactions, with no server needed. At start the form
''' reads the instance name from a .dat file under the working folder's C:/SepPdv, keeps its actions
''' disabled and extracts z7za.exe. The range boxes keep a ticket count, and Juntar saves the
''' instance before opening the join window.
''' </summary>
<Collection("Forms")>
Public Class StartTests
    <Fact>
    Sub StartShowsSavedInstanceAndKeepsActionsOff()
        Dim strDir As String = NewWorkDir()
        ' The .dat name follows the test executable's name. "C:" here is a folder inside the
        ' working folder.
        Dim strDat As String = Path.Combine(strDir, "C:", "SepPdv", Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".dat")
        Directory.CreateDirectory(Path.GetDirectoryName(strDat))
        File.WriteAllText(strDat, "SERVIDOR\SQLEXPRESS,1433")
        Using frm As New FrmMain
            frm.Show()
            Assert.Equal("SERVIDOR\SQLEXPRESS,1433", frm.TxbSQLSvr.Text)
            Assert.False(frm.BtnSep.Enabled)
            Assert.False(frm.BtnSave.Enabled)
            Assert.False(frm.BtnModDate.Enabled)
            Assert.True(File.Exists(Path.Combine(strDir, "C:", "SepPdv", "z7za.exe")))
            ' The extracted copy sits in C:/SepPdv, while the recorded resource path is in the
            ' working folder itself.
            Assert.Contains(Path.Combine(strDir, "z7za.exe"), mlstResourceFiles.Select(Function(f) Path.GetFullPath(f)))
        End Using
    End Sub

    <Fact>
    Sub RangeBoxesGiveTheTicketCount()
        NewWorkDir()
        Using frm As New FrmMain
            frm.Show()
            ' The count is final - initial + 1: 5 to 12 gives 8. A non-numeric final box uses
            ' intMax instead, so 20 - 5 + 1 gives 16.
            intMax = 20
            frm.TxbInicial.Text = "5"
            frm.TxbFinal.Text = "12"
            Assert.Equal("8", frm.TxbTotalReg.Text)
            frm.TxbFinal.Text = "x"
            Assert.Equal("16", frm.TxbTotalReg.Text)
        End Using
    End Sub

    <Fact>
    Sub JuntarSavesInstanceAndOpensJoinWindow()
        NewWorkDir()
        Using frm As New FrmMain
            frm.Show()
            frm.TxbSQLSvr.Text = "OTRO,1433"
            Dim seen As New List(Of String)
            ' The timer closes whatever window the click opens and records its title, so the test
            ' can see Juntar was shown.
            Using tmr As Timer = CloseOthers(seen, frm)
                frm.BtnJuntar.PerformClick()
            End Using
            ' strDatFile holds the new instance name once the click has run.
            Assert.Equal("OTRO,1433", File.ReadAllText(strDatFile))
            Assert.Contains("Juntar", seen)
        End Using
    End Sub
End Class
