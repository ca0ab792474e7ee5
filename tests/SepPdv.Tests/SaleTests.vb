''' <summary>
''' Drives FrmMain end to end against the server that Server() starts. ReadSale clicks Leer Venta,
''' and a timer answers the file dialog with a zipped sample. The test then pumps messages until the
''' status label shows either the finished or the error text. Later steps separate a range, save it
''' under another date or move every date. Each test checks the form's grid and labels, and the
''' backup zips the form writes, against the sample read straight from its data file. Amounts and
''' Shown turn the sample's sums and the labels into the same space-separated string.
''' </summary>
<Collection("Forms")>
Public Class SaleTests
    ''' <summary>Opens FrmMain on the stand-in server and reads a backup through Leer Venta.</summary>
    Private Function ReadSale(ByVal strZip As String, ByVal seen As List(Of String)) As FrmMain
        Dim frm As New FrmMain
        frm.Show()
        frm.TxbSQLSvr.Text = Server()
        ' The queue holds one zip, so only the first Open dialog is answered. Any other window is
        ' closed and its title added to seen, while frm is kept. Disposing the timer after the
        ' wait stops it from touching later dialogs.
        Using tmr As Timer = AnswerDialogs(New Queue(Of String)({strZip}), seen, frm)
            frm.BtnOpenOrder.PerformClick()
            WaitDone(frm)
        End Using
        Return frm
    End Function

    Private Sub WaitDone(ByVal frm As FrmMain)
        ' Waiting for either message lets a failed run end the wait at once; callers then assert
        ' which message it was.
        Assert.True(WaitFor(Function() frm.LblMsg.Text = "Proceso terminado." OrElse frm.LblMsg.Text = "Error en proceso."))
    End Sub

    Private Function Amounts(ByVal dt As DataTable, ByVal intFrom As Integer, ByVal intTo As Integer) As String
        ' Keeps rows whose first column lies in the inclusive range; for example, 3 to 7 keeps
        ' five rows. Sums are formatted N2 to match the label text.
        Dim rows As IEnumerable(Of DataRow) = dt.Rows.Cast(Of DataRow)().Where(Function(r) CInt(r(0)) >= intFrom AndAlso CInt(r(0)) <= intTo)
        Dim decSub As Decimal = rows.Sum(Function(r) CDec(r("PdvCta_Sub")))
        Dim decIva As Decimal = rows.Sum(Function(r) CDec(r("PdvCta_Iva")))
        Return decSub.ToString("N2") & " " & decIva.ToString("N2") & " " & (decSub + decIva).ToString("N2")
    End Function

    Private Function Shown(ByVal frm As FrmMain) As String
        ' Takes the text after the first colon of each label, in the order subtotal, IVA, total,
        ' so it lines up with Amounts.
        Return String.Join(" ", {frm.LblOrdVta, frm.LblOrdIva, frm.LblOrdTotalVta}.Select(Function(l) l.Text.Split(":"c)(1).Trim()))
    End Function

    <Fact>
    Sub LeerVentaShowsTheSale()
        NewWorkDir()
        Dim seen As New List(Of String)
        Using frm As FrmMain = ReadSale(ZipSample("20261201"), seen)
            ' An empty seen list means no message box opened while reading.
            Assert.Empty(seen)
            Assert.Equal("Proceso terminado.", frm.LblMsg.Text)
            Assert.Equal(10, frm.DGVOrders.Rows.Count)
            Assert.Equal(Enumerable.Range(1, 10), Column(Of Integer)(PdvCta, "PdvCta_Con"))
            Assert.Equal("Fecha de la Venta : 2026/12/01", frm.LblFecVta.Text)
            Assert.Equal(Amounts(Sample("20261201").Tables("PdvCta"), 1, 10), Shown(frm))
            Assert.Equal({"1", "10", "10"}, {frm.TxbInicial.Text, frm.TxbFinal.Text, frm.TxbTotalReg.Text})
            Assert.True(frm.BtnSep.Enabled AndAlso frm.DTP1.Enabled AndAlso frm.BtnModDate.Enabled)
            ' Once reading ends, the test expects the tmpBD folder to be gone and detaching the
            ' working database to return False.
            Assert.False(Directory.Exists(mPathRootBin & "tmpBD"))
            Assert.False(frm.SQLCmdDetach("BDPdv20261201_SepPdv"))
        End Using
    End Sub

    <Fact>
    Sub SepararMarksTicketsOutsideTheRange()
        NewWorkDir()
        Using frm As FrmMain = ReadSale(ZipSample("20261201"), New List(Of String))
            frm.TxbInicial.Text = "3"
            frm.TxbFinal.Text = "7"
            frm.BtnSep.PerformClick()
            ' With range 3 to 7 over ten rows, rows 1–2 and 8–10 get "d" and rows 3–7 stay blank.
            ' The labels then sum only rows 3–7.
            Assert.Equal({"d", "d", "", "", "", "", "", "d", "d", "d"}, Column(Of String)(PdvCta, "SepPdv"))
            Assert.Equal(Color.Yellow, frm.DGVOrders.Rows(0).Cells(0).Style.BackColor)
            Assert.Equal(Amounts(Sample("20261201").Tables("PdvCta"), 3, 7), Shown(frm))
            Assert.True(frm.BtnSave.Enabled)
        End Using
    End Sub

    <Fact>
    Sub GrabarVentaSavesTheRangeAsAnotherDay()
        NewWorkDir()
        ' A backup from a different sample already sits where the save will write. The test
        ' expects the form to write over it and move the earlier content to Original.
        Dim strOld As String = ZipSample("20261202", Path.GetFullPath("C:/SierraBDBak/Pdv/2026/BK20261205.zip"))
        Using frm As FrmMain = ReadSale(ZipSample("20261201"), New List(Of String))
            ' The server already holds a database of the new date; the save leaves it be.
            CopySample("20261202", "BDPdv20261205")
            Assert.True(frm.SQLCmdAttach("BDPdv20261205"))
            frm.TxbInicial.Text = "3"
            frm.TxbFinal.Text = "7"
            frm.BtnSep.PerformClick()
            frm.DTP1.Value = #12/5/2026#
            frm.BtnSave.PerformClick()
            ' Modificar fecha waits while the save runs.
            frm.BtnModDate.PerformClick()
            Assert.True(frm.BtnOpenOrder.Enabled)
            WaitDone(frm)
            Assert.Equal("Proceso terminado.", frm.LblMsg.Text)
            ' Enumerable.Range(3, 5) means start 3 and count 5, that is rows 3 to 7. Only these
            ' remain in the grid table after the save.
            Assert.Equal(Enumerable.Range(3, 5), Column(Of Integer)(PdvCta, "PdvCta_Con"))
            ' Detaching succeeds here, so the database of the new date is still attached after the
            ' save.
            Assert.True(frm.SQLCmdDetach("BDPdv20261205"))
        End Using
        Dim ds As DataSet = ReadZip(strOld)
        Assert.Equal(Enumerable.Range(3, 5), Column(Of Integer)(ds.Tables("PdvCta"), "PdvCta_Con"))
        Dim cdx As DataTable = Sample("20261201").Tables("PdvCdx")
        ' Kept PdvCdx rows are those whose PdvCdx_Ptr lies in 3..7, compared by PdvCdx_Cve in
        ' sample order. PdvPag is compared by row count and by each pointer falling in range.
        Assert.Equal(cdx.Select("PdvCdx_Ptr >= 3 AND PdvCdx_Ptr <= 7").Select(Function(r) CInt(r("PdvCdx_Cve"))), Column(Of Integer)(ds.Tables("PdvCdx"), "PdvCdx_Cve"))
        Assert.Equal(Sample("20261201").Tables("PdvPag").Select("PdvPag_Ptr >= 3 AND PdvPag_Ptr <= 7").Length, ds.Tables("PdvPag").Rows.Count)
        Assert.All(Column(Of Integer)(ds.Tables("PdvPag"), "PdvPag_Ptr"), Sub(p) Assert.InRange(p, 3, 7))
        Assert.Equal(#12/5/2026#, ds.Tables("PdvPrm").Rows(0)("PdvPrm_FecVta"))
        ' The moved backup still carries the other sample's sale date in PdvPrm.
        Assert.Equal("20261202", ReadZip(Backup("Original/BK20261205.zip")).Tables("PdvPrm").Rows(0).Field(Of Date)("PdvPrm_FecVta").ToString("yyyyMMdd"))
    End Sub

    <Fact>
    Sub ModificarFechaMovesEveryDate()
        NewWorkDir()
        Dim strZip As String = ZipSample("20261201")
        Using frm As FrmMain = ReadSale(strZip, New List(Of String))
            ' Ticket 2 is from 30 November, a month shorter than the day picked.
            frm.DTP1.Value = #10/31/2026#
            frm.BtnModDate.PerformClick()
            WaitDone(frm)
            Assert.Equal("Proceso terminado.", frm.LblMsg.Text)
            ' Only the day part is compared, since times of day are kept.
            Assert.All(Column(Of Date)(PdvCta, "PdvCta_Fec"), Sub(d) Assert.Equal(#10/31/2026#, d.Date))

            ' A run that fails, here on a server gone away, gives the buttons back.
            mStrSQLPdvSvr = "127.0.0.1,1"
            Using tmr As Timer = CloseOthers(New List(Of String), frm)
                frm.BtnModDate.PerformClick()
                WaitDone(frm)
            End Using
            Assert.Equal("Error en proceso.", frm.LblMsg.Text)
            Assert.True(frm.BtnOpenOrder.Enabled AndAlso frm.BtnModDate.Enabled AndAlso frm.BtnJuntar.Enabled)
        End Using
        Dim ds As DataSet = ReadZip(strZip), org As DataSet = Sample("20261201")
        For Each strTable As String In {"PdvCta", "PdvCdx", "PdvPag"}
            Dim strCol As String = strTable & "_Fec"
            ' Each saved date becomes the picked day plus the row's original time of day, in all
            ' three tables.
            Assert.Equal(Column(Of Date)(org.Tables(strTable), strCol).Select(Function(d) #10/31/2026#.Add(d.TimeOfDay)), Column(Of Date)(ds.Tables(strTable), strCol))
        Next
        ' Moving dates leaves a copy of the read backup under Original.
        Assert.True(File.Exists(Backup("Original/BK20261201.zip")))
    End Sub
End Class
