' Merges the sales of two zipped database backups into one backup for a chosen date. BGWLeer
' unzips a backup, attaches it to SQL Server, copies its PdvCta, PdvCdx and PdvPag tables into the
' _1 or _2 set picked by intVenta, and drops it. JuntarVenta deletes accounts marked with D or
' Delete and their linked rows, renumbers both sets through RearrangePtr and appends sale 2 to
' sale 1. BGWGrabar rebuilds sale 1's backup with the merged rows and new date, then zips it. Both
' workers report to the UI through the shared fields intBar, strMsg and bolProc.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO

Public Class FrmJuntar
    ''' <summary>
    ''' Set by CargaVenta to "BDPdv" plus the date taken from the zip name plus "_SepPdv". It is the
    ''' name the read path drops, attaches and drops again.
    ''' </summary>
    Dim strDBName As String 'Nombre de la BD
    Dim strBKFile As String 'Ruta del archivo de respaldo
    ''' <summary>
    ''' Zip of sale 1. BtnOpenOrder2 restores it after starting the read of sale 2, so GrabarVenta
    ''' always rebuilds from sale 1's backup.
    ''' </summary>
    Dim strBKFilePath As String 'Ruta del archivo de respaldo
    ''' <summary>
    ''' Holds sale 1's zip path only while BtnOpenOrder2 briefly points strBKFilePath at sale 2.
    ''' </summary>
    Dim strBKFilePath_1 As String 'Ruta del archivo de respaldo
    ''' <summary>
    ''' Becomes the "Original" subfolder beside sale 1's zip. A zip already sitting at the new
    ''' date's name is moved here before being replaced.
    ''' </summary>
    Dim strFolderBK As String 'Carpeta donde se encuentra el archivo de respaldo
    Dim strNameBk As String 'Nombre del archivo de respaldo
    Dim strFileNameBk As String 'Nombre del archivo de respaldo
    ''' <summary>
    ''' Timestamped variant used when Original already holds a file with the plain name, so an
    ''' earlier backup there is never overwritten.
    ''' </summary>
    Dim strFileNameBk_T As String 'Nombre del archivo de respaldo con hora
    ''' <summary>
    ''' Working database name for the save path, built from the date picked in DTP1 with the same
    ''' "_SepPdv" suffix the read path uses.
    ''' </summary>
    Dim strDBNameNew As String 'Nombre de la Base de datos
    Dim strDBNameSep As String 'Nombre de la BD de la venta 
    Dim strFecVta As String 'Fecha de la venta Ej. BdPdv20141025
    Dim strNewZipName As String 'Nombre del archivo 
    Dim strMsg As String 'Mensaje a desplegar en barra de estado
    ''' <summary>
    ''' Date chosen in DTP1. GrabaCambiosenBD writes it into PdvPrm_FecVta of the rebuilt database.
    ''' </summary>
    Dim dtFecVtaNew As Date 'Fecha elegida para el cambio
    ''' <summary>
    ''' Percentage written by whichever worker runs. The ProgressChanged handlers read it, together
    ''' with strMsg, on the UI thread.
    ''' </summary>
    Dim intBar As Integer 'Barra de avance
    ''' <summary>
    ''' Reset to False before each worker starts and set True only at the very end of a fully
    ''' successful run. Both completion handlers branch on it.
    ''' </summary>
    Dim bolProc As Boolean 'Fin de proceso correcto
    ''' <summary>
    ''' Selects the target of each read: 1 and 2 fill the _1 and _2 tables, and 3 fills the shared
    ''' PdvCta, PdvCdx and PdvPag after a save. It also selects the grid and labels that BGWLeer's
    ''' completion updates.
    ''' </summary>
    Dim intVenta As Integer = 0 'Para saber que venta leer
    ''' <summary>
    ''' Receives the row found by each dictionary lookup in RearrangePtr and FixNewPtr.
    ''' </summary>
    Dim rwPlu As DataRow = Nothing
    ''' <summary>
    ''' Sale 1 tables. After a join they hold the merged result, which GrabarVenta copies for
    ''' saving.
    ''' </summary>
    Dim PdvCta_1 As New DataTable
    Dim PdvCdx_1 As New DataTable
    Dim PdvPag_1 As New DataTable
    ''' <summary>
    ''' Sale 2 tables. They are filled only by BtnOpenOrder2's read and emptied by BtnClean_2.
    ''' </summary>
    Dim PdvCta_2 As New DataTable
    Dim PdvCdx_2 As New DataTable
    Dim PdvPag_2 As New DataTable

    ''' <summary>
    ''' Prepares the work folder and settings file, restores the saved server name, and locks every
    ''' action that needs a loaded sale until a read completes.
    ''' </summary>
    Private Sub FrmJuntar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Host default, overwritten below with strServerName after ReadDatFile runs.
        TxbSQLSvr.Text = Net.Dns.GetHostName & "\SQLEXPRESS,1433"
        ' GetFullPath keeps the trailing separator. Later code relies on it when it appends names
        ' such as tmpBD/ or z7za.exe directly to mPathRootBin.
        mPathRootBin = Path.GetFullPath("C:/SepPdv/")
        Directory.CreateDirectory(mPathRootBin)
        ' The settings file takes the executable's base name with a .dat extension and lives in
        ' mPathRootBin.
        strDatFile = mPathRootBin & "/" & Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".dat"
        ReadDatFile()
        TxbSQLSvr.Text = strServerName

        DTP1.Format = DateTimePickerFormat.Custom
        DTP1.CustomFormat = "dd/MM/yyyy"
        ' Defaults to yesterday. MaxDate of today keeps the saved backup from being dated in the
        ' future.
        DTP1.Value = Today.AddDays(-1)
        DTP1.MaxDate = Today
        ' Stays disabled until BGWLeer_RunWorkerCompleted reports a successful read.
        DTP1.Enabled = False
        BtnJoin.Enabled = False
        BtnSave.Enabled = False
        BtnClean_1.Enabled = False
        BtnClean_2.Enabled = False

        ' Pads the labels so they keep their width before any totals exist.
        LblFecVta.Text = "Fecha de la Venta : " & String.Empty.PadLeft(10, " ")
        LblOrdVta.Text = "Venta : " & String.Empty.PadLeft(13, " ")
        LblOrdIva.Text = "Iva : " & String.Empty.PadLeft(13, " ")
        LblOrdTotalVta.Text = "Total Venta : " & String.Empty.PadLeft(13, " ")

        ' Places the embedded resource files in the current folder and in mPathRootBin, which
        ' include the archiver that the 7-Zip wrappers start.
        GetResources()
    End Sub

    ''' <summary>
    ''' Reads a backup as sale 1. The server name typed by the user is persisted before anything
    ''' else, even when a worker is busy.
    ''' </summary>
    Private Sub BtnOpenOrder1_Click(sender As Object, e As EventArgs) Handles BtnOpenOrder1.Click
        strServerName = TxbSQLSvr.Text
        WriteDatFile()
        ' Both workers share the form's fields and tables, so no new read starts while either is
        ' running.
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Then
            Exit Sub
        End If

        Dim strYear As String
        ' The dialog opens in the current year's backup folder, not the folder of the sale's own
        ' year.
        strYear = DateTime.Now.ToString("yyyy")
        Dim fichero As New System.Windows.Forms.OpenFileDialog With {
                .InitialDirectory = Path.GetFullPath("C:/SierraBDBak/Pdv/" & strYear),
                .FileName = "",
                .Filter = "BK files |BK*.zip|all files (*.*)|*.*"}


        If (fichero.ShowDialog() = DialogResult.OK) Then

            strBKFilePath = fichero.FileName
            ' intVenta must be set before LeerVenta, because ReadSQLDb, CalcTotales and the
            ' completion handler all route their results through it.
            intVenta = 1
            ' Fresh tables mean that a failed read leaves an empty grid rather than the previous
            ' sale's rows.
            PdvCta_1 = New DataTable
            PdvCdx_1 = New DataTable
            PdvPag_1 = New DataTable

            LeerVenta()
        End If
    End Sub
    ''' <summary>
    ''' Reads a backup as sale 2 while keeping strBKFilePath on sale 1's zip.
    ''' </summary>
    Private Sub BtnOpenOrder2_Click(sender As Object, e As EventArgs) Handles BtnOpenOrder2.Click
        strServerName = TxbSQLSvr.Text
        WriteDatFile()
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Then
            Exit Sub
        End If

        Dim strYear As String
        strYear = DateTime.Now.ToString("yyyy")
        Dim fichero As New System.Windows.Forms.OpenFileDialog With {
                .InitialDirectory = Path.GetFullPath("C:/SierraBDBak/Pdv/" & strYear),
                .FileName = "",
                .Filter = "BK files |BK*.zip|all files (*.*)|*.*"}


        If (fichero.ShowDialog() = DialogResult.OK) Then
            ' Saves sale 1's path. LeerVenta hands the new path to the worker as its argument, so
            ' restoring strBKFilePath right after the call cannot change what the worker reads.
            strBKFilePath_1 = strBKFilePath
            strBKFilePath = fichero.FileName
            ' Routes this read into the _2 tables and the DGVVenta_2 grid.
            intVenta = 2
            PdvCta_2 = New DataTable
            PdvCdx_2 = New DataTable
            PdvPag_2 = New DataTable

            LeerVenta()
            ' Puts sale 1's zip back for GrabarVenta, which rebuilds from strBKFilePath.
            strBKFilePath = strBKFilePath_1
        End If
    End Sub

    ''' <summary>
    ''' Clears the shared totals, sets the connection values used by every SQL helper, and starts
    ''' BGWLeer on strBKFilePath.
    ''' </summary>
    Sub LeerVenta()

        ' Zeroed here so the labels never show the previous sale's figures if the read fails
        ' before CalcTotales runs.
        decSubTotal = 0
        decIva = 0
        decTotal = 0
        ' The server text is trimmed once here; all connection strings below read mStrSQLPdvSvr.
        mStrSQLPdvSvr = TxbSQLSvr.Text.Trim
        mStrSQLPdvUsr = "sa"
        mStrSQLPdvPas = "<password>"

        If BGWLeer.IsBusy Then
            Exit Sub
        End If
        ' Resets the progress bar and bolProc before the run. The completion handler treats
        ' bolProc False as an error.
        Pb1.Value = 0
        Pb1.Maximum = 100
        LblMsg.Text = ""
        bolProc = False
        BGWLeer.WorkerReportsProgress = True
        BGWLeer.WorkerSupportsCancellation = True
        ' The path travels as the worker argument, so later changes to strBKFilePath do not affect
        ' the running read.
        BGWLeer.RunWorkerAsync(strBKFilePath)
    End Sub

    ''' <summary>
    ''' The Boolean returned by CargaVenta is discarded. Success reaches the UI only through
    ''' bolProc.
    ''' </summary>
    Private Sub BGWLeer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGWLeer.DoWork
        CargaVenta(CStr(e.Argument))
    End Sub

    ''' <summary>
    ''' Runs on the worker thread: derives the database name, drops any leftover copy, unzips,
    ''' attaches, reads the tables, drops the database again, then totals. Each step runs only if
    ''' the previous one succeeded. For example, BK20141025.zip gives strDBName
    ''' BDPdv20141025_SepPdv.
    ''' </summary>
    Function CargaVenta(strFile As String) As Boolean
        Try
            Dim strDat As String = Path.GetFileNameWithoutExtension(strFile)

            Try
                ' Keeps the first ten characters: BK20141025_1530 becomes BK20141025. A shorter
                ' name makes Substring throw, and the empty Catch keeps the whole name.
                strDat = strDat.Substring(0, 10)
            Catch ex As Exception
            End Try

            ' Removing "BK" leaves the date part, such as 20141025, which is joined into the
            ' database name.
            strDat = strDat.Replace("BK", "")
            strDBName = "BDPdv" & strDat & "_SepPdv"
            intBar = 0
            strMsg = "Separando BD anterior."
            ' The value passed is ignored. The ProgressChanged handler reads intBar and strMsg, so
            ' these are set before every report.
            BGWLeer.ReportProgress(100)

            If File.Exists(strFile) Then
                ' Extraction and attach both work under tmpBD, which is created up front in case
                ' an earlier run deleted it.
                Directory.CreateDirectory(mPathRootBin & "tmpBD/")
                ' 2 - Clean BD

                If SQLCmdDrop(strDBName) Then
                    ' 3 - Extract files
                    intBar = 16
                    ' Continues only when SQLCmdDrop returned True, which it also does when no
                    ' such database existed.
                    strMsg = "Extrayendo archivos."
                    BGWLeer.ReportProgress(100)
                    ' Unzips into tmpBD/<strDBName>. SQLCmdAttach then looks for the data and log
                    ' files in that folder's bdpdv subfolder.
                    If Extract7z(strFile, mPathRootBin & "tmpBD/" & strDBName) Then
                        ' 4 - Attach Db
                        intBar = 32
                        strMsg = "Adjuntando BD."
                        BGWLeer.ReportProgress(100)
                        ' Attaches the extracted files under strDBName so ReadSQLDb can open them
                        ' by name.
                        If SQLCmdAttach(strDBName) Then
                            ' 5 - Get Info from DB
                            intBar = 48
                            strMsg = "Leyendo Informacion."
                            BGWLeer.ReportProgress(100)
                            ' ReadSQLDb copies the tables into the _1, _2 or shared set selected
                            ' by intVenta, and sets mDtFecVta from PdvPrm.
                            If ReadSQLDb(strDBName) Then   ' Lee y carga en Dataset
                                ' 6 - Separate New BD
                                intBar = 64
                                strMsg = "Separando BD."
                                BGWLeer.ReportProgress(100)

                                ' 7 - Clean temp folder
                                SQLCmdDrop(strDBName)
                                ' The database is dropped before the folder is deleted, because
                                ' SQL Server keeps attached data and log files open.
                                Directory.Delete(mPathRootBin & "tmpBD/", True)

                                intBar = 80
                                strMsg = "Calculando Totales."
                                BGWLeer.ReportProgress(100)

                                ' Fills the shared totals and counters that RefreshLabels shows in
                                ' the completion handler.
                                CalcTotales(intVenta)

                                intBar = 100
                                strMsg = "Finalizando."
                                BGWLeer.ReportProgress(100)
                                ' Reached only after every step succeeded.
                                bolProc = True
                            Else
                                MsgBox("Error al leer Base de datos")
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception is shown, and bolProc stays False, so the completion handler reports
            ' an error.
            MsgBox(ex.Message)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Runs on the UI thread and mirrors the fields the worker last set.
    ''' </summary>
    Private Sub BGWLeer_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWLeer.ProgressChanged
        Pb1.Value = intBar
        LblMsg.Text = strMsg

    End Sub

    ''' <summary>
    ''' On success, enables the date picker and the clean buttons for loaded sales. Join is enabled
    ''' only when sale 1 has rows, and Save stays off until a join is done. The grid is rebound
    ''' whether or not the read succeeded.
    ''' </summary>
    Private Sub BGWLeer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGWLeer.RunWorkerCompleted
        If bolProc Then
            intBar = 100
            LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
            BtnSave.Enabled = False
            DTP1.Enabled = True
            ' Join needs sale 1 as its target, so an empty sale 1 leaves it disabled.
            If PdvCta_1.Rows.Count > 0 Then
                BtnJoin.Enabled = True
                BtnClean_1.Enabled = True
            End If

            If PdvCta_2.Rows.Count > 0 Then
                BtnClean_2.Enabled = True
            End If
        Else
            intBar = 0
            LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
        End If

        If intVenta = 1 Then
            ' The first FormatoDgvOrder call sets the grid's own properties on an empty grid. The
            ' second runs after binding, because column widths, formats and row colors need the
            ' bound columns and rows.
            DGVVenta_1.DataSource = Nothing
            FormatoDgvOrder(DGVVenta_1, Color.GreenYellow)
            DGVVenta_1.DataSource = PdvCta_1
            FormatoDgvOrder(DGVVenta_1, Color.GreenYellow)
        Else
            DGVVenta_2.DataSource = Nothing
            FormatoDgvOrder(DGVVenta_2, Color.GreenYellow)
            DGVVenta_2.DataSource = PdvCta_2
            FormatoDgvOrder(DGVVenta_2, Color.GreenYellow)
        End If

        ' Shows the totals CalcTotales left in the shared fields, on the label set of the sale
        ' just read.
        RefreshLabels(intVenta)
    End Sub

    ''' <summary>
    ''' Writes the shared totals from CalcTotales to the labels: 1 or 3 selects sale 1's labels, and
    ''' 3 is the save path, whose result is shown in sale 1's grid. Any other value selects sale 2's
    ''' labels. CalcTotales must run for the same sale first, or the labels show another sale's
    ''' figures.
    ''' </summary>
    Sub RefreshLabels(intLb As Object)
        If intLb = 1 Or intLb = 3 Then
            ' mDtFecVta comes from PdvPrm in the last database ReadSQLDb read.
            LblFecVta.Text = "Fecha de la Venta : " & mDtFecVta.ToString("yyyy/MM/dd")
            ' N2 gives two decimals with the current culture's group separators. For example,
            ' 1234.5 shows as 1,234.50 when the separator is a comma, right-aligned in 13
            ' characters.
            LblOrdVta.Text = "Venta : " & decSubTotal.ToString("N2").PadLeft(13, " ")
            LblOrdIva.Text = "Iva : " & decIva.ToString("N2").PadLeft(13, " ")
            LblOrdTotalVta.Text = "Total Venta : " & decTotal.ToString("N2").PadLeft(13, " ")
            ' The open-accounts amount carries its account count on the same label, for example
            ' "Abierto : 58.00 Ctas:1".
            LblOrdTotalAbierto.Text = "Abierto : " & decAbierto.ToString("N2").PadLeft(13, " ") & " Ctas:" & intCtasAbierto
            LblOrdTotalDiasAnt.Text = "Dias Ant : " & decDiasAnt.ToString("N2").PadLeft(13, " ") & " Ctas:" & intCtasDiasAnt

            LblOrdCtasAbierto.Text = "Ctas: " & intCtasAbierto.ToString.PadLeft(5, " ")
            LblOrdCtasDiasAnt.Text = "Ctas: " & intCtasDiasAnt.ToString.PadLeft(5, " ")
            LblOrdCtas.Text = "Ctas: " & intCtas.ToString.PadLeft(5, " ")

            ' With rows loaded the range is shown as is. With an empty table, zeros become blank
            ' boxes, as after BtnClean_1.
            If PdvCta_1.Rows.Count > 0 Then
                TxbInicial.Text = intMin
                TxbFinal.Text = intMax
                TxbTotalReg.Text = intTotRec
            Else
                If intMin = 0 Then
                    TxbInicial.Text = ""
                Else
                    TxbInicial.Text = intMin
                End If

                If intMax = 0 Then
                    TxbFinal.Text = ""
                Else
                    TxbFinal.Text = intMax
                End If

                If intTotRec = 0 Then
                    TxbTotalReg.Text = ""
                Else
                    TxbTotalReg.Text = intTotRec
                End If
            End If
        Else
            ' Sale 2's labels, used for intLb 2, which BtnOpenOrder2's read and BtnClean_2 pass.
            LblFecVta_2.Text = "Fecha de la Venta : " & mDtFecVta.ToString("yyyy/MM/dd")
            LblOrdVta_2.Text = "Venta : " & decSubTotal.ToString("N2").PadLeft(13, " ")
            LblOrdIva_2.Text = "Iva : " & decIva.ToString("N2").PadLeft(13, " ")
            LblOrdTotalVta_2.Text = "Total Venta : " & decTotal.ToString("N2").PadLeft(13, " ")
            LblOrdTotalAbierto_2.Text = "Abierto : " & decAbierto.ToString("N2").PadLeft(13, " ") & " Ctas:" & intCtasAbierto
            LblOrdTotalDiasAnt_2.Text = "Dias Ant : " & decDiasAnt.ToString("N2").PadLeft(13, " ") & " Ctas:" & intCtasDiasAnt

            LblOrdCtasAbierto_2.Text = "Ctas: " & intCtasAbierto.ToString.PadLeft(5, " ")
            LblOrdCtasDiasAnt_2.Text = "Ctas: " & intCtasDiasAnt.ToString.PadLeft(5, " ")
            LblOrdCtas_2.Text = "Ctas: " & intCtas.ToString.PadLeft(5, " ")

            If PdvCta_2.Rows.Count > 0 Then
                TxbInicial_2.Text = intMin
                TxbFinal_2.Text = intMax
                TxbTotalReg_2.Text = intTotRec
            Else
                If intMin = 0 Then
                    TxbInicial_2.Text = ""
                Else
                    TxbInicial_2.Text = intMin
                End If

                If intMax = 0 Then
                    TxbFinal_2.Text = ""
                Else
                    TxbFinal_2.Text = intMax
                End If

                If intTotRec = 0 Then
                    TxbTotalReg_2.Text = ""
                Else
                    TxbTotalReg_2.Text = intTotRec
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Loads PdvCta, PdvCdx and PdvPag from the attached database, each with an extra SepPdv marker
    ''' column, into the set picked by intVenta, and reads the sale date from PdvPrm. It returns
    ''' False only when an exception escapes. Empty tables still count as success.
    ''' </summary>
    Function ReadSQLDb(strDBName As String) As Boolean
        ReadSQLDb = True
        Dim strSQL As String
        Dim dtPdvCta As New DataTable

        ' SQL login connection to the named database, with the server and credentials set by
        ' LeerVenta.
        Dim strConx As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBName

        Try
            Using cnx As New SqlClient.SqlConnection(strConx)
                cnx.Open()
                ' Ordered by consecutive number, so RearrangePtr's sale 2 numbering, which follows
                ' row order, also follows the original numbering.
                strSQL = "SELECT * FROM dbo.PdvCta ORDER BY PdvCta_Con"
                Using dad As New SqlClient.SqlDataAdapter(strSQL, cnx)
                    ' FillSchema loads column types, and the key if the table has one, before the
                    ' extra column is added. SepPdv therefore sits after all database columns, and
                    ' BulkDbToSQL removes it before copying back.
                    dad.FillSchema(dtPdvCta, SchemaType.Source)
                    ' DefaultValue "" makes every filled row start unmarked rather than null.
                    ' CalcTotales's NOT LIKE 'd' filters and dgvColors's string comparisons rely
                    ' on this.
                    dtPdvCta.Columns.Add("SepPdv", GetType(String)).DefaultValue = ""

                    dad.Fill(dtPdvCta)
                End Using
                For Each row In dtPdvCta.Rows
                    ' An open account gets "a" and a carried-forward account gets "f". When both
                    ' hold, the second test wins, so StaAbi "0" with Fwd "f" ends as "f".
                    If row("PdvCta_StaAbi") = "0" Then
                        row("SepPdv") = "a"
                    End If
                    If row("PdvCta_Fwd") = "f" Then
                        row("SepPdv") = "f"
                    End If
                Next


                ' Copy detaches the result from dtPdvCta, which is replaced with a new table for
                ' each query below.
                If intVenta = 1 Then
                    PdvCta_1 = dtPdvCta.Copy
                ElseIf intVenta = 2 Then
                    PdvCta_2 = dtPdvCta.Copy
                ElseIf intVenta = 3 Then
                    PdvCta = dtPdvCta.Copy
                End If

                dtPdvCta = New DataTable
                ' Unordered query, so PdvCdx rows keep the server's order. RearrangePtr numbers
                ' PdvCdx_Cve in that row order.
                strSQL = "SELECT * FROM dbo.PdvCdx"
                Using dad As New SqlClient.SqlDataAdapter(strSQL, cnx)
                    dad.FillSchema(dtPdvCta, SchemaType.Source)
                    dtPdvCta.Columns.Add("SepPdv", GetType(String)).DefaultValue = ""

                    dad.Fill(dtPdvCta)
                End Using


                If intVenta = 1 Then
                    PdvCdx_1 = dtPdvCta.Copy
                ElseIf intVenta = 2 Then
                    PdvCdx_2 = dtPdvCta.Copy
                ElseIf intVenta = 3 Then
                    PdvCdx = dtPdvCta.Copy
                End If

                dtPdvCta = New DataTable
                strSQL = "SELECT * FROM dbo.PdvPag"
                Using dad As New SqlClient.SqlDataAdapter(strSQL, cnx)
                    dad.FillSchema(dtPdvCta, SchemaType.Source)
                    dtPdvCta.Columns.Add("SepPdv", GetType(String)).DefaultValue = ""

                    dad.Fill(dtPdvCta)
                End Using

                If intVenta = 1 Then
                    PdvPag_1 = dtPdvCta.Copy
                ElseIf intVenta = 2 Then
                    PdvPag_2 = dtPdvCta.Copy
                ElseIf intVenta = 3 Then
                    PdvPag = dtPdvCta.Copy
                End If

                dtPdvCta = New DataTable
                ' PdvPrm is read without schema and without a SepPdv column. Only its first row's
                ' sale date is used.
                strSQL = "SELECT * FROM dbo.PdvPrm"
                Using dad As New SqlClient.SqlDataAdapter(strSQL, cnx)
                    dad.Fill(dtPdvCta)
                End Using

                If dtPdvCta.Rows.Count > 0 Then
                    Try
                        ' A date that cannot be parsed leaves mDtFecVta as DateTime.MinValue. A
                        ' null date fails the conversion to String and lands in the Catch, which
                        ' logs and shows it without failing the read.
                        DateTime.TryParse(dtPdvCta.Rows(0)("PdvPrm_FecVta"), mDtFecVta)

                        ' Also kept as yyyyMMdd text, for example 20141025.
                        mStrFechaVta = mDtFecVta.ToString("yyyyMMdd")
                    Catch ex As Exception
                        WriteErrLog(strMsg & " - " & ex.Message)
                        MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)
                    End Try
                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.Message)
            ' Only this path returns False. CargaVenta then reports the read error and skips the
            ' cleanup steps.
            ReadSQLDb = False
        End Try
    End Function


    ''' <summary>
    ''' Recomputes every shared total and counter from a copy of the chosen sale's PdvCta, leaving
    ''' out rows marked "d". Example: row A with Sub 100, Iva 16, StaAbi '1', Fwd '0'; row B with
    ''' 50, 8, '0', '0'; row C with 20, 3.2, '1', 'f'; row D marked "d". These give subtotal 100,
    ''' Iva 16, total 116, open 58, previous days 23.2, and one account in each count.
    ''' </summary>
    Sub CalcTotales(intLbl As Object)
        ' Everything starts at zero, so an empty or unknown sale shows zeros rather than stale
        ' figures.
        decSubTotal = 0
        decIva = 0
        decTotal = 0
        decAbierto = 0
        decDiasAnt = 0
        intCtas = 0
        intCtasAbierto = 0
        intCtasDiasAnt = 0
        intMax = 0
        intMin = 0
        intTotRec = 0

        Dim tmpPdvCta As New DataTable

        ' 1 and 2 pick a sale, and 3 picks the table reread after saving. Any other value leaves
        ' an empty table and all totals at zero.
        If intLbl = 1 Then
            tmpPdvCta = PdvCta_1.Copy
        ElseIf intLbl = 2 Then
            tmpPdvCta = PdvCta_2.Copy
        ElseIf intLbl = 3 Then
            tmpPdvCta = PdvCta.Copy
        End If


        If tmpPdvCta.Rows.Count > 0 Then
            ' NOT LIKE 'd' without wildcards excludes exactly the marked rows. Current sales are
            ' closed accounts (StaAbi '1') that are not carried forward (Fwd '0'). Sum over no
            ' matching rows yields DBNull, which is mapped to zero.
            Dim suma1 = tmpPdvCta.Compute("Sum(PdvCta_Sub)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0'")
            If IsDBNull(suma1) Then
                decSubTotal = 0
            Else
                decSubTotal = suma1
            End If

            suma1 = tmpPdvCta.Compute("Sum(PdvCta_Iva)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0'")
            If IsDBNull(suma1) Then
                decIva = 0
            Else
                decIva = suma1
            End If

            ' Total is subtotal plus Iva of the same closed, current accounts.
            decTotal = decSubTotal + decIva

            'Total Abierto 
            suma1 = tmpPdvCta.Compute("Sum(PdvCta_Sub)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '0' AND PdvCta_Fwd = '0'")
            ' Open accounts (StaAbi '0', Fwd '0') fold subtotal and Iva into the single figure
            ' decAbierto.
            If IsDBNull(suma1) Then
                decAbierto = 0
            Else
                decAbierto = suma1
            End If

            suma1 = tmpPdvCta.Compute("Sum(PdvCta_Iva)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '0' AND PdvCta_Fwd = '0'")
            If IsDBNull(suma1) Then
                decAbierto += 0
            Else
                decAbierto += suma1
            End If

            'Total Dias Anteriores
            suma1 = tmpPdvCta.Compute("Sum(PdvCta_Sub)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '1' AND PdvCta_Fwd = 'f'")
            ' Accounts carried from previous days (StaAbi '1', Fwd 'f') also fold subtotal and Iva
            ' into one figure.
            If IsDBNull(suma1) Then
                decDiasAnt = 0
            Else
                decDiasAnt = suma1
            End If

            suma1 = tmpPdvCta.Compute("Sum(PdvCta_Iva)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '1' AND PdvCta_Fwd = 'f'")
            If IsDBNull(suma1) Then
                decDiasAnt += 0
            Else
                decDiasAnt += suma1
            End If

            'Total Cuentas
            suma1 = tmpPdvCta.Compute("Count(PdvCta_Sub)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '1' AND PdvCta_Fwd = '0'")
            ' Count(PdvCta_Sub) counts non-null subtotals in the filter. It returns 0 rather than
            ' DBNull when no row matches.
            If IsDBNull(suma1) Then
                intCtas = 0
            Else
                intCtas = suma1
            End If

            'Total Cuentas Abierto 
            suma1 = tmpPdvCta.Compute("Count(PdvCta_Sub)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '0' AND PdvCta_Fwd = '0'")
            If IsDBNull(suma1) Then
                intCtasAbierto = 0
            Else
                intCtasAbierto = suma1
            End If

            'Total Cuentas Dias Anteriores
            suma1 = tmpPdvCta.Compute("Count(PdvCta_Sub)", "SepPdv NOT LIKE 'd' AND PdvCta_StaAbi = '1' AND PdvCta_Fwd = 'f'")
            If IsDBNull(suma1) Then
                intCtasDiasAnt = 0
            Else
                intCtasDiasAnt = suma1
            End If

            ' Highest and lowest consecutive numbers among all unmarked rows, whatever their
            ' status. These fill the range boxes.
            Dim suma99 = tmpPdvCta.Compute("MAX(PdvCta_Con)", "SepPdv NOT LIKE 'd' ")
            If IsDBNull(suma99) Then
                intMax = 0
            Else
                intMax = suma99
            End If

            suma99 = tmpPdvCta.Compute("MIN(PdvCta_Con)", "SepPdv NOT LIKE 'd' ")
            If IsDBNull(suma99) Then
                intMin = 0
            Else
                intMin = suma99
            End If

            ' The record total includes rows marked "d", unlike every figure above.
            intTotRec = tmpPdvCta.Rows.Count
        End If
    End Sub

    ''' <summary>
    ''' Applies fixed grid behaviour, then per-column widths, date and number formats, alignment and
    ''' row colors. Each column setting runs only if the bound table has that column, so the same
    ''' routine serves an unbound grid and any of the tables.
    ''' </summary>
    Sub FormatoDgvOrder(dgv1 As DataGridView, colColor As Color)
        Try
            dgv1.ReadOnly = True
            dgv1.AllowUserToAddRows = False
            ' Overridden later in this routine to False. Rows leave the grid only by being marked
            ' and then joined.
            dgv1.AllowUserToDeleteRows = True
            dgv1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgv1.AllowUserToResizeColumns = True
            dgv1.AllowUserToResizeRows = False
            dgv1.AdvancedCellBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.Single
            dgv1.AdvancedCellBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.Single
            dgv1.AdvancedCellBorderStyle.Bottom = DataGridViewAdvancedCellBorderStyle.None
            dgv1.AdvancedCellBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None
            dgv1.RowTemplate.ReadOnly = True
            dgv1.RowTemplate.Height = 18
            dgv1.RowTemplate.Resizable = DataGridViewTriState.False
            dgv1.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dgv1.ColumnHeadersHeight = 18
            dgv1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgv1.ColumnHeadersVisible = True
            dgv1.RowHeadersVisible = False
            ' colColor becomes the alternating style. dgvColors also paints even-indexed unmarked
            ' rows with it explicitly.
            Dim cellStyle As New DataGridViewCellStyle With {.BackColor = colColor}
            dgv1.AlternatingRowsDefaultCellStyle = cellStyle
            dgv1.AllowUserToDeleteRows = False

            'Anchos de columnas
            If dgv1.Columns.Contains("PdvCta_Con") Then dgv1.Columns("PdvCta_Con").Width = 40
            ' Widths are in pixels. The numeric amount columns share 95 so their N2 figures line
            ' up.
            If dgv1.Columns.Contains("PdvCta_Hor") Then dgv1.Columns("PdvCta_Hor").Width = 40
            If dgv1.Columns.Contains("PdvCta_Fec") Then dgv1.Columns("PdvCta_Fec").Width = 125
            If dgv1.Columns.Contains("PdvCta_Pos") Then dgv1.Columns("PdvCta_Pos").Width = 24
            If dgv1.Columns.Contains("PdvCta_Cta") Then dgv1.Columns("PdvCta_Cta").Width = 48
            If dgv1.Columns.Contains("PdvCta_Per") Then dgv1.Columns("PdvCta_Per").Width = 30
            If dgv1.Columns.Contains("PdvCta_Not") Then dgv1.Columns("PdvCta_Not").Width = 24
            If dgv1.Columns.Contains("PdvCta_Abr") Then dgv1.Columns("PdvCta_Abr").Width = 36
            If dgv1.Columns.Contains("PdvCta_Cla") Then dgv1.Columns("PdvCta_Cla").Width = 24
            If dgv1.Columns.Contains("PdvCta_Cli") Then dgv1.Columns("PdvCta_Cli").Width = 95
            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").Width = 95
            If dgv1.Columns.Contains("PdvCta_Iva") Then dgv1.Columns("PdvCta_Iva").Width = 95
            If dgv1.Columns.Contains("PdvCta_Cre") Then dgv1.Columns("PdvCta_Cre").Width = 95
            If dgv1.Columns.Contains("PdvCta_Cam") Then dgv1.Columns("PdvCta_Cam").Width = 95
            If dgv1.Columns.Contains("PdvCta_Caj") Then dgv1.Columns("PdvCta_Caj").Width = 35
            If dgv1.Columns.Contains("PdvCta_Fol") Then dgv1.Columns("PdvCta_Fol").Width = 60
            If dgv1.Columns.Contains("PdvCta_Loc") Then dgv1.Columns("PdvCta_Loc").Width = 24
            If dgv1.Columns.Contains("PdvCta_Hrc") Then dgv1.Columns("PdvCta_Hrc").Width = 42
            If dgv1.Columns.Contains("PdvCta_Sta") Then dgv1.Columns("PdvCta_Sta").Width = 24
            If dgv1.Columns.Contains("PdvCta_Env") Then dgv1.Columns("PdvCta_Env").Width = 24
            If dgv1.Columns.Contains("PdvCta_NomCta") Then dgv1.Columns("PdvCta_NomCta").Width = 252
            If dgv1.Columns.Contains("PdvCta_NumImp") Then dgv1.Columns("PdvCta_NumImp").Width = 24
            If dgv1.Columns.Contains("PdvCta_TipVxt") Then dgv1.Columns("PdvCta_TipVxt").Width = 24
            If dgv1.Columns.Contains("PdvCta_StaAbi") Then dgv1.Columns("PdvCta_StaAbi").Width = 24
            If dgv1.Columns.Contains("PdvCta_Pro") Then dgv1.Columns("PdvCta_Pro").Width = 95
            If dgv1.Columns.Contains("PdvCta_91") Then dgv1.Columns("PdvCta_91").Width = 95
            If dgv1.Columns.Contains("PdvCta_92") Then dgv1.Columns("PdvCta_92").Width = 95
            If dgv1.Columns.Contains("PdvCta_93") Then dgv1.Columns("PdvCta_93").Width = 95
            If dgv1.Columns.Contains("PdvCta_94") Then dgv1.Columns("PdvCta_94").Width = 95
            If dgv1.Columns.Contains("PdvCta_95") Then dgv1.Columns("PdvCta_95").Width = 95
            If dgv1.Columns.Contains("PdvCta_96") Then dgv1.Columns("PdvCta_96").Width = 95
            If dgv1.Columns.Contains("PdvCta_97") Then dgv1.Columns("PdvCta_97").Width = 95
            If dgv1.Columns.Contains("PdvCta_98") Then dgv1.Columns("PdvCta_98").Width = 95
            If dgv1.Columns.Contains("PdvCta_99") Then dgv1.Columns("PdvCta_99").Width = 95
            If dgv1.Columns.Contains("PdvCta_FolTxt") Then dgv1.Columns("PdvCta_FolTxt").Width = 60
            If dgv1.Columns.Contains("PdvCta_Dia") Then dgv1.Columns("PdvCta_Dia").Width = 24
            If dgv1.Columns.Contains("PdvCta_Tip") Then dgv1.Columns("PdvCta_Tip").Width = 24
            If dgv1.Columns.Contains("PdvCta_Hom") Then dgv1.Columns("PdvCta_Hom").Width = 30
            If dgv1.Columns.Contains("PdvCta_Fwd") Then dgv1.Columns("PdvCta_Fwd").Width = 24
            If dgv1.Columns.Contains("PdvCta_Nota") Then dgv1.Columns("PdvCta_Nota").Width = 24
            If dgv1.Columns.Contains("PdvCta_StaEsEfe") Then dgv1.Columns("PdvCta_StaEsEfe").Width = 24
            If dgv1.Columns.Contains("PdvCta_NumPro") Then dgv1.Columns("PdvCta_NumPro").Width = 24
            If dgv1.Columns.Contains("PdvCta_SubCalc") Then dgv1.Columns("PdvCta_SubCalc").Width = 95
            If dgv1.Columns.Contains("PdvCta_IvaCalc") Then dgv1.Columns("PdvCta_IvaCalc").Width = 95
            If dgv1.Columns.Contains("PdvCta_StaWeb") Then dgv1.Columns("PdvCta_StaWeb").Width = 24
            If dgv1.Columns.Contains("PdvCta_FecImp") Then dgv1.Columns("PdvCta_FecImp").Width = 126
            If dgv1.Columns.Contains("SepPdv") Then dgv1.Columns("SepPdv").Width = 24

            'Formato de fechas
            If dgv1.Columns.Contains("PdvCta_Fec") Then dgv1.Columns("PdvCta_Fec").DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"
            ' Dates show with seconds, for example 2014/10/25 18:30:05.
            If dgv1.Columns.Contains("PdvCta_FecImp") Then dgv1.Columns("PdvCta_FecImp").DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"

            'Alineacion
            If dgv1.Columns.Contains("PdvCta_FolTxt") Then dgv1.Columns("PdvCta_FolTxt").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            ' Numeric columns are right-aligned so decimal points line up with the N2 format set
            ' below.
            If dgv1.Columns.Contains("PdvCta_Fol") Then dgv1.Columns("PdvCta_Fol").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Iva") Then dgv1.Columns("PdvCta_Iva").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Cre") Then dgv1.Columns("PdvCta_Cre").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Cam") Then dgv1.Columns("PdvCta_Cam").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Pro") Then dgv1.Columns("PdvCta_Pro").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_91") Then dgv1.Columns("PdvCta_91").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_92") Then dgv1.Columns("PdvCta_92").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_93") Then dgv1.Columns("PdvCta_93").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_94") Then dgv1.Columns("PdvCta_94").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_95") Then dgv1.Columns("PdvCta_95").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_96") Then dgv1.Columns("PdvCta_96").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_97") Then dgv1.Columns("PdvCta_97").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_98") Then dgv1.Columns("PdvCta_98").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_99") Then dgv1.Columns("PdvCta_99").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_SubCalc") Then dgv1.Columns("PdvCta_SubCalc").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_IvaCalc") Then dgv1.Columns("PdvCta_IvaCalc").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            'Formato numerico
            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").DefaultCellStyle.Format = "N2"
            ' N2 shows two decimals with group separators, matching the totals labels.
            If dgv1.Columns.Contains("PdvCta_Iva") Then dgv1.Columns("PdvCta_Iva").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Cre") Then dgv1.Columns("PdvCta_Cre").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Cam") Then dgv1.Columns("PdvCta_Cam").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Pro") Then dgv1.Columns("PdvCta_Pro").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_91") Then dgv1.Columns("PdvCta_91").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_92") Then dgv1.Columns("PdvCta_92").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_93") Then dgv1.Columns("PdvCta_93").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_94") Then dgv1.Columns("PdvCta_94").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_95") Then dgv1.Columns("PdvCta_95").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_96") Then dgv1.Columns("PdvCta_96").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_97") Then dgv1.Columns("PdvCta_97").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_98") Then dgv1.Columns("PdvCta_98").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_99") Then dgv1.Columns("PdvCta_99").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_SubCalc") Then dgv1.Columns("PdvCta_SubCalc").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_IvaCalc") Then dgv1.Columns("PdvCta_IvaCalc").DefaultCellStyle.Format = "N2"

            ' Row colors come last, because they set per-cell styles that override the grid
            ' defaults set above.
            dgvColors(dgv1)
            dgv1.ClearSelection()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the marker for rows still unmarked, then colors each row by its marker: "d" yellow,
    ''' "a" light coral, "f" light blue. Unmarked rows alternate between the grid's alternating
    ''' color on even indexes and white on odd ones. It expects SepPdv, PdvCta_StaAbi and PdvCta_Fwd
    ''' columns when any row is bound.
    ''' </summary>
    Sub dgvColors(dgv1 As DataGridView)
        For i As Integer = 0 To dgv1.Rows.Count - 1
            ' Re-derives "a" or "f" for rows whose marker was cleared, for example after
            ' MarcaCuentaBorrar unmarks a "d". As in ReadSQLDb, "f" wins over "a".
            If dgv1.Rows(i).Cells("SepPdv").Value.ToString = "" Then
                If dgv1.Rows(i).Cells("PdvCta_StaAbi").Value = "0" Then
                    dgv1.Rows(i).Cells("SepPdv").Value = "a"
                End If
                If dgv1.Rows(i).Cells("PdvCta_Fwd").Value = "f" Then
                    dgv1.Rows(i).Cells("SepPdv").Value = "f"
                End If
            End If

            ' A "d" mark takes precedence, so an open or carried-forward account shows yellow once
            ' marked.
            If dgv1.Rows(i).Cells("SepPdv").Value.ToString = "d" Then
                For j As Integer = 0 To dgv1.Rows(i).Cells.Count - 1
                    dgv1.Rows(i).Cells(j).Style.BackColor = Color.Yellow
                Next
            ElseIf dgv1.Rows(i).Cells("SepPdv").Value.ToString = "a" Then
                For j As Integer = 0 To dgv1.Rows(i).Cells.Count - 1
                    dgv1.Rows(i).Cells(j).Style.BackColor = Color.LightCoral
                Next
            ElseIf dgv1.Rows(i).Cells("SepPdv").Value.ToString = "f" Then
                For j As Integer = 0 To dgv1.Rows(i).Cells.Count - 1
                    dgv1.Rows(i).Cells(j).Style.BackColor = Color.LightBlue
                Next
            ElseIf i Mod 2 = 0 Then
                ' Explicit per-cell colors are needed here because per-cell styles set earlier
                ' would otherwise outlive a change of marker.
                For j As Integer = 0 To dgv1.Rows(i).Cells.Count - 1
                    dgv1.Rows(i).Cells(j).Style.BackColor = dgv1.AlternatingRowsDefaultCellStyle.BackColor
                Next
            Else
                For j As Integer = 0 To dgv1.Rows(i).Cells.Count - 1
                    dgv1.Rows(i).Cells(j).Style.BackColor = Color.White
                Next
            End If
        Next
        ' Clears selection so the freshly painted colors are not hidden by the selection
        ' highlight.
        dgv1.ClearSelection()
    End Sub

    ''' <summary>
    ''' Writes each embedded resource to a file in the current folder, named by its key with "_"
    ''' turned into "." (a key z7za_exe would become z7za.exe). It copies the file into mPathRootBin
    ''' if it is missing there. Existing files are never overwritten.
    ''' </summary>
    Sub GetResources()
        Try
            Dim resEntry As DictionaryEntry
            Dim resFilename As String
            Dim resData As Object

            ' mlstResourceFiles lists only the files this call actually created in the current
            ' folder.
            mlstResourceFiles.Clear()
            For Each resEntry In My.Resources.ResourceManager.GetResourceSet(Globalization.CultureInfo.CurrentCulture, True, True)
                resFilename = resEntry.Key.ToString.Replace("_", ".")
                resData = resEntry.Value
                ' Writes the file only when missing. Such files are also recorded in
                ' mlstResourceFiles.
                If Not File.Exists(CurDir() & "/" & resFilename) Then
                    File.WriteAllBytes(CurDir() & "/" & resFilename, resData)
                    mlstResourceFiles.Add(CurDir() & "/" & resFilename)
                End If

                Try
                    ' A failed copy for one resource is ignored, and the loop goes on with the
                    ' next.
                    If Not File.Exists(mPathRootBin + resFilename) Then
                        File.Copy(CurDir() & "/" & resFilename, mPathRootBin + resFilename, False)
                    End If

                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops the named database if it exists, forcing other connections off first. It returns True
    ''' whenever the batch ran, whether or not a database was found.
    ''' </summary>
    Function SQLCmdDrop(ByVal dbName As String) As Boolean
        Dim strSQL As String
        ' Doubling "]" keeps the name inside its brackets as an identifier: a]b becomes [a]]b].
        Dim strDbId As String = Replace(dbName, "]", "]]")

        Dim strConn As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"

        ' SINGLE_USER WITH ROLLBACK IMMEDIATE rolls back and closes other sessions, so DROP is not
        ' blocked by open connections. USE master keeps this session out of the database being
        ' dropped.
        strSQL = "
    USE master

    IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
    BEGIN
       ALTER DATABASE [" & strDbId & "]
       SET SINGLE_USER WITH ROLLBACK IMMEDIATE
       DROP DATABASE [" & strDbId & "]
       SELECT 1
    END
    ELSE
    SELECT 0"

        Try
            Using cnx As New SqlClient.SqlConnection(strConn)
                cnx.Open()
                Using cmd As New SqlClient.SqlCommand(strSQL, cnx)
                    ' The existence test takes the name as a parameter. The ALTER and DROP
                    ' identifiers cannot be parameters, so they use the bracket-escaped text.
                    cmd.Parameters.AddWithValue("@dbName", dbName)
                    ' The 1 or 0 result is not read, which is why a missing database still yields
                    ' True.
                    cmd.ExecuteScalar()
                End Using
                cnx.Close()
            End Using
            SQLCmdDrop = True
        Catch ex As Exception
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)
            SQLCmdDrop = False
        End Try
    End Function

    ''' <summary>
    ''' Attaches the data and log files extracted for dbName under that name and makes sa its owner.
    ''' Both files must exist, and each failure is logged, shown and returns False.
    ''' </summary>
    Function SQLCmdAttach(ByVal dbName As String) As Boolean
        Dim strCmdText, strConnCmd As String

        Try
            ' Files are expected at tmpBD/<dbName>/bdpdv/<dbName without _SepPdv>_Data.MDF and
            ' _Log.LDF. For a name with no suffix, such as the save path, that is the name
            ' RenameDBFiles produced.
            Dim strMDFFile As String = mPathRootBin & "tmpBD/" & dbName & "/bdpdv/" & dbName.Replace("_SepPdv", "") & "_Data.MDF"
            Dim strLDFFile As String = mPathRootBin & "tmpBD/" & dbName & "/bdpdv/" & dbName.Replace("_SepPdv", "") & "_Log.LDF"

            ' Both files are checked before connecting, so the message names the exact missing
            ' file.
            If File.Exists(strMDFFile) Then
                If File.Exists(strLDFFile) Then
                    Dim strDbId As String = Replace(dbName, "]", "]]")
                    strConnCmd = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"
                    ' The single quotes in the paths are doubled so a path containing "'" stays
                    ' one string literal. FOR ATTACH reuses the existing files instead of creating
                    ' new ones.
                    strCmdText = "
                        USE master

                        CREATE DATABASE [" & strDbId & "] ON
                        (FILENAME = '" & Replace(strMDFFile, "'", "''") & "'),
                        (FILENAME = '" & Replace(strLDFFile, "'", "''") & "')
                        FOR ATTACH

                        -- 5 - Switch owner to system admin
                        ALTER AUTHORIZATION ON DATABASE::[" & strDbId & "] TO SA"

                    Try
                        Using cnx As New SqlClient.SqlConnection(strConnCmd)
                            cnx.Open()
                            Using cmd As New SqlClient.SqlCommand(strCmdText, cnx)
                                ' Runs the attach and the owner change as one batch.
                                cmd.ExecuteNonQuery()
                            End Using
                            cnx.Close()
                        End Using
                        SQLCmdAttach = True

                    Catch ex As Exception
                        WriteErrLog(strMsg & " - " & ex.Message)
                        MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)
                        SQLCmdAttach = False
                    End Try
                Else
                    WriteErrLog("Archivo " & strLDFFile & " No Encontrado!!")
                    MsgBox("Archivo " & strLDFFile & " No Encontrado!!")
                    SQLCmdAttach = False
                End If
            Else
                WriteErrLog("Archivo " & strMDFFile & " No Encontrado!!")
                MsgBox("Archivo " & strMDFFile & " No Encontrado!!")
                SQLCmdAttach = False
            End If

        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)

            SQLCmdAttach = False
        End Try
    End Function

    ''' <summary>
    ''' Detaches the named database after forcing other sessions off. It returns True only when the
    ''' database existed and the batch reported 1, and False when none existed or an error occurred.
    ''' </summary>
    Function SQLCmdDetach(ByVal dbName As String) As Boolean
        Dim strSQLCmd, strConn As String
        Dim retVal As Integer
        Dim strDbId As String = Replace(dbName, "]", "]]")

        strConn = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"
        ' MULTI_USER is restored before detaching, so the files reattach in normal multi-user
        ' mode. The 'true' argument of sp_detach_db skips updating statistics on detach.
        strSQLCmd = "
USE master

IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
BEGIN
   ALTER DATABASE [" & strDbId & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE
   ALTER DATABASE [" & strDbId & "] SET MULTI_USER
   EXEC sp_detach_db @dbName, 'true'
   SELECT 1
END
ELSE
SELECT 0"

        Try
            Using cnx As New SqlClient.SqlConnection(strConn)
                cnx.Open()
                Using cmd As New SqlClient.SqlCommand(strSQLCmd, cnx)
                    cmd.Parameters.AddWithValue("@dbName", dbName)
                    ' ExecuteScalar returns the first result set's value. USE and ALTER produce no
                    ' result set, so this is the 1 or 0 from the SELECT.
                    retVal = cmd.ExecuteScalar()
                End Using
                cnx.Close()
            End Using
            If retVal = 1 Then
                SQLCmdDetach = True
            Else
                SQLCmdDetach = False
            End If
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)

            SQLCmdDetach = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps _7z7z so that an exception is logged and shown with the current step's message and
    ''' turns into False.
    ''' </summary>
    Function AddTo7z(strZipname As String, strFiles As String) As Boolean
        Try
            AddTo7z = _7z7z(strZipname, strFiles)
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)

            AddTo7z = False
        End Try
    End Function

    ''' <summary>
    ''' Valid only once sale 1 holds rows. Join is enabled only by a successful read that leaves
    ''' sale 1 non-empty.
    ''' </summary>
    Private Sub BtnJoin_Click(sender As Object, e As EventArgs) Handles BtnJoin.Click
        JuntarVenta()
    End Sub

    ''' <summary>
    ''' Marks the PdvCdx and PdvPag rows that belong to "d"-marked accounts of each sale, deletes
    ''' every marked row in all six tables, renumbers both sales through RearrangePtr, and imports
    ''' sale 2's rows into sale 1. It then totals and redisplays the merged sale 1.
    ''' </summary>
    Sub JuntarVenta()
        Dim strFiltro As String
        Dim dtAux As New DataTable
        Dim strFiltro2 As String = String.Empty
        strServerName = TxbSQLSvr.Text
        WriteDatFile()

        Try
            Dim dRows() As DataRow = Nothing
            strFiltro = "SepPdv = 'd'"
            If PdvCta_1.Rows.Count > 0 Then
                ' Collects sale 1's accounts marked for deletion.
                dRows = PdvCta_1.Select(strFiltro, "")
            End If
            If dRows.Count > 0 Then
                dtAux = dRows.CopyToDataTable
            End If
            strFiltro2 = String.Empty
            For Each dr As DataRow In dtAux.Rows
                ' Builds an OR filter from each marked account's first column. Two marked accounts
                ' 7 and 9 give "PdvCdx_Ptr = '7' OR PdvCdx_Ptr = '9'".
                strFiltro2 &= "PdvCdx_Ptr = '" & dr(0) & "' OR "
            Next
            If strFiltro2.Length > 0 Then
                ' Drops the trailing " OR ", which is exactly four characters.
                strFiltro2 = strFiltro2.Remove(strFiltro2.Length - 4)
            End If
            If PdvCdx_1.Rows.Count > 0 Then
                If dtAux.Rows.Count > 0 Then
                    ' The child rows of the marked accounts get the same "d", so they are deleted
                    ' with their account.
                    dRows = PdvCdx_1.Select(strFiltro2, "")
                End If
                If dRows.Count > 0 Then
                    For Each dr In dRows
                        dr("SepPdv") = "d"
                    Next
                End If
            End If

            strFiltro2 = String.Empty
            For Each dr As DataRow In dtAux.Rows
                strFiltro2 &= "PdvPag_Ptr = '" & dr(0) & "' OR "
            Next
            If strFiltro2.Length > 0 Then
                strFiltro2 = strFiltro2.Remove(strFiltro2.Length - 4)
            End If
            If PdvPag_1.Rows.Count > 0 Then
                If dtAux.Rows.Count > 0 Then
                    dRows = PdvPag_1.Select(strFiltro2, "")
                End If
                If dRows.Count > 0 Then
                    For Each dr In dRows
                        dr("SepPdv") = "d"
                    Next
                End If
            End If

            ' Reset so sale 2's filters are built only from sale 2's marked accounts.
            dtAux = New DataTable
            If PdvCta_2.Rows.Count > 0 Then
                dRows = PdvCta_2.Select(strFiltro, "")
            End If
            If dRows.Count > 0 Then
                dtAux = dRows.CopyToDataTable
            End If
            strFiltro2 = String.Empty
            For Each dr As DataRow In dtAux.Rows
                strFiltro2 &= "PdvCdx_Ptr = '" & dr(0) & "' OR "
            Next
            If strFiltro2.Length > 0 Then
                strFiltro2 = strFiltro2.Remove(strFiltro2.Length - 4)
            End If
            If PdvCdx_2.Rows.Count > 0 Then
                If dtAux.Rows.Count > 0 Then
                    dRows = PdvCdx_2.Select(strFiltro2, "")
                End If
                If dRows.Count > 0 Then
                    For Each dr In dRows
                        dr("SepPdv") = "d"
                    Next
                End If
            End If

            strFiltro2 = String.Empty
            For Each dr As DataRow In dtAux.Rows
                strFiltro2 &= "PdvPag_Ptr = '" & dr(0) & "' OR "
            Next
            If strFiltro2.Length > 0 Then
                strFiltro2 = strFiltro2.Remove(strFiltro2.Length - 4)
            End If
            If PdvPag_2.Rows.Count > 0 Then
                If dtAux.Rows.Count > 0 Then
                    dRows = PdvPag_2.Select(strFiltro2, "")
                End If
                If dRows.Count > 0 Then
                    For Each dr In dRows
                        dr("SepPdv") = "d"
                    Next
                End If
            End If

            ' Delete marks the rows, and AcceptChanges below removes them from the tables for
            ' good.
            For Each dr As DataRow In PdvCta_1.Rows
                If dr("SepPdv") = "d" Then
                    dr.Delete()
                End If
            Next
            For Each dr As DataRow In PdvCdx_1.Rows
                If dr("SepPdv") = "d" Then
                    dr.Delete()
                End If
            Next
            For Each dr As DataRow In PdvPag_1.Rows
                If dr("SepPdv") = "d" Then
                    dr.Delete()
                End If
            Next
            For Each dr As DataRow In PdvCta_2.Rows
                If dr("SepPdv") = "d" Then
                    dr.Delete()
                End If
            Next
            For Each dr As DataRow In PdvCdx_2.Rows
                If dr("SepPdv") = "d" Then
                    dr.Delete()
                End If
            Next
            For Each dr As DataRow In PdvPag_2.Rows
                If dr("SepPdv") = "d" Then
                    dr.Delete()
                End If
            Next

            ' After this no deleted rows remain, so the renumbering and ImportRow see only the
            ' kept rows.
            PdvCta_1.AcceptChanges()
            PdvCdx_1.AcceptChanges()
            PdvPag_1.AcceptChanges()
            PdvCta_2.AcceptChanges()
            PdvCdx_2.AcceptChanges()
            PdvPag_2.AcceptChanges()


            ' Sale 2 is appended only when renumbering succeeded. Otherwise its numbers could
            ' collide with sale 1's.
            If RearrangePtr() = True Then
                For Each dr As DataRow In PdvCta_2.Rows
                    ' ImportRow copies values by column name. The helper columns F and S have
                    ' already been removed, so both tables share the same columns.
                    PdvCta_1.ImportRow(dr)
                Next
                For Each dr As DataRow In PdvCdx_2.Rows
                    PdvCdx_1.ImportRow(dr)
                Next
                For Each dr As DataRow In PdvPag_2.Rows
                    PdvPag_1.ImportRow(dr)
                Next
            End If

            ' Totals and labels now describe the merged sale 1.
            CalcTotales(1)

            ' RearrangePtr replaced the table objects through DefaultView.ToTable, so both grids
            ' are rebound to the current tables, with the same unbind, format, bind, format order
            ' as after a read.
            DGVVenta_1.DataSource = Nothing
            FormatoDgvOrder(DGVVenta_1, Color.GreenYellow)

            DGVVenta_1.DataSource = PdvCta_1
            FormatoDgvOrder(DGVVenta_1, Color.GreenYellow)

            DGVVenta_2.DataSource = Nothing
            FormatoDgvOrder(DGVVenta_2, Color.GreenYellow)
            DGVVenta_2.DataSource = PdvCta_2
            FormatoDgvOrder(DGVVenta_2, Color.GreenYellow)

            RefreshLabels(1)
            ' Saving becomes possible only after a join.
            BtnSave.Enabled = True
            ' Sale 2 keeps its rows, so joining again would import them twice.
            BtnJoin.Enabled = False
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#Region "7 Zip"

    ''' <summary>
    ''' Runs the archiver from mPathRootBin to add the given files to a zip, collects its output,
    ''' and treats exit codes 0 and 1 as success. Other codes, or an exception while starting or
    ''' reading, return False.
    ''' </summary>
    Public Function _7z7z(ByVal strZipname As String, strFiles As String) As Boolean
        Try

            Dim zip7 As New Process
            Dim strArguments As String
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty

            ' "a" adds to an archive, -tzip selects zip format, -mmt30 sets the thread count, and
            ' -bb3 asks for the most detailed log. Each path is wrapped in quotes so spaces
            ' survive.
            strArguments = "a -tzip -mmt30 -bb3 """ & strZipname & """ """ & strFiles & """"
            zip7.StartInfo.Arguments = strArguments

            zip7.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            zip7.StartInfo.RedirectStandardOutput = True
            zip7.StartInfo.RedirectStandardError = True
            zip7.StartInfo.RedirectStandardInput = True
            zip7.StartInfo.UseShellExecute = False
            zip7.StartInfo.FileName = mPathRootBin & "z7za.exe"
            ' Runs inside tmpBD under mPathRootBin.
            zip7.StartInfo.WorkingDirectory = mPathRootBin & "tmpBD"
            zip7.StartInfo.Verb = "runas"
            zip7.StartInfo.CreateNoWindow = True
            zip7.Start()

            Dim sInput As StreamWriter = zip7.StandardInput
            Dim sOutput As StreamReader = zip7.StandardOutput
            Dim sError As StreamReader = zip7.StandardError

            ' Standard output is read to its end before standard error, then the process is
            ' awaited. Both streams end when the process exits.
            Do While sOutput.EndOfStream = False
                Dim line As String = sOutput.ReadLine()

                mStr7zMsg &= line & vbCrLf
            Loop
            Do While sError.EndOfStream = False
                Dim line As String = sError.ReadLine()

                mStr7zMsgError &= line & vbCrLf
            Loop

            ' Input is closed before waiting, since the process is never sent anything.
            sInput.Close()
            zip7.WaitForExit()
            mExitCode = zip7.ExitCode
            zip7.Close()

            ' Code 1 is a warning, with files still written, so it counts as success like 0.
            If mExitCode = 0 Then
                _7z7z = True

            Else
                If mExitCode = 1 Then
                    _7z7z = True
                Else
                    _7z7z = False
                End If
            End If

        Catch ex As Exception
            WriteErrLog("Error Zip: " & ex.Message)
            MsgBox("Error Zip: " & ex.Message)

            _7z7z = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps _7zUn7z so that an exception is logged and shown with the current step's message and
    ''' turns into False.
    ''' </summary>
    Function Extract7z(strZipname As String, ByVal strTargetDir As String) As Boolean
        Try
            Extract7z = _7zUn7z(strZipname, strTargetDir)
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)

            Extract7z = False
        End Try
    End Function

    ''' <summary>
    ''' Extracts a zip into strDest with the same archiver and output collection as _7z7z.
    ''' </summary>
    Public Function _7zUn7z(ByVal strFile As String, strDest As String) As Boolean
        Try

            Dim zip7 As New Process
            Dim strArguments As String
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty
            ' -y answers every prompt with yes, so existing files are overwritten. "x" keeps
            ' folder paths, -r recurses, and -o, written with no space before the quoted folder,
            ' sets the output folder.
            strArguments = "-y -bb3 x -r """ & strFile & """ -o""" & strDest & """"
            zip7.StartInfo.Arguments = strArguments

            zip7.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            zip7.StartInfo.RedirectStandardOutput = True
            zip7.StartInfo.RedirectStandardError = True
            zip7.StartInfo.RedirectStandardInput = True
            zip7.StartInfo.UseShellExecute = False
            zip7.StartInfo.FileName = mPathRootBin & "z7za.exe"
            zip7.StartInfo.WorkingDirectory = mPathRootBin
            zip7.StartInfo.Verb = "runas"
            zip7.StartInfo.CreateNoWindow = True
            zip7.Start()

            Dim sInput As StreamWriter = zip7.StandardInput
            Dim sOutput As StreamReader = zip7.StandardOutput
            Dim sError As StreamReader = zip7.StandardError
            Do While sOutput.EndOfStream = False
                Dim line As String = sOutput.ReadLine()
                mStr7zMsg &= line & vbCrLf
            Loop
            Do While sError.EndOfStream = False
                Dim line As String = sError.ReadLine()
                mStr7zMsgError &= line & vbCrLf
            Loop
            sInput.Close()
            zip7.WaitForExit()
            mExitCode = zip7.ExitCode
            zip7.Close()

            ' As in _7z7z, exit code 0 or 1 (a warning) is success; a higher code fails.
            _7zUn7z = (mExitCode = 0 Or mExitCode = 1)

        Catch ex As Exception
            WriteErrLog("Error Zip: " & ex.Message)
            MsgBox("Error Zip: " & ex.Message)

            _7zUn7z = False
        End Try
    End Function

#End Region


#Region "Rearrange Code Correlative and Pointers"
    ''' <summary>
    ''' Renumbers sale 1's PdvCta_Con to 0, 1, 2 and so on in consecutive order, remaps PdvCdx_Ptr
    ''' and PdvPag_Ptr to the new numbers, and renumbers PdvCdx_Cve and PdvPag_Con from 0. It then
    ''' does the same for sale 2, starting each number one above sale 1's new maximum, so ImportRow
    ''' can append sale 2 without duplicate numbers. It returns False if any step throws.
    ''' </summary>
    Public Function RearrangePtr() As Boolean
        Dim newCon, newCve, newP As Integer
        Dim dic As Dictionary(Of String, DataRow)
        Dim colCon, colSec, colCdx, colPag As DataColumn
        Dim intCon, intCve, intP, intS As Integer
        Try

            If PdvCta_1.Rows.Count > 0 Then
                ' F holds the new number and S the old one. Their auto-increment values are
                ' overwritten by the loops below. The helper columns are added only when missing.
                colCon = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                colSec = New DataColumn("S", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                colCdx = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                colPag = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}

                If PdvCta_1.Columns.Contains("F") = False Then
                    PdvCta_1.Columns.Add(colCon)
                End If
                If PdvCta_1.Columns.Contains("S") = False Then
                    PdvCta_1.Columns.Add(colSec)
                End If
                If PdvCdx_1.Columns.Contains("F") = False Then
                    PdvCdx_1.Columns.Add(colCdx)
                End If
                If PdvPag_1.Columns.Contains("F") = False Then
                    PdvPag_1.Columns.Add(colPag)
                End If

                ' Sorting the view and taking ToTable reorders the rows physically. PdvCta_1 now
                ' refers to a new table.
                PdvCta_1.DefaultView.Sort = "PdvCta_Con ASC"
                PdvCta_1 = PdvCta_1.DefaultView.ToTable()
                'Creando el new secuencial 
                newCon = 0
                ' F is the rank in ascending order: accounts 5, 7 and 9 get 0, 1 and 2.
                For Each dr As DataRow In PdvCta_1.Rows
                    dr("F") = newCon
                    newCon += 1
                Next
                ' Column 0 is made writable because FillSchema can mark a database identity column
                ' read-only.
                PdvCta_1.Columns(0).ReadOnly = False
                ' Walking from the highest number down, each row keeps its old number in S and
                ' takes its rank: 9 becomes 2, 7 becomes 1, 5 becomes 0.
                PdvCta_1.DefaultView.Sort = "PdvCta_Con DESC"
                PdvCta_1 = PdvCta_1.DefaultView.ToTable()
                For Each dr As DataRow In PdvCta_1.Rows
                    dr("S") = dr("PdvCta_Con")
                    dr("PdvCta_Con") = dr("F")
                Next
                ' Back to ascending order, so the table reads 0, 1, 2 by consecutive number.
                PdvCta_1.DefaultView.Sort = "PdvCta_Con ASC"
                PdvCta_1 = PdvCta_1.DefaultView.ToTable()

                'Proceso para nuevo vuelo de facturas.

                intS = PdvCta_1.Columns("S").Ordinal
                ' The dictionary is keyed on S, the old number, so children that still carry old
                ' pointers can find their account.
                dic = BuildIndex(PdvCta_1, intS)

                ' intP is the position of F, the account's new number, in the rows returned by the
                ' lookup.
                intP = PdvCta_1.Columns("F").Ordinal
                'PdvCdx - PdvCdx_Ptr

                For Each dr As DataRow In PdvCdx_1.Rows
                    Try
                        ' A child pointing at old account 7 now points at 1. The lookup key is the
                        ' pointer value turned to text.
                        If dic.TryGetValue(dr("PdvCdx_Ptr"), rwPlu) Then
                            dr("PdvCdx_Ptr") = rwPlu(intP)
                        Else
                            Try
                                dr("PdvCdx_Ptr") = rwPlu(0)
                            Catch exLupPrev As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                Next

                'PdvPag - PdvPag_Ptr
                For Each dr As DataRow In PdvPag_1.Rows
                    ' Payments that match no account keep their pointer unchanged.
                    If dic.TryGetValue(dr("PdvPag_Ptr"), rwPlu) Then
                        dr("PdvPag_Ptr") = rwPlu(intP)
                    End If
                Next

                ' New PdvCdx keys follow the rows' current order, which is their load order from
                ' the unsorted query, and start at 0.
                PdvCdx_1.Columns(0).ReadOnly = False
                newCve = 0
                For Each dr As DataRow In PdvCdx_1.Rows
                    dr("F") = newCve
                    newCve += 1
                Next

                ' Keys are overwritten from the highest old key down, then the table is re-sorted
                ' by the new keys.
                PdvCdx_1.DefaultView.Sort = "PdvCdx_Cve DESC"
                PdvCdx_1 = PdvCdx_1.DefaultView.ToTable()
                For Each dr As DataRow In PdvCdx_1.Rows
                    dr("PdvCdx_Cve") = dr("F")
                Next
                PdvCdx_1.DefaultView.Sort = "PdvCdx_Cve ASC"
                PdvCdx_1 = PdvCdx_1.DefaultView.ToTable()


                PdvPag_1.Columns(0).ReadOnly = False
                newP = 0
                For Each dr As DataRow In PdvPag_1.Rows
                    dr("F") = newP
                    newP += 1
                Next

                PdvPag_1.DefaultView.Sort = "PdvPag_Con DESC"
                PdvPag_1 = PdvPag_1.DefaultView.ToTable()
                For Each dr As DataRow In PdvPag_1.Rows
                    dr("PdvPag_Con") = dr("F")
                Next

                PdvPag_1.DefaultView.Sort = "PdvPag_Con ASC"
                PdvPag_1 = PdvPag_1.DefaultView.ToTable()

                ' The helper columns go before the tables are used again. ImportRow, the grids and
                ' BulkDbToSQL all work with the original columns plus SepPdv.
                If PdvCta_1.Columns.Contains("F") = True Then
                    PdvCta_1.Columns.Remove("F")
                End If
                If PdvCta_1.Columns.Contains("S") = True Then
                    PdvCta_1.Columns.Remove("S")
                End If
                If PdvCdx_1.Columns.Contains("F") = True Then PdvCdx_1.Columns.Remove("F")
                If PdvPag_1.Columns.Contains("F") = True Then PdvPag_1.Columns.Remove("F")
            End If
            ' Sale 2 numbering starts after sale 1's new maxima. If sale 1 now ends at account 2,
            ' key 40 and payment 15, sale 2's accounts start at 3, its keys at 41 and its payments
            ' at 16.
            If PdvCta_2.Rows.Count > 0 Then
                intCon = PdvCta_1.Compute("Max(PdvCta_Con)", Nothing)
                intCve = PdvCdx_1.Compute("Max(PdvCdx_Cve)", Nothing)
                intP = PdvPag_1.Compute("Max(PdvPag_Con)", Nothing)

                colCon = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                colSec = New DataColumn("S", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                colCdx = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                colPag = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}

                If PdvCta_2.Columns.Contains("F") = False Then
                    PdvCta_2.Columns.Add(colCon)
                End If
                If PdvCta_2.Columns.Contains("S") = False Then
                    PdvCta_2.Columns.Add(colSec)
                End If
                If PdvCdx_2.Columns.Contains("F") = False Then
                    PdvCdx_2.Columns.Add(colCdx)
                End If
                If PdvPag_2.Columns.Contains("F") = False Then
                    PdvPag_2.Columns.Add(colPag)
                End If

                'Creando el new secuencial
                newCon = intCon + 1
                ' F follows sale 2's current row order, which is ascending consecutive order as
                ' loaded. Accounts 1, 2 and 3 get 3, 4 and 5.
                For Each dr As DataRow In PdvCta_2.Rows
                    dr("F") = newCon
                    newCon += 1
                Next
                PdvCta_2.Columns(0).ReadOnly = False

                ' Rewritten from the highest number down. When every new number is above the old
                ' one, as here, no row takes a number that a row not yet rewritten still holds: 3
                ' becomes 5 before 1 becomes 3.
                PdvCta_2.DefaultView.Sort = "PdvCta_Con DESC"
                PdvCta_2 = PdvCta_2.DefaultView.ToTable()

                For Each dr As DataRow In PdvCta_2.Rows
                    dr("S") = dr("PdvCta_Con")
                    dr("PdvCta_Con") = dr("F")
                Next
                PdvCta_2.DefaultView.Sort = "PdvCta_Con ASC"
                PdvCta_2 = PdvCta_2.DefaultView.ToTable()

                'Proceso para nuevo vuelo de facturas.
                intS = PdvCta_2.Columns("S").Ordinal
                ' Same lookup by old number as for sale 1, but built over sale 2's rows.
                dic = BuildIndex(PdvCta_2, intS)

                ' intS now holds the position of F, so the lookups below return the new account
                ' number.
                intS = PdvCta_2.Columns("F").Ordinal
                For Each dr As DataRow In PdvCdx_2.Rows
                    If dic.TryGetValue(dr("PdvCdx_Ptr"), rwPlu) Then
                        dr("PdvCdx_Ptr") = rwPlu(intS)
                    Else
                        Try
                            dr("PdvCdx_Ptr") = rwPlu(0)
                        Catch exLupPrev As Exception
                        End Try

                    End If

                Next
                For Each dr As DataRow In PdvPag_2.Rows
                    ' Unmatched payments keep their pointer, as for sale 1.
                    If dic.TryGetValue(dr("PdvPag_Ptr"), rwPlu) Then
                        dr("PdvPag_Ptr") = rwPlu(intS)
                    End If
                Next

                PdvCdx_2.Columns(0).ReadOnly = False
                ' PdvCdx keys continue one above sale 1's maximum key.
                newCve = intCve + 1
                For Each dr As DataRow In PdvCdx_2.Rows
                    dr("F") = newCve
                    newCve += 1
                Next

                PdvCdx_2.DefaultView.Sort = "PdvCdx_Cve DESC"
                PdvCdx_2 = PdvCdx_2.DefaultView.ToTable()
                For Each dr As DataRow In PdvCdx_2.Rows
                    dr("PdvCdx_Cve") = dr("F")
                Next
                PdvCdx_2.DefaultView.Sort = "PdvCdx_Cve ASC"
                PdvCdx_2 = PdvCdx_2.DefaultView.ToTable()


                PdvPag_2.Columns(0).ReadOnly = False
                ' PdvPag numbers continue one above sale 1's maximum payment number.
                newP = intP + 1
                For Each dr As DataRow In PdvPag_2.Rows
                    dr("F") = newP
                    newP += 1
                Next

                PdvPag_2.DefaultView.Sort = "PdvPag_Con DESC"
                PdvPag_2 = PdvPag_2.DefaultView.ToTable()
                For Each dr As DataRow In PdvPag_2.Rows
                    dr("PdvPag_Con") = dr("F")
                Next
                PdvPag_2.DefaultView.Sort = "PdvPag_Con ASC"
                PdvPag_2 = PdvPag_2.DefaultView.ToTable()

                ' Removing the helpers leaves sale 2 with the same columns as sale 1 for
                ' ImportRow.
                If PdvCta_2.Columns.Contains("F") = True Then PdvCta_2.Columns.Remove("F")
                If PdvCta_2.Columns.Contains("S") = True Then PdvCta_2.Columns.Remove("S")
                If PdvCdx_2.Columns.Contains("F") = True Then PdvCdx_2.Columns.Remove("F")
                If PdvPag_2.Columns.Contains("F") = True Then PdvPag_2.Columns.Remove("F")
            End If

            RearrangePtr = True
        Catch ex As Exception
            WriteErrLog("Apuntadores  -  " & ex.Message)
            MsgBox("Apuntadores - " & ex.Message)

            RearrangePtr = False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Shifts only sale 2's numbers above sale 1's current maxima, without renumbering sale 1:
    ''' accounts and payments start one above, PdvCdx keys ten above. Pointers in PdvCdx_2 and
    ''' PdvPag_2 are remapped to the new account numbers. It returns False if any step throws.
    ''' </summary>
    Function FixNewPtr() As Boolean
        Dim intCon, intCve, intP, newCon, newCve, newP As Integer
        Dim dic As Dictionary(Of String, DataRow)
        Dim col, colCdx, colPag As DataColumn
        Dim intCta As Integer
        Try
            'Proceso para 1X1; va a mandar numeros de facturas mas altos 

            intCon = PdvCta_1.Compute("Max(PdvCta_Con)", Nothing)
            intCve = PdvCdx_1.Compute("Max(PdvCdx_Cve)", Nothing)
            intP = PdvPag_1.Compute("Max(PdvPag_Con)", Nothing)

            If PdvCta_2.Rows.Count > 0 Then


                'Creando columna temporal PdvCta
                col = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}

                If PdvCta_2.Columns.Contains("F") = False Then PdvCta_2.Columns.Add(col)


                'Creando el new secuencial PdvCta_Con
                newCon = intCon + 1
                For Each dr As DataRow In PdvCta_2.Rows
                    dr("F") = newCon
                    newCon += 1
                Next

                ' The index is built on column 0 while it still holds the old numbers. Pointers
                ' must be remapped before the rewrite below, or the lookups would miss.
                dic = BuildIndex(PdvCta_2, 0)

                intCta = PdvCta_2.Columns("F").Ordinal
                'PdvCdx - PdvCdx_Ptr
                For Each dr As DataRow In PdvCdx_2.Rows
                    If dic.TryGetValue(dr("PdvCdx_Ptr"), rwPlu) Then
                        ' A child of old account 4 takes that account's F, for example intCon + 1
                        ' for the first row.
                        dr("PdvCdx_Ptr") = rwPlu(intCta)
                    End If
                Next
                For Each dr As DataRow In PdvPag_2.Rows
                    If dic.TryGetValue(dr("PdvPag_Ptr"), rwPlu) Then
                        dr("PdvPag_Ptr") = rwPlu(intCta)
                    End If
                Next

                'Proceso para PdvCta_Con
                PdvCta_2.Columns(0).ReadOnly = False
                ' Writing from the highest number down keeps the upward shift from reusing a
                ' number still held by an unwritten row.
                PdvCta_2.DefaultView.Sort = "PdvCta_Con DESC"
                PdvCta_2 = PdvCta_2.DefaultView.ToTable()

                'Actualizando Consecutivos
                For Each dr As DataRow In PdvCta_2.Rows
                    dr("PdvCta_Con") = dr("F")
                Next
                PdvCta_2.DefaultView.Sort = "PdvCta_Con ASC"
                PdvCta_2 = PdvCta_2.DefaultView.ToTable()

                'Creando el new secuencial PdvCdx_Cve
                colCdx = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                If PdvCdx_2.Columns.Contains("F") = False Then PdvCdx_2.Columns.Add(colCdx)
                PdvCdx_2.Columns(0).ReadOnly = False
                ' Keys start ten above sale 1's highest key, leaving a gap of nine unused values.
                ' Accounts and payments start only one above.
                newCve = intCve + 10
                For Each dr As DataRow In PdvCdx_2.Rows
                    dr("F") = newCve
                    newCve += 1
                Next

                'Proceso para PdvCdx_Cve
                PdvCdx_2.DefaultView.Sort = "PdvCdx_Cve DESC"
                PdvCdx_2 = PdvCdx_2.DefaultView.ToTable()
                'Actualizando Consecutivos
                For Each dr As DataRow In PdvCdx_2.Rows
                    dr("PdvCdx_Cve") = dr("F")
                Next
                PdvCdx_2.DefaultView.Sort = "PdvCdx_Cve ASC"
                PdvCdx_2 = PdvCdx_2.DefaultView.ToTable()


                'Creando el new secuencial PdvPag_Con
                colPag = New DataColumn("F", GetType(Integer)) With {.AutoIncrementSeed = 0, .AutoIncrementStep = 1, .AutoIncrement = True}
                If PdvPag_2.Columns.Contains("F") = False Then PdvPag_2.Columns.Add(colPag)
                PdvPag_2.Columns(0).ReadOnly = False
                newP = intP + 1
                For Each dr As DataRow In PdvPag_2.Rows
                    dr("F") = newP
                    newP += 1
                Next

                'Proceso para PdvPag_Con
                PdvPag_2.DefaultView.Sort = "PdvPag_Con DESC"
                PdvPag_2 = PdvPag_2.DefaultView.ToTable()
                'Actualizando Consecutivos
                For Each dr As DataRow In PdvPag_2.Rows
                    dr("PdvPag_Con") = dr("F")
                Next
                PdvPag_2.DefaultView.Sort = "PdvPag_Con ASC"
                PdvPag_2 = PdvPag_2.DefaultView.ToTable()

                ' The helper columns are removed so sale 2 again matches sale 1's columns.
                If PdvCta_2.Columns.Contains("F") = True Then PdvCta_2.Columns.Remove("F")
                If PdvCdx_2.Columns.Contains("F") = True Then PdvCdx_2.Columns.Remove("F")
                If PdvPag_2.Columns.Contains("F") = True Then PdvPag_2.Columns.Remove("F")
            End If

            FixNewPtr = True
        Catch ex As Exception
            WriteErrLog("Apuntadores  -  " & ex.Message)
            MsgBox("Apuntadores - " & ex.Message)

            FixNewPtr = False
        End Try
    End Function

    ''' <summary>
    ''' Empties sale 1 and its grid, zeroes and blanks its labels, and disables Join, since a join
    ''' needs sale 1 as its target.
    ''' </summary>
    Private Sub BtnClean_1_Click(sender As Object, e As EventArgs) Handles BtnClean_1.Click
        PdvCta_1 = New DataTable
        PdvCdx_1 = New DataTable
        PdvPag_1 = New DataTable
        DGVVenta_1.DataSource = Nothing
        ' CalcTotales on the empty table zeroes the shared fields. RefreshLabels then shows zeros
        ' and blanks the range boxes.
        CalcTotales(1)
        RefreshLabels(1)
        BtnClean_1.Enabled = False
        BtnJoin.Enabled = False
    End Sub

    ''' <summary>
    ''' Empties sale 2 and its grid, zeroes its labels, and leaves Join as it was. A join with an
    ''' empty sale 2 then only removes marked rows from sale 1 and renumbers it.
    ''' </summary>
    Private Sub BtnClean_2_Click(sender As Object, e As EventArgs) Handles BtnClean_2.Click
        PdvCta_2 = New DataTable
        PdvCdx_2 = New DataTable
        PdvPag_2 = New DataTable
        DGVVenta_2.DataSource = Nothing
        CalcTotales(2)
        RefreshLabels(2)
        BtnClean_2.Enabled = False
    End Sub

    ''' <summary>
    ''' With rows selected in either grid, D or Delete toggles the deletion mark on each selected
    ''' account of that grid.
    ''' </summary>
    Private Sub FrmJuntar_KeyUp(sender As System.Object, e As KeyEventArgs) Handles Me.KeyUp
        Dim strCellV As String
        ' The SelectionChanged handlers keep rows selected in only one grid at a time, so a key
        ' press affects one sale.
        If DGVVenta_1.SelectedRows.Count + DGVVenta_2.SelectedRows.Count = 0 Then
            Exit Sub
        End If
        ' Keys.D converts to the text "D", so the letter and the Delete key take the same path.
        If e.KeyCode.ToString.ToUpper = "D" Or e.KeyCode = Keys.Delete Then
            If e.KeyCode = Keys.Delete Then
                strCellV = "d"
            Else
                strCellV = e.KeyCode.ToString.ToLower
            End If
            For Each dr As DataGridViewRow In DGVVenta_1.SelectedRows
                ' Accounts are found by their PdvCta_Con value, not by grid position, so sorting
                ' the grid does not change which row is marked.
                MarcaCuentaBorrar_1(dr.Cells("PdvCta_Con").Value, strCellV)
            Next
            For Each dr As DataGridViewRow In DGVVenta_2.SelectedRows
                MarcaCuentaBorrar_2(dr.Cells("PdvCta_Con").Value, strCellV)
            Next
        End If

    End Sub
    Private Sub FrmJuntar_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress

    End Sub
    ''' <summary>
    ''' Toggles the "d" mark on sale 1's account with the given consecutive number, then refreshes
    ''' totals, labels and colors. If account 7 is unmarked, "7" selects it and it becomes "d". A
    ''' second press clears it to "", and dgvColors then restores "a" or "f" where they apply.
    ''' </summary>
    Sub MarcaCuentaBorrar_1(ByVal stPtr As String, ByVal stStatus As String)
        Try
            ' The number is spliced unquoted, as a numeric comparison such as "PdvCta_Con = 7". An
            ' empty value makes Select throw, and the empty Catch ignores it.
            Dim dRows() As DataRow = PdvCta_1.Select("PdvCta_Con = " & stPtr & "")
            If dRows.Count > 0 Then
                If dRows(0)("SepPdv") = "d" Then
                    dRows(0)("SepPdv") = ""
                Else
                    dRows(0)("SepPdv") = "d"
                End If
            End If

            ' Totals exclude "d" rows, so marking changes the figures at once.
            CalcTotales(1)
            RefreshLabels(1)
            dgvColors(DGVVenta_1)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same toggle as MarcaCuentaBorrar_1, applied to sale 2's table, labels and grid.
    ''' </summary>
    Sub MarcaCuentaBorrar_2(ByVal stPtr As String, ByVal stStatus As String)
        Try
            Dim dRows() As DataRow = PdvCta_2.Select("PdvCta_Con = " & stPtr & "")
            If dRows.Count > 0 Then
                If dRows(0)("SepPdv") = "d" Then
                    dRows(0)("SepPdv") = ""
                Else
                    dRows(0)("SepPdv") = "d"
                End If
            End If
            CalcTotales(2)
            RefreshLabels(2)
            dgvColors(DGVVenta_2)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps selection exclusive to one grid, so the D or Delete key acts on a single sale.
    ''' </summary>
    Private Sub DGVVenta_1_SelectionChanged(sender As Object, e As EventArgs) Handles DGVVenta_1.SelectionChanged
        If DGVVenta_1.SelectedRows.Count > 0 Then
            DGVVenta_2.ClearSelection()
        End If
    End Sub
    Private Sub DGVVenta_2_SelectionChanged(sender As Object, e As EventArgs) Handles DGVVenta_2.SelectionChanged
        If DGVVenta_2.SelectedRows.Count > 0 Then
            DGVVenta_1.ClearSelection()
        End If
    End Sub


    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        GrabarVenta()
    End Sub

    ''' <summary>
    ''' Prepares the save of the merged sale 1 under the date in DTP1: it copies the tables for the
    ''' worker, derives the zip, backup and database names, and starts BGWGrabar. Nothing starts
    ''' while a read or save is running.
    ''' </summary>
    Sub GrabarVenta()
        strServerName = TxbSQLSvr.Text
        WriteDatFile()

        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Then
            Exit Sub
        End If

        ' Copies are saved, so the worker never touches the tables the grids show. The table names
        ' are set because BulkDbToSQL truncates and bulk-copies by TableName.
        PdvCta = PdvCta_1.Copy
        PdvCdx = PdvCdx_1.Copy
        PdvPag = PdvPag_1.Copy
        PdvCta.TableName = "PdvCta"
        PdvCdx.TableName = "PdvCdx"
        PdvPag.TableName = "PdvPag"

        ' A later ReadSQLDb inside the worker then fills PdvCta, PdvCdx and PdvPag instead of
        ' either sale's tables.
        intVenta = 3

        ' The Original folder is beside sale 1's zip, the file the rebuild starts from.
        strFolderBK = Path.GetDirectoryName(strBKFilePath)
        strNameBk = Path.GetFileName(strBKFilePath)
        strFolderBK &= "/Original"
        Dim strHoraOrg As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        ' A zip already at the new date's name is kept in Original under that name.
        strFileNameBk = strFolderBK & "/BK" & DTP1.Value.ToString("yyyyMMdd") & Path.GetExtension(strBKFilePath)
        ' For a save dated 2014/10/26 at 18:30:05 this ends in BK20141026_20141026_183005 plus the
        ' zip extension. The first date is the chosen sale date and the second is the time of
        ' saving.
        strFileNameBk_T = strFolderBK & "/BK" & DTP1.Value.ToString("yyyyMMdd") & "_" & strHoraOrg & Path.GetExtension(strBKFilePath)
        dtFecVtaNew = DTP1.Value
        ' As in CargaVenta, the "_SepPdv" suffix keeps the working database apart from a database
        ' of that date the server already holds.
        strDBNameNew = "BDPdv" & dtFecVtaNew.ToString("yyyyMMdd") & "_SepPdv"
        Dim strYear = dtFecVtaNew.ToString("yyyy")
        ' The new backup goes to the year folder of the chosen date, not the current year, for
        ' example .../Pdv/2014/BK20141026.zip.
        strNewZipName = Path.GetFullPath("C:/SierraBDBak/Pdv/" & strYear & "/BK" & dtFecVtaNew.ToString("yyyyMMdd") & ".zip")

        Pb1.Value = 0
        Pb1.Maximum = 100
        LblMsg.Text = ""
        bolProc = False
        ' Repeats the busy check made above, with a message for the user.
        If Not BGWGrabar.IsBusy Then
            BGWGrabar.WorkerReportsProgress = True
            BGWGrabar.WorkerSupportsCancellation = True
            BGWGrabar.RunWorkerAsync()
        Else
            MsgBox("Proceso ya se esta ejecutando.")
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It detaches any leftover working database, unzips sale 1's backup
    ''' under the new name, renames its files to the new date, attaches them, replaces the tables
    ''' and date, rereads and totals, detaches, moves aside a zip already at the target name, and
    ''' zips the folder. Each step runs only after the previous one succeeded.
    ''' </summary>
    Private Sub BGWGrabar_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGWGrabar.DoWork
        Try

            ' 2 - Separate 
            intBar = 0
            strMsg = "Separando BD anterior."
            BGWGrabar.ReportProgress(100)

            ' A working database left under this name by an earlier run is detached first, so its
            ' files are released before extraction overwrites them. A result of False, meaning no
            ' such database, is not an error here.
            SQLCmdDetach(strDBNameNew)

            intBar = 12
            strMsg = "Extrayendo archivos."
            BGWGrabar.ReportProgress(100)
            ' Unzips sale 1's original backup into tmpBD/<strDBNameNew>, so the rebuilt database
            ' starts from sale 1's files.
            If Extract7z(strBKFilePath, mPathRootBin & "tmpBD/" & strDBNameNew) Then
                intBar = 24
                strMsg = "Renombrando archivos."
                BGWGrabar.ReportProgress(100)
                Dim stNewFile As String
                ' The file base name is rebuilt from the zip name, as in CargaVenta:
                ' BK20141025.zip gives BDPdv20141025. RenameDBFiles then changes it to the new
                ' date, for example BDPdv20141026.
                stNewFile = Path.GetFileNameWithoutExtension(strBKFilePath)
                stNewFile = stNewFile.Replace("BK", "")
                stNewFile = "BDPdv" & stNewFile
                If RenameDBFiles(stNewFile, strDBNameNew.Replace("_SepPdv", ""), mPathRootBin & "tmpBD/" & strDBNameNew) Then
                    intBar = 36
                    strMsg = "Adjuntando BD."
                    BGWGrabar.ReportProgress(100)

                    If SQLCmdAttach(strDBNameNew) Then
                        intBar = 48
                        strMsg = "Eliminando Registros."
                        BGWGrabar.ReportProgress(100)
                        ' Replaces the three tables with the merged rows and sets PdvPrm's sale
                        ' date to dtFecVtaNew.
                        If GrabaCambiosenBD(strDBNameNew) Then

                            intBar = 60
                            strMsg = "Leyendo informacion de nuevo."
                            BGWGrabar.ReportProgress(100)

                            ' Reads the saved database back into PdvCta and the related tables
                            ' (intVenta is 3). CalcTotales(3) then totals what was actually
                            ' written.
                            If ReadSQLDb(strDBNameNew) Then
                                CalcTotales(3)

                                intBar = 72
                                strMsg = "Separando BD."
                                BGWGrabar.ReportProgress(100)

                                ' Detaching closes the files so the archiver can read them. If
                                ' this fails, nothing is zipped and bolProc stays False.
                                If SQLCmdDetach(strDBNameNew) Then
                                    intBar = 84
                                    strMsg = "Respaldando archivo original."
                                    BGWGrabar.ReportProgress(100)
                                    Directory.CreateDirectory(strFolderBK)
                                    Try
                                        ' A zip already at the target name is moved into Original
                                        ' before being replaced. If Original already has the plain
                                        ' name, the timestamped name is used.
                                        If File.Exists(strNewZipName) Then
                                            If File.Exists(strFileNameBk) Then
                                                File.Move(strNewZipName, strFileNameBk_T)
                                            Else
                                                File.Move(strNewZipName, strFileNameBk)
                                            End If

                                        End If
                                    Catch ex As Exception
                                        intBar = 5
                                        strMsg = "Error al respaldar archivo original."
                                        BGWGrabar.ReportProgress(100)
                                        MsgBox("Error al respaldar archivo original." & vbCrLf + vbCrLf & ex.Message)
                                        ' Leaves bolProc False. The rebuilt files stay in tmpBD,
                                        ' detached and not zipped.
                                        Exit Sub
                                    End Try

                                    intBar = 96
                                    strMsg = "Creando archivos."
                                    BGWGrabar.ReportProgress(100)
                                    ' With the "/*" wildcard, 7-Zip stores paths relative to the
                                    ' folder, so the zip again holds the bdpdv subfolder that
                                    ' extraction and SQLCmdAttach expect.
                                    If AddTo7z(strNewZipName, mPathRootBin & "tmpBD/" & strDBNameNew & "/*") Then
                                        ' Success requires the archiver to exit with code 0 or 1.
                                        bolProc = True
                                    End If

                                Else
                                    MsgBox("No se puede separar " & strDBNameNew)
                                    WriteErrLog("No se puede separar " & strDBNameNew)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and mirrors the fields the save worker last set.
    ''' </summary>
    Private Sub BGWGrabar_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BGWGrabar.ProgressChanged
        Pb1.Value = intBar
        LblMsg.Text = strMsg
    End Sub

    ''' <summary>
    ''' On success, disables Save, Join and the date picker, so the merged rows are not saved twice
    ''' without a new read. Either way, sale 1's grid and labels show PdvCta and the totals left by
    ''' the run.
    ''' </summary>
    Private Sub BGWGrabar_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWGrabar.RunWorkerCompleted
        If bolProc Then
            intBar = 100
            LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
            BtnSave.Enabled = False
            BtnJoin.Enabled = False
            DTP1.Enabled = False
        Else
            intBar = 0
            LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
        End If
        DGVVenta_1.DataSource = Nothing
        FormatoDgvOrder(DGVVenta_1, Color.GreenYellow)

        DGVVenta_1.DataSource = PdvCta
        FormatoDgvOrder(DGVVenta_1, Color.GreenYellow)
        RefreshLabels(1)
    End Sub

    ''' <summary>
    ''' Replaces PdvCta, PdvCdx and PdvPag in the named database with the form's saved copies, in
    ''' that order, stopping at the first failure. It then writes dtFecVtaNew as the sale date on
    ''' every PdvPrm row.
    ''' </summary>
    Function GrabaCambiosenBD(strDBToClean As String) As Boolean
        Dim ret As Boolean = False

        Try
            ' Update table contents

            'Cargar el PdvCta2 a BD
            If BulkDbToSQL(PdvCta, strDBToClean) = False Then
                Return False
            End If
            'Cargar el PdvCdx2 a BD
            If BulkDbToSQL(PdvCdx, strDBToClean) = False Then
                Return False
            End If
            'Cargar el PdvPag2 a BD
            If BulkDbToSQL(PdvPag, strDBToClean) = False Then
                Return False
            End If

            Dim strConx As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBToClean
            Dim strSQL As String
            Using cnx As New SqlClient.SqlConnection(strConx)
                cnx.Open()
                ' There is no WHERE clause, so each PdvPrm row takes the new date. The value is
                ' passed as a parameter rather than text.
                strSQL = "UPDATE PdvPrm SET PdvPrm_FecVta = @FecVta"
                Using cmd As New SqlClient.SqlCommand(strSQL, cnx)
                    cmd.Parameters.AddWithValue("@FecVta", dtFecVtaNew)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ret = True
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)

            ret = False
        End Try

        GrabaCambiosenBD = ret
    End Function

    ''' <summary>
    ''' Empties the table named by dt.TableName and resets its identity, then bulk-copies dt's rows
    ''' without the helper and calculated columns inside one transaction. It returns False when
    ''' either the truncate or the copy fails.
    ''' </summary>
    Function BulkDbToSQL(dt As DataTable, strDBToClean As String) As Boolean
        Dim ret As Boolean = False
        Dim strSQL, strConx As String

        Try
            strConx = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBToClean
            Using cnx As New SqlClient.SqlConnection(strConx)
                cnx.Open()
                ' The table name is spliced into the statement text, so dt.TableName must be
                ' exactly the database table name. GrabarVenta sets it for this.
                strSQL = "TRUNCATE Table " & dt.TableName
                Using cmd As New SqlClient.SqlCommand(strSQL, cnx)
                    cmd.ExecuteNonQuery()
                End Using
                ' RESEED 0 restarts the identity counter after the truncate.
                strSQL = "DBCC CHECKIDENT('" & dt.TableName & "',RESEED,0)"
                Using cmd As New SqlClient.SqlCommand(strSQL, cnx)
                    cmd.ExecuteNonQuery()
                End Using
                ' The truncate is already applied when this connection closes. If the copy below
                ' fails, the table stays empty.
                cnx.Close()
            End Using
        Catch ex As Exception
            WriteErrLog("BulkToSQL 1 - " & dt.TableName & " - " & ex.Message)
            MsgBox("BulkToSQL 1 - " & dt.TableName & " - " & ex.Message)
            ret = False
            BulkDbToSQL = False
            Exit Function
        End Try
        Try
            Dim dtEnvia As DataTable = dt.Copy
            Dim dRows() As DataRow
            If dtEnvia.Columns.Contains("S") Then
                ' When a column S is present, rows whose S is "d" are left out, sorted by the
                ' first column. If none remain, an empty clone with the same columns is sent.
                dRows = dtEnvia.Select("S NOT LIKE 'd'", dtEnvia.Columns(0).ColumnName)
                If dRows.Length > 0 Then
                    dtEnvia = dRows.CopyToDataTable
                Else
                    dtEnvia = dt.Clone
                End If

            End If

            ' Without ColumnMappings, SqlBulkCopy matches columns by position. Every added column
            ' is removed so the remaining ones line up with the destination table.
            If dtEnvia.Columns.Contains("F") Then
                dtEnvia.Columns.Remove("F")
            End If
            If dtEnvia.Columns.Contains("S") Then
                dtEnvia.Columns.Remove("S")
            End If
            If dtEnvia.Columns.Contains("P") Then
                dtEnvia.Columns.Remove("P")
            End If
            If dtEnvia.Columns.Contains("PdvCta_Tot") Then
                dtEnvia.Columns.Remove("PdvCta_Tot")
            End If
            If dtEnvia.Columns.Contains("PdvCdx_Tot") Then
                dtEnvia.Columns.Remove("PdvCdx_Tot")
            End If
            If dtEnvia.Columns.Contains("SepPdv") Then
                dtEnvia.Columns.Remove("SepPdv")
            End If

            ' The destination name comes from the source table, since a table made by
            ' CopyToDataTable or Clone may not carry it.
            dtEnvia.TableName = dt.TableName

            Dim cnx As New SqlClient.SqlConnection(strConx)
            Dim transaction As SqlTransaction

            cnx.Open()
            transaction = cnx.BeginTransaction
            Try
                ' TableLock takes one table-level lock for the copy. The transaction makes the
                ' rows appear all at once or not at all.
                Dim bc As New SqlBulkCopy(cnx, SqlBulkCopyOptions.TableLock, transaction)

                ' The whole table goes in one batch. For an empty table the size is 0, which
                ' SqlBulkCopy also treats as a single batch.
                bc.BatchSize = dtEnvia.Rows.Count
                ' The copy may run for up to 90 seconds before it times out.
                bc.BulkCopyTimeout = 90
                bc.DestinationTableName = dtEnvia.TableName

                bc.WriteToServer(dtEnvia)
                transaction.Commit()

                ret = True

            Catch ex As Exception
                WriteErrLog("BulkToSQL 2 - " & dt.TableName & " - " & ex.Message)
                MsgBox("BulkToSQL 2 - " & dt.TableName & " - " & ex.Message)
                ret = False
            End Try
            cnx.Close()
        Catch ex As Exception
            WriteErrLog("BulkToSQL 3 - " & dt.TableName & " - " & ex.Message)
            MsgBox("BulkToSQL 3 - " & dt.TableName & " - " & ex.Message)
            ret = False
        End Try

        BulkDbToSQL = ret
    End Function

    ''' <summary>
    ''' Renames the extracted data and log files in pathFiles/bdpdv from dbName to dbNewName, for
    ''' example BDPdv20141025_Data.MDF to BDPdv20141026_Data.MDF. It returns True on success and
    ''' False, after logging and showing the error, when a rename throws.
    ''' </summary>
    Function RenameDBFiles(ByVal dbName As String, dbNewName As String, pathFiles As String)
        RenameDBFiles = False

        Dim MDFFile, LDFFile As String
        Dim MDFFileNew, LDFFileNew As String

        Dim MDFFileChk, LDFFileChk As String
        'Files
        MDFFile = pathFiles + "/bdpdv/" & dbName & "_Data.MDF"
        LDFFile = pathFiles + "/bdpdv/" & dbName & "_Log.LDF"
        ' RenameFile takes a bare file name, not a path, so the new names carry no folder.
        MDFFileNew = dbNewName & "_Data.MDF"
        LDFFileNew = dbNewName & "_Log.LDF"
        MDFFileChk = pathFiles + "/bdpdv/" & dbNewName & "_Data.MDF"
        LDFFileChk = pathFiles + "/bdpdv/" & dbNewName & "_Log.LDF"

        Try
            ' A file already at the new name is left alone. This covers saving under the sale's
            ' own date, where the old and new names are the same file.
            If File.Exists(MDFFileChk) = False Then
                My.Computer.FileSystem.RenameFile(MDFFile, MDFFileNew)
            End If

            If File.Exists(LDFFileChk) = False Then
                My.Computer.FileSystem.RenameFile(LDFFile, LDFFileNew)
            End If

            RenameDBFiles = True

        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf + vbCrLf & ex.Message)

            RenameDBFiles = False
        End Try
    End Function


End Class
