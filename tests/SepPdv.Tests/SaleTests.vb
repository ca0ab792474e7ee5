Public Class SaleTests
    ''' <summary>Opens FrmMain on the stand-in server and reads a backup through Leer Venta.</summary>
    Private Function ReadSale(ByVal strZip As String, ByVal seen As List(Of String)) As FrmMain
        Dim frm As New FrmMain
        frm.Show()
        frm.TxbSQLSvr.Text = Server()
        Using tmr As Timer = AnswerDialogs(New Queue(Of String)({strZip}), seen, frm)
            frm.BtnOpenOrder.PerformClick()
            Assert.True(WaitFor(Function() frm.LblMsg.Text = "Proceso terminado." OrElse frm.LblMsg.Text = "Error en proceso."))
        End Using
        Return frm
    End Function

    <Fact>
    Sub LeerVentaShowsTheSale()
        NewWorkDir()
        Dim seen As New List(Of String)
        Using frm As FrmMain = ReadSale(ZipSample("20261201"), seen)
            Assert.Empty(seen)
            Assert.Equal("Proceso terminado.", frm.LblMsg.Text)
            Assert.Equal(10, frm.DGVOrders.Rows.Count)
            Assert.Equal(Enumerable.Range(1, 10), PdvCta.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("PdvCta_Con"))))
            Assert.Equal("Fecha de la Venta : 2026/12/01", frm.LblFecVta.Text)
            Assert.Equal("1", frm.TxbInicial.Text)
            Assert.Equal("10", frm.TxbFinal.Text)
            Assert.Equal("10", frm.TxbTotalReg.Text)
            Assert.True(frm.BtnSep.Enabled)
            Assert.False(Directory.Exists(mPathRootBin & "tmpBD"))
        End Using
    End Sub
End Class
