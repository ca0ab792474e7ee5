''' <summary>
''' Checks that the forms end in "Error en proceso." rather than finishing when their input is
''' broken: a backup zip without its data file, a file that is not a zip, a sale database lacking a
''' table, and a bulk copy of a table with a column the database lacks. It also checks drop and
''' detach of a database that does not exist. Each test starts from NewWorkDir, and timers from
''' AnswerDialogs or CloseOthers handle windows while the form works. Where an error is expected,
''' the seen list must not be empty afterwards.
''' </summary>
<Collection("Forms")>
Public Class ErrorTests
    <Fact>
    Sub BackupWithoutDataFilesEndsInError()
        NewWorkDir()
        Dim strSrc As String = Path.GetFullPath("vacio/bdpdv")
        Directory.CreateDirectory(strSrc)
        ' The folder gets only a text file, so the zip made from it has no _Data.MDF for the open
        ' to find, which the error log must then report.
        File.WriteAllText(strSrc & "/leeme.txt", "sin datos")
        Using frm As New FrmMain
            frm.Show()
            frm.TxbSQLSvr.Text = Server()
            Dim strZip As String = Zip(Backup("BK20261203.zip"), Path.GetFullPath("vacio"))
            Dim seen As New List(Of String)
            Using tmr As Timer = AnswerDialogs(New Queue(Of String)({strZip}), seen, frm)
                frm.BtnOpenOrder.PerformClick()
                Assert.True(WaitFor(Function() frm.LblMsg.Text = "Error en proceso."))
            End Using
            Assert.NotEmpty(seen)
            Assert.Contains("tmpBD/BDPdv20261203_SepPdv/bdpdv/BDPdv20261203_Data.MDF No Encontrado!!", File.ReadAllText(mPathRootBin & "ErrLog.txt"))
            Assert.False(frm.BtnSep.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Leer Venta 1 ends in error for a zip that does not open, though files of an earlier run lie
    ''' where it extracts, and for a sale whose database lacks a table.
    ''' </summary>
    <Fact>
    Sub JuntarReadFailuresEndInError()
        NewWorkDir()
        Using frm As New FrmJuntar
            frm.Show()
            frm.TxbSQLSvr.Text = Server()
            ' Files of an earlier run are copied to the folder the 20261203 read uses. The failure
            ' below therefore has to come from the bad zip itself.
            CopySample("20261201", "BDPdv20261203_SepPdv")
            Directory.CreateDirectory(Backup(""))
            File.WriteAllText(Backup("BK20261203.zip"), "no es zip")
            Dim ds As DataSet = Sample("20261201")
            ' With PdvPag removed, the second zip holds a database the read cannot fully load.
            ds.Tables.Remove("PdvPag")
            Directory.CreateDirectory("falta/bdpdv")
            ds.WriteXml("falta/bdpdv/BDPdv20261204_Data.MDF", XmlWriteMode.WriteSchema)
            File.WriteAllText("falta/bdpdv/BDPdv20261204_Log.LDF", "")
            For Each strZip As String In {Backup("BK20261203.zip"), Zip(Backup("BK20261204.zip"), Path.GetFullPath("falta"))}
                Using tmr As Timer = AnswerDialogs(New Queue(Of String)({strZip}), New List(Of String), frm)
                    frm.BtnOpenOrder1.PerformClick()
                    ' Either end message stops the wait, so a run that wrongly finishes fails on
                    ' the assert below instead of timing out.
                    Assert.True(WaitFor(Function() frm.LblMsg.Text = "Proceso terminado." OrElse frm.LblMsg.Text = "Error en proceso."))
                End Using
                Assert.Equal("Error en proceso.", frm.LblMsg.Text)
            Next
        End Using
    End Sub

    <Fact>
    Sub DropAndDetachOfAMissingDatabase()
        NewWorkDir()
        Using frm As New FrmMain
            frm.Show()
            mStrSQLPdvSvr = Server() : mStrSQLPdvUsr = "sa" : mStrSQLPdvPas = "x"
            ' Dropping a database that does not exist is expected to report success, while
            ' detaching it is expected to fail.
            Assert.True(frm.SQLCmdDrop("BDPdvNinguna"))
            Assert.False(frm.SQLCmdDetach("BDPdvNinguna"))
        End Using
    End Sub

    ''' <summary>A table with a column the database lacks is not copied, and the table stays truncated.</summary>
    <Fact>
    Sub BulkCopyOfAnUnfitTableLeavesItEmpty()
        NewWorkDir()
        Using frm As New FrmJuntar
            frm.Show()
            mStrSQLPdvSvr = Server() : mStrSQLPdvUsr = "sa" : mStrSQLPdvPas = "x"
            Dim strBd As String = CopySample("20261201", "BDPdv20261201")
            Assert.True(frm.SQLCmdAttach("BDPdv20261201"))
            Dim dt As DataTable = Sample("20261201").Tables("PdvPag").Copy()
            dt.Columns.Add("PdvPag_Extra", GetType(Integer))
            Dim seen As New List(Of String)
            Using tmr As Timer = CloseOthers(seen, frm)
                Assert.False(frm.BulkDbToSQL(dt, "BDPdv20261201"))
            End Using
            Assert.NotEmpty(seen)
            Assert.True(frm.SQLCmdDetach("BDPdv20261201"))
            Dim ds As New DataSet
            ds.ReadXml(strBd & "BDPdv20261201_Data.MDF", XmlReadMode.ReadSchema)
            ' PdvPag has no rows although the copy failed, so the table must have been emptied
            ' before the copy was tried. PdvCta keeps its 10 sample rows.
            Assert.Equal(0, ds.Tables("PdvPag").Rows.Count)
            Assert.Equal(10, ds.Tables("PdvCta").Rows.Count)
        End Using
    End Sub
End Class
