''' <summary>
''' Runs FrmJuntar with the 20261201 sample read as sale 1 and 20261202 as sale 2. It then checks
''' the grids, colours and totals, the drop marks set by keys, the join that drops marked accounts
''' and renumbers the rest, and saving the joined sale over a later day's backup. Expected figures
''' are built from the sample tables with Venta and compared with the label text picked out by
''' Shown. CheckJoined holds the expected shape of a joined sale and is applied both to the form's
''' tables after Juntar and to the tables read back from the saved zip.
''' </summary>
<Collection("Forms")>
Public Class JoinTests
    ''' <summary>The join window on the stand-in server with both samples read, as Leer Venta 1 and 2 do.</summary>
    Private Function ReadBoth() As FrmJuntar
        NewWorkDir()
        Dim frm As New FrmJuntar
        frm.Show()
        frm.TxbSQLSvr.Text = Server()
        For Each btn As Button In {frm.BtnOpenOrder1, frm.BtnOpenOrder2}
            Dim strDay As String = If(btn Is frm.BtnOpenOrder1, "20261201", "20261202")
            Using tmr As Timer = AnswerDialogs(New Queue(Of String)({ZipSample(strDay)}), New List(Of String), frm)
                ' Clearing the label first keeps the wait from passing on the "Proceso terminado."
                ' left by the previous read.
                frm.LblMsg.Text = ""
                btn.PerformClick()
                Assert.True(WaitFor(Function() frm.LblMsg.Text = "Proceso terminado."))
            End Using
        Next
        Return frm
    End Function

    Private Function Grid(ByVal dgv As DataGridView) As DataTable
        Return CType(dgv.DataSource, DataTable)
    End Function

    Private Function Field(ByVal frm As FrmJuntar, ByVal strName As String) As DataTable
        ' Reads a private instance field of FrmJuntar by reflection, so tables the form keeps only
        ' in fields, such as PdvCdx_1, can be checked.
        Return CType(GetType(FrmJuntar).GetField(strName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), DataTable)
    End Function

    Private Sub PressKey(ByVal frm As FrmJuntar, ByVal key As Keys)
        ' Calls the protected Control.OnKeyUp on the form directly, as a released key would, so
        ' the form's key handling runs without real keyboard input.
        GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>Closed accounts that are not forwarded: Sub, Iva and their total.</summary>
    Private Function Venta(ByVal dt As DataTable, ByVal strFilter As String) As String
        ' Example: two rows with Sub 100 and 50 and Iva 16 and 8 give "150.00 24.00 174.00 2". N2
        ' uses the current culture's separators.
        Dim rows As DataRow() = dt.Select(strFilter)
        Dim decSub As Decimal = rows.Sum(Function(r) CDec(r("PdvCta_Sub"))), decIva As Decimal = rows.Sum(Function(r) CDec(r("PdvCta_Iva")))
        Return decSub.ToString("N2") & " " & decIva.ToString("N2") & " " & (decSub + decIva).ToString("N2") & " " & rows.Length
    End Function

    Private Function Shown(ByVal ParamArray lbls() As Control) As String
        ' Takes each label's text after its first colon and keeps the first word, so "Total:
        ' 174.00 x" gives "174.00". A label without a colon throws.
        Return String.Join(" ", lbls.Select(Function(l) l.Text.Split(":"c)(1).Trim().Split(" "c)(0)))
    End Function

    <Fact>
    Sub LeerVentasColourAndTotalEachSale()
        Using frm As FrmJuntar = ReadBoth()
            Dim cta1 As DataTable = Sample("20261201").Tables("PdvCta"), cta2 As DataTable = Sample("20261202").Tables("PdvCta")
            Assert.Equal(Enumerable.Range(1, 10), Column(Of Integer)(Grid(frm.DGVVenta_1), "PdvCta_Con"))
            Assert.Equal(Enumerable.Range(1, 8), Column(Of Integer)(Grid(frm.DGVVenta_2), "PdvCta_Con"))
            Assert.Equal(Color.LightCoral, frm.DGVVenta_1.Rows(3).Cells(0).Style.BackColor)
            Assert.Equal(Color.LightBlue, frm.DGVVenta_1.Rows(1).Cells(0).Style.BackColor)
            Assert.Equal(Color.LightBlue, frm.DGVVenta_2.Rows(6).Cells(0).Style.BackColor)
            Assert.Equal(Venta(cta1, "PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0'"), Shown(frm.LblOrdVta, frm.LblOrdIva, frm.LblOrdTotalVta, frm.LblOrdCtas))
            Assert.Equal(Venta(cta2, "PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0'"), Shown(frm.LblOrdVta_2, frm.LblOrdIva_2, frm.LblOrdTotalVta_2, frm.LblOrdCtas_2))
            ' Element 2 of Venta's string is the total, compared here with the open-account total
            ' of sale 2 and the forwarded total of sale 1.
            Assert.Equal(Venta(cta2, "PdvCta_StaAbi = '0'").Split(" "c)(2), Shown(frm.LblOrdTotalAbierto_2))
            Assert.Equal(Venta(cta1, "PdvCta_Fwd = 'f'").Split(" "c)(2), Shown(frm.LblOrdTotalDiasAnt))
            Assert.Equal("2", Shown(frm.LblOrdCtasDiasAnt_2))
            Assert.Equal({"1", "10", "10", "1", "8", "8"}, {frm.TxbInicial.Text, frm.TxbFinal.Text, frm.TxbTotalReg.Text, frm.TxbInicial_2.Text, frm.TxbFinal_2.Text, frm.TxbTotalReg_2.Text})
            Assert.True(frm.BtnJoin.Enabled AndAlso frm.BtnClean_1.Enabled AndAlso frm.BtnClean_2.Enabled)
        End Using
    End Sub

    <Fact>
    Sub KeysToggleTheDropMark()
        Using frm As FrmJuntar = ReadBoth()
            Dim cta1 As DataTable = Sample("20261201").Tables("PdvCta")
            frm.DGVVenta_1.Rows(0).Selected = True
            ' D marks the selected row "d", paints it yellow and takes account 1 out of the sale
            ' totals.
            PressKey(frm, Keys.D)
            Assert.Equal("d", Grid(frm.DGVVenta_1).Rows(0)("SepPdv"))
            Assert.Equal(Color.Yellow, frm.DGVVenta_1.Rows(0).Cells(0).Style.BackColor)
            Assert.Equal(Venta(cta1, "PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0' AND PdvCta_Con <> 1"), Shown(frm.LblOrdVta, frm.LblOrdIva, frm.LblOrdTotalVta, frm.LblOrdCtas))
            frm.DGVVenta_1.Rows(0).Selected = True
            PressKey(frm, Keys.Delete)
            Assert.Equal("", Grid(frm.DGVVenta_1).Rows(0)("SepPdv"))
            Assert.Equal(Venta(cta1, "PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0'"), Shown(frm.LblOrdVta, frm.LblOrdIva, frm.LblOrdTotalVta, frm.LblOrdCtas))
            frm.DGVVenta_1.Rows(1).Selected = True
            ' Row 1 takes two presses: the first marks it "d", the second sets "f" and gives back
            ' the LightBlue it had after the read.
            PressKey(frm, Keys.Delete)
            Assert.Equal("d", Grid(frm.DGVVenta_1).Rows(1)("SepPdv"))
            frm.DGVVenta_1.Rows(1).Selected = True
            PressKey(frm, Keys.Delete)
            Assert.Equal("f", Grid(frm.DGVVenta_1).Rows(1)("SepPdv"))
            Assert.Equal(Color.LightBlue, frm.DGVVenta_1.Rows(1).Cells(0).Style.BackColor)
        End Using
    End Sub

    <Fact>
    Sub JuntarDropsMarkedAndRenumbersBoth()
        Using frm As FrmJuntar = ReadBoth()
            ' Row 4 is account 5 of sale 1, and row 0 below is account 1 of sale 2. These are the
            ' two accounts CheckJoined expects to be missing.
            frm.DGVVenta_1.Rows(4).Selected = True
            PressKey(frm, Keys.D)
            frm.DGVVenta_2.Rows(0).Selected = True
            PressKey(frm, Keys.D)
            frm.BtnJoin.PerformClick()
            ' A second Juntar must leave the result unchanged, since CheckJoined below still has
            ' to pass.
            frm.BtnJoin.PerformClick()
            CheckJoined(Grid(frm.DGVVenta_1), Field(frm, "PdvCdx_1"), Field(frm, "PdvPag_1"))
            Assert.True(frm.BtnSave.Enabled)

            frm.BtnClean_2.PerformClick()
            Assert.Null(frm.DGVVenta_2.DataSource)
            Assert.Equal("", frm.TxbTotalReg_2.Text)
            frm.BtnClean_1.PerformClick()
            Assert.Null(frm.DGVVenta_1.DataSource)
            Assert.Equal("0.00", Shown(frm.LblOrdVta))
            Assert.False(frm.BtnJoin.Enabled)
        End Using
    End Sub

    <Fact>
    Sub GrabarSavesTheJoinedSale()
        Using frm As FrmJuntar = ReadBoth()
            ' A backup of 20261202 is placed under the 12/6/2026 name so the save has an earlier
            ' archive to replace. Its date, 12/2, is expected later under Original.
            Dim strOld As String = ZipSample("20261202", Path.GetFullPath("C:/SierraBDBak/Pdv/2026/BK20261206.zip"))
            frm.DGVVenta_1.Rows(4).Selected = True
            PressKey(frm, Keys.D)
            frm.DGVVenta_2.Rows(0).Selected = True
            PressKey(frm, Keys.D)
            frm.BtnJoin.PerformClick()
            frm.DTP1.Value = #12/6/2026#
            frm.LblMsg.Text = ""
            Dim seen As New List(Of String)
            Using tmr As Timer = CloseOthers(seen, frm)
                frm.BtnSave.PerformClick()
                Assert.True(WaitFor(Function() frm.LblMsg.Text = "Proceso terminado." OrElse frm.LblMsg.Text = "Error en proceso."))
            End Using
            Assert.Empty(seen)
            Assert.Equal("Proceso terminado.", frm.LblMsg.Text)
            Dim ds As DataSet = ReadZip(strOld)
            CheckJoined(ds.Tables("PdvCta"), ds.Tables("PdvCdx"), ds.Tables("PdvPag"))
            ' The saved Sub total must equal sale 1 without account 5 plus sale 2 without account
            ' 1.
            Assert.Equal(CDec(Sample("20261201").Tables("PdvCta").Compute("Sum(PdvCta_Sub)", "PdvCta_Con <> 5")) + CDec(Sample("20261202").Tables("PdvCta").Compute("Sum(PdvCta_Sub)", "PdvCta_Con <> 1")),
                         CDec(ds.Tables("PdvCta").Compute("Sum(PdvCta_Sub)", "")))
            Assert.Equal(#12/6/2026#, ds.Tables("PdvPrm").Rows(0)("PdvPrm_FecVta"))
            Assert.Equal(Enumerable.Range(0, 16), Column(Of Integer)(Grid(frm.DGVVenta_1), "PdvCta_Con"))
            Assert.Equal(#12/2/2026#, ReadZip(Backup("Original/BK20261206.zip")).Tables("PdvPrm").Rows(0)("PdvPrm_FecVta"))
        End Using
    End Sub

    ''' <summary>
    ''' Accounts 0 to 15: sale 1 less its fifth, then sale 2 less its first; each item and payment
    ''' still points at its own account (items are 0, 4 or 8 minutes after it, payments 40).
    ''' </summary>
    Friend Shared Sub CheckJoined(ByVal cta As DataTable, ByVal cdx As DataTable, ByVal pag As DataTable)
        ' Each account becomes "M<n>/MMdd" from its name and date, so M2 dated 11/30 gives
        ' "M2/1130".
        Dim names As List(Of String) = Column(Of String)(cta, "PdvCta_Cta").Zip(Column(Of Date)(cta, "PdvCta_Fec"), Function(n, d) n & "/" & d.ToString("MMdd")).ToList()
        ' Sale 1 gives M1 to M10 without M5 (9 accounts, M2 dated 11/30, the rest 12/01). Sale 2
        ' gives M2 to M8 (7 accounts, M3 and M7 dated 12/01, the rest 12/02). That makes 16 in
        ' all, so PdvCta_Con must run 0 to 15.
        Dim expected As List(Of String) = Enumerable.Range(1, 10).Where(Function(a) a <> 5).Select(Function(a) "M" & a & "/" & If(a = 2, "1130", "1201")).Concat(
                                          Enumerable.Range(2, 7).Select(Function(a) "M" & a & "/" & If(a = 3 OrElse a = 7, "1201", "1202"))).ToList()
        Assert.Equal(expected, names)
        Assert.Equal(Enumerable.Range(0, 16), Column(Of Integer)(cta, "PdvCta_Con"))
        ' Con values were just checked to be 0 to 15, so this map from number to account date has
        ' no duplicate key.
        Dim fec As Dictionary(Of Integer, Date) = cta.Rows.Cast(Of DataRow)().ToDictionary(Function(r) CInt(r("PdvCta_Con")), Function(r) CDate(r("PdvCta_Fec")))
        Assert.Equal(Sample("20261201").Tables("PdvCdx").Select("PdvCdx_Ptr <> 5").Length + Sample("20261202").Tables("PdvCdx").Select("PdvCdx_Ptr <> 1").Length, cdx.Rows.Count)
        ' Each item's time, measured from the date of the account its PdvCdx_Ptr names, must be 0,
        ' 4 or 8 minutes. A pointer aimed at the wrong account would show up as some other gap.
        Assert.All(cdx.Rows.Cast(Of DataRow)(), Sub(r) Assert.Contains((CDate(r("PdvCdx_Fec")) - fec(CInt(r("PdvCdx_Ptr")))).TotalMinutes, {0.0, 4.0, 8.0}))
        Assert.Equal(Enumerable.Range(0, cdx.Rows.Count), Column(Of Integer)(cdx, "PdvCdx_Cve"))
        ' Payments must likewise lie exactly 40 minutes after their account, and PdvPag_Con, like
        ' PdvCdx_Cve, is renumbered from 0.
        Assert.All(pag.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal(40.0, (CDate(r("PdvPag_Fec")) - fec(CInt(r("PdvPag_Ptr")))).TotalMinutes))
        Assert.Equal(Enumerable.Range(0, pag.Rows.Count), Column(Of Integer)(pag, "PdvPag_Con"))
    End Sub
End Class
