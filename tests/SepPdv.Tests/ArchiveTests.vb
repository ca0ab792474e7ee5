''' <summary>
''' Packs a small tree, holding a five-byte file and an empty one, with FrmMain's AddTo7z and
''' unpacks it with Extract7z, expecting both files back byte for byte. It then expects archiving
''' onto a path that is already a directory to fail, with 2 left in mExitCode.
''' </summary>
<Collection("Forms")>
Public Class ArchiveTests
    <Fact>
    Sub ZipAndUnzipThroughTheRunner()
        NewWorkDir()
        Using frm As New FrmMain
            frm.Show()
            Dim strSrc As String = mPathRootBin & "tmpBD/src"
            Directory.CreateDirectory(strSrc & "/bdpdv")
            File.WriteAllBytes(strSrc & "/bdpdv/BDPdv20261201_Data.MDF", {1, 2, 3, 0, 255})
            File.WriteAllBytes(strSrc & "/bdpdv/BDPdv20261201_Log.LDF", {})
            Dim strZip As String = mPathRootBin & "BK20261201.zip"

            Assert.True(frm.AddTo7z(strZip, strSrc & "/*"))
            Assert.True(frm.Extract7z(strZip, mPathRootBin & "tmpBD/out"))
            Assert.Equal({1, 2, 3, 0, 255}, File.ReadAllBytes(mPathRootBin & "tmpBD/out/bdpdv/BDPdv20261201_Data.MDF"))
            Assert.Empty(File.ReadAllBytes(mPathRootBin & "tmpBD/out/bdpdv/BDPdv20261201_Log.LDF"))

            Directory.CreateDirectory(mPathRootBin & "tmpBD/dir.zip")
            Assert.False(frm.AddTo7z(mPathRootBin & "tmpBD/dir.zip", strSrc & "/*"))
            Assert.Equal(2, mExitCode)
        End Using
    End Sub
End Class
