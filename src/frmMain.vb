' Loads one day of point-of-sale data from a zip of SQL Server data files, lets the user keep a
' contiguous range of PdvCta_Con numbers and saves that range as a new archive, or rewrites the
' archive with every ticket moved to another date. Each job runs on its own BackgroundWorker
' (BGWLeer, BGWGrabar, BGWDate) through the same chain: extract the zip with z7za.exe into tmpBD,
' attach the files under a database name ending in _SepPdv, work on it by SQL, then drop or detach
' it. Workers and the UI thread share form and module fields: the progress pair intBar and strMsg,
' the bolProc success flag, the loaded PdvCta table, the totals and the range bounds. Opening,
' splitting, saving and the date change each check first that no worker is busy. Save is enabled
' only after SeparaVenta has marked rows, and any edit of the range turns it off again.
Imports System.IO
Imports System.Security.Cryptography

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' Form for the whole split and date-change workflow; its event handlers run on the UI thread,
''' while the DoWork handlers run on pool threads and read and write the same fields.
''' </summary>
Public Class FrmMain
    ''' <summary>
    ''' Working database name used while reading an archive; CargaVenta builds it from the file name
    ''' and drops the database both before and after the read.
    ''' </summary>
    Private strDBName As String
    Private strBKFile As String
    ''' <summary>
    ''' Full path of the archive picked in the open dialog; extraction, backup paths and the
    ''' date-change target are all derived from it.
    ''' </summary>
    Private strBKFilePath As String
    ''' <summary>
    ''' Backup folder, the opened file's folder plus /Original; GrabarVenta and ChangeDate set it
    ''' before starting their workers.
    ''' </summary>
    Private strFolderBK As String
    Private strNameBk As String
    ''' <summary>
    ''' Backup path for an archive about to be replaced, and below it the time-stamped alternative
    ''' used when that path is already taken.
    ''' </summary>
    Private strFileNameBk As String
    Private strFileNameBk_T As String
    ''' <summary>
    ''' Working database name for the save and date-change jobs; it also names the extraction folder
    ''' under tmpBD.
    ''' </summary>
    Private strDBNameNew As String
    Private strDBNameSep As String
    Private strFecVta As String
    ''' <summary>
    ''' Archive written by the save or date-change job; a file already at this path is first moved
    ''' into the backup folder.
    ''' </summary>
    Private strNewZipName As String
    ''' <summary>
    ''' Text of the current step. Workers set it before each ReportProgress, and error dialogs and
    ''' log lines put it first, so a failure names the step it happened in.
    ''' </summary>
    Private strMsg As String
    ''' <summary>
    ''' Target sale date taken from DTP1 when a job starts; EliminaRegistros writes it into
    ''' PdvPrm_FecVta.
    ''' </summary>
    Private dtFecVtaNew As Date
    ''' <summary>
    ''' Progress bar value for the current step, 0 to 100. The ProgressChanged handlers copy it into
    ''' Pb1 and ignore the percentage passed to ReportProgress, which is always 100.
    ''' </summary>
    Private intBar As Integer
    ''' <summary>
    ''' Success flag: cleared before a worker starts and set only when the last step of its chain
    ''' succeeds; the RunWorkerCompleted handlers branch on it.
    ''' </summary>
    Private bolProc As Boolean


    ''' <summary>
    ''' Prepares the work folder, restores the saved server name and leaves every action except
    ''' opening a file disabled until an archive has been read.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Default of this machine's SQLEXPRESS instance on port 1433; it is replaced by
        ' strServerName once ReadDatFile has run.
        TxbSQLSvr.Text = System.Net.Dns.GetHostName() & "\SQLEXPRESS,1433"
        ' GetFullPath keeps the trailing separator, so later code appends names such as tmpBD/ or
        ' z7za.exe straight onto mPathRootBin.
        mPathRootBin = Path.GetFullPath("C:/SepPdv/")
        Directory.CreateDirectory(mPathRootBin)
        ' The settings file is named after the executable, so a renamed copy keeps its own
        ' settings.
        strDatFile = mPathRootBin + "/" + Path.GetFileNameWithoutExtension(Application.ExecutablePath) + ".dat"

        'cargar archivo dat
        ReadDatFile()
        TxbSQLSvr.Text = strServerName

        ' The picker defaults to yesterday, cannot go past today and stays disabled until a read
        ' succeeds.
        DTP1.Format = DateTimePickerFormat.Custom
        DTP1.CustomFormat = "dd/MM/yyyy"
        DTP1.Value = Today.AddDays(-1)
        DTP1.MaxDate = Today

        DTP1.Enabled = False
        BtnSep.Enabled = False
        BtnSave.Enabled = False
        BtnModDate.Enabled = False
        ' The labels are padded with spaces so they keep a width before any totals are shown.
        LblFecVta.Text = "Fecha de la Venta : " & String.Empty.PadLeft(10, " "c)

        LblOrdVta.Text = "Venta : " & String.Empty.PadLeft(13, " "c)
        LblOrdIva.Text = "Iva : " & String.Empty.PadLeft(13, " "c)
        LblOrdTotalVta.Text = "Total Venta : " & String.Empty.PadLeft(13, " "c)

        ' Unpacks the embedded resources to disk during load, before any job can start.
        GetResources()

    End Sub

    ''' <summary>
    ''' The server typed by the user is stored before the dialog opens, so WriteDatFile keeps it
    ''' even when the dialog is cancelled.
    ''' </summary>
    Private Sub BtnOpenOrder_Click(sender As Object, e As EventArgs) Handles BtnOpenOrder.Click
        strServerName = TxbSQLSvr.Text
        WriteDatFile()
        ' A click while any worker runs does nothing; the empty branch is the busy case.
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Or BGWDate.IsBusy Then

        Else
            Dim strYYYY As String = Date.Now.ToString("yyyy")
            ' The dialog starts in the current year's archive folder and its first filter shows
            ' names that start with BK and end in .zip.
            Dim dlgOpen As New OpenFileDialog With {.InitialDirectory = Path.GetFullPath("C:/SierraBDBak/Pdv/" & strYYYY), .FileName = "", .Filter = "BK files |BK*.zip|all files (*.*)|*.*"}
            If dlgOpen.ShowDialog() = DialogResult.OK Then
                strBKFilePath = dlgOpen.FileName
                LeerVenta()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the connection values every SQL helper reads, then starts BGWLeer, whose DoWork calls
    ''' CargaVenta with strBKFilePath.
    ''' </summary>
    Public Sub LeerVenta()

        ' The server name is read from the text box at this moment; the login values on the next
        ' lines are set in code.
        mStrSQLPdvSvr = TxbSQLSvr.Text.Trim()
        mStrSQLPdvUsr = "sa"
        mStrSQLPdvPas = "CHANGE_ME"

        If BGWLeer.IsBusy Then
        Else
            Pb1.Value = 0
            Pb1.Maximum = 100
            LblMsg.Text = ""

            ' Cleared so the completion handler reports an error unless CargaVenta reaches its
            ' final step.
            bolProc = False
            BGWLeer.WorkerReportsProgress = True
            BGWLeer.WorkerSupportsCancellation = True
            BGWLeer.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Reads an archive into PdvCta. It derives a working database name from the file name, drops
    ''' any database left under that name, extracts the zip into tmpBD, attaches the data files,
    ''' reads the tables, then drops the database and deletes tmpBD. Each step runs only when the
    ''' one before succeeded, and progress moves through 0, 16, 32, 48, 64, 80 and 100. It returns
    ''' True on every path, so callers learn the outcome from bolProc, which is set only after the
    ''' last step.
    ''' </summary>
    Public Function CargaVenta(ByVal strFile As String) As Boolean
        Try
            Dim strFecha As String = Path.GetFileNameWithoutExtension(strFile)
            ' Example: a name such as BKyyyyMMdd_x is cut to its first ten characters, BKyyyyMMdd.
            ' A name shorter than ten throws in Substring, and the empty catch keeps the whole
            ' name.
            Try
                strFecha = strFecha.Substring(0, 10)
            Catch ex As Exception
            End Try
            ' Removing BK leaves yyyyMMdd, so the database becomes BDPdvyyyyMMdd_SepPdv;
            ' SQLCmdAttach strips _SepPdv again to find BDPdvyyyyMMdd_Data.MDF among the extracted
            ' files.
            strFecha = strFecha.Replace("BK", "")
            strDBName = "BDPdv" & strFecha & "_SepPdv"
            intBar = 0: strMsg = "Separando BD anterior."
            ' Progress is reported only while running inside BGWLeer; the same method is also
            ' called directly from BGWDate's completion handler, where these calls are skipped.
            If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

            ' A missing file skips every step without a message, leaving bolProc False, so the
            ' completion handler shows the error text.
            If File.Exists(strFile) Then
                Directory.CreateDirectory(mPathRootBin & "tmpBD/")

                ' Dropped first so a database left by an interrupted run does not block the attach
                ' under the same name.
                If SQLCmdDrop(strDBName) Then
                    intBar = 16 : strMsg = "Extrayendo archivos."
                    If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

                    ' Extracted into tmpBD/<database name>, the folder that SQLCmdAttach searches
                    ' for the bdpdv files.
                    If Extract7z(strFile, mPathRootBin & "tmpBD/" & strDBName) Then
                        intBar = 32 : strMsg = "Adjuntando BD."
                        If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

                        If SQLCmdAttach(strDBName) Then
                            intBar = 48 : strMsg = "Leyendo Informacion."
                            If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

                            If ReadSQLDb(strDBName) Then
                                intBar = 64 : strMsg = "Separando BD."
                                If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

                                ' Dropping an attached database also deletes its data files, and
                                ' the whole tmpBD folder is removed next; PdvCta already holds the
                                ' rows in memory.
                                SQLCmdDrop(strDBName)

                                Directory.Delete(mPathRootBin & "tmpBD/", True)
                                intBar = 80 : strMsg = "Calculando Totales."
                                If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

                                ' Straight after a read no row is marked, so the totals cover the
                                ' whole day and intMin and intMax span every PdvCta_Con.
                                CalcTotales()

                                intBar = 100 : strMsg = "Finalizando."
                                If BGWLeer.IsBusy Then BGWLeer.ReportProgress(100)

                                bolProc = True
                            Else
                                MsgBox("Error al leer Base de datos")
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Loads PdvCta, ordered by PdvCta_Con, and the sale date from PdvPrm out of the given
    ''' database. A failed read shows a message and returns False.
    ''' </summary>
    Public Function ReadSQLDb(ByVal strDBName As String) As Boolean
        Dim bolRes As Boolean = True
        ' PdvCdx and PdvPag are reset to empty tables and left unfilled; only PdvCta and PdvPrm
        ' are read from the database.
        PdvCdx = New DataTable
        PdvCta = New DataTable
        PdvPag = New DataTable
        Dim strSQLCmd As String
        Dim dtParam As New DataTable
        ' database= points the connection at the attached working database, so the unqualified dbo
        ' tables resolve there.
        Dim strConSrc As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBName

        Try
            Using SQLConSrc As New SqlConnection(strConSrc)

                SQLConSrc.Open()

                ''TABLA PdvCta
                strSQLCmd = "SELECT * FROM dbo.PdvCta ORDER BY PdvCta_Con"
                Using daSQL As New SqlDataAdapter(strSQLCmd, SQLConSrc)
                    ' FillSchema loads the source column types and key first, so after the extra
                    ' column is added the table holds the source columns plus SepPdv.
                    daSQL.FillSchema(PdvCta, SchemaType.Source)
                    ''AGREGAR COLUMNAS PARA PROCESO DE SEPARADO
                    PdvCta.Columns.Add("SepPdv", GetType(System.String)).DefaultValue = ""

                    ' SepPdv is not in the query result, so each filled row takes its
                    ' DefaultValue, an empty string. SeparaVenta later writes d into rows outside
                    ' the range, and CalcTotales and the grid painting filter on that.
                    daSQL.Fill(PdvCta)
                End Using

                ''TABLA PdvPrm
                strSQLCmd = "SELECT * FROM dbo.PdvPrm"
                Using daSQL As New SqlDataAdapter(strSQLCmd, SQLConSrc)
                    daSQL.Fill(dtParam)
                End Using

                ' Only the first PdvPrm row is used. When PdvPrm_FecVta does not parse, TryParse
                ' sets mDtFecVta to Date.MinValue and returns False without raising an error, and
                ' mStrFechaVta is built from that value.
                If dtParam.Rows.Count > 0 Then
                    Try
                        Date.TryParse(dtParam.Rows(0)("PdvPrm_FecVta"), mDtFecVta)
                        mStrFechaVta = mDtFecVta.ToString("yyyyMMdd")
                    Catch ex As Exception
                        WriteErrLog(strMsg & " - " & ex.Message)
                        MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
                    End Try
                End If

            End Using

            ' Binding the grid is UI work, so it is skipped while any worker runs; the
            ' RunWorkerCompleted handlers rebind PdvCta on the UI thread instead.
            If BGWGrabar.IsBusy Or BGWLeer.IsBusy Or BGWDate.IsBusy Then
            Else
                ' Unbinding first removes the generated columns. Formatting runs before and after
                ' rebinding: the first call sets grid-wide options, the second finds the new
                ' columns and applies widths, formats and row colors.
                DGVOrders.DataSource = Nothing
                FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
                DGVOrders.DataSource = PdvCta
                FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
            bolRes = False
        End Try
        Return bolRes
    End Function
    ''' <summary>
    ''' Sums PdvCta_Sub and PdvCta_Iva over rows not marked d, and records the lowest and highest
    ''' PdvCta_Con among them plus the total row count. Example: rows numbered 1 to 5 with only 2 to
    ''' 4 kept give intMin 2, intMax 4 and intTotRec 5, because the count includes marked rows.
    ''' </summary>
    Public Sub CalcTotales()

        ' Zeroed first so an empty table shows zero totals; intMin, intMax and intTotRec keep
        ' their previous values in that case.
        decSubTotal = 0
        decIva = 0
        decTotal = 0

        If PdvCta.Rows.Count > 0 Then
            ' NOT LIKE 'd' has no wildcard, so it excludes exactly the value d. Sum over no
            ' matching rows returns DBNull, which becomes zero.
            Dim tmpTot = PdvCta.Compute("Sum(PdvCta_Sub)", "SepPdv NOT LIKE 'd' ")
            If IsDBNull(tmpTot) Then
                decSubTotal = 0
            Else
                decSubTotal = CDec(tmpTot)
            End If
            tmpTot = PdvCta.Compute("Sum(PdvCta_Iva)", "SepPdv NOT LIKE 'd' ")
            If IsDBNull(tmpTot) Then
                decIva = 0
            Else
                decIva = CDec(tmpTot)
            End If

            ' The total is computed as subtotal plus tax, not read from a column.
            decTotal = decSubTotal + decIva

            ' The lowest and highest kept numbers become the default range bounds when the
            ' completion handlers fill TxbInicial and TxbFinal.
            tmpTot = PdvCta.Compute("MAX(PdvCta_Con)", "SepPdv NOT LIKE 'd' ")
            If IsDBNull(tmpTot) Then
                intMax = 0
            Else
                intMax = CInt(tmpTot)
            End If

            tmpTot = PdvCta.Compute("MIN(PdvCta_Con)", "SepPdv NOT LIKE 'd' ")
            If IsDBNull(tmpTot) Then
                intMin = 0
            Else
                intMin = CInt(tmpTot)
            End If
            intTotRec = PdvCta.Rows.Count
        End If

        ' Labels are set only when no worker is running; during a job the completion handler
        ' writes them from the same totals.
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Or BGWDate.IsBusy Then
        Else

            LblFecVta.Text = "Fecha de la Venta : " & mDtFecVta.ToString("yyyy/MM/dd")

            LblOrdVta.Text = "Venta : " & decSubTotal.ToString("N2").PadLeft(13, " "c)
            LblOrdIva.Text = "Iva : " & decIva.ToString("N2").PadLeft(13, " "c)
            LblOrdTotalVta.Text = "Total Venta : " & decTotal.ToString("N2").PadLeft(13, " "c)
        End If
    End Sub
    ''' <summary>
    ''' Sets grid-wide options, then fixed widths, formats and alignments for known PdvCta columns,
    ''' and paints rows marked d yellow. Every column setting first checks Contains, so on an
    ''' unbound grid only the grid-wide options take effect.
    ''' </summary>
    Public Sub FormatoDgvOrder1(ByVal dgv1 As DataGridView, ByVal colColor As Color)
        Try
            dgv1.ReadOnly = True
            dgv1.AllowUserToAddRows = False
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

            Dim AlternatingColor As New DataGridViewCellStyle With {.BackColor = colColor}
            dgv1.AlternatingRowsDefaultCellStyle = AlternatingColor

            ' This final setting overrides the True set above, so users cannot delete rows from
            ' the grid.
            dgv1.AllowUserToDeleteRows = False

            ' Widths in pixels for each known column; a column not listed keeps its automatic
            ' width.
            If dgv1.Columns.Contains("PdvCta_Con") Then dgv1.Columns("PdvCta_Con").Width = 40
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
            If dgv1.Columns.Contains("SepPdv") Then dgv1.Columns("SepPdv").Width = 12


            ' Date and time columns are shown down to the second.
            If dgv1.Columns.Contains("PdvCta_Fec") Then dgv1.Columns("PdvCta_Fec").DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"
            If dgv1.Columns.Contains("PdvCta_Imp") Then dgv1.Columns("PdvCta_Imp").DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"

            ' Amount and number columns are right-aligned; the amount columns below also get N2,
            ' two decimals with group separators.
            If dgv1.Columns.Contains("PdvCta_FolTxt") Then dgv1.Columns("PdvCta_FolTxt").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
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

            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").DefaultCellStyle.Format = "N2"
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

            ' Rows outside the chosen range carry d in SepPdv; their cells are painted yellow, and
            ' cell styles take precedence over the alternating row color, so these rows stand out
            ' as the ones to be removed.
            For R = 0 To dgv1.Rows.Count - 1
                If dgv1.Rows(R).Cells("SepPdv").Value.ToString() = "d" Then
                    For C = 0 To dgv1.Rows(R).Cells.Count - 1
                        dgv1.Rows(R).Cells(C).Style.BackColor = Color.Yellow
                    Next
                End If
            Next
            dgv1.ClearSelection()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each embedded resource into the current directory, with each underscore in its name
    ''' turned into a dot, then copies it into mPathRootBin. Example: a resource named a_exe becomes
    ''' a.exe in both places. Files already present are left as they are in both folders.
    ''' </summary>
    Public Sub GetResources()
        Try
            ' The list records only the files this call writes, not ones found already on disk.
            mlstResourceFiles.Clear()
            For Each resEntry As DictionaryEntry In My.Resources.ResourceManager.GetResourceSet(Globalization.CultureInfo.CurrentCulture, True, True)
                Dim strName As String = resEntry.Key.ToString.Replace("_", ".")
                If Not File.Exists(CurDir() & "/" & strName) Then

                    ' resEntry.Value is passed late-bound. A resource that is not a byte array
                    ' throws, and the outer catch then ends the loop for all remaining entries.
                    File.WriteAllBytes(CurDir() & "/" & strName, resEntry.Value)

                    mlstResourceFiles.Add(CurDir() & "/" & strName)
                End If
                ' A failed copy is ignored, so the remaining resources are still processed.
                Try
                    If Not File.Exists(mPathRootBin & strName) Then
                        File.Copy(CurDir() & "/" & strName, mPathRootBin & strName, False)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Drops the named database if it exists. The name goes into the existence check as a parameter
    ''' and into the DDL as a bracketed identifier with ] doubled, since DDL cannot take parameters.
    ''' Setting SINGLE_USER WITH ROLLBACK IMMEDIATE first ends other sessions so the drop is not
    ''' blocked by open connections.
    ''' </summary>
    Public Function SQLCmdDrop(ByVal dbName As String) As Boolean
        Dim acceptedSQLEx As Boolean
        Dim strConSrc As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"
        Dim strSQlcmd As String = vbCrLf & "    USE master" & vbCrLf &
                                           vbCrLf &
                                           "    IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)" & vbCrLf &
                                           "    BEGIN" & vbCrLf &
                                           "       ALTER DATABASE [" & dbName.Replace("]", "]]") & "]" & vbCrLf &
                                           "       SET SINGLE_USER WITH ROLLBACK IMMEDIATE" & vbCrLf &
                                           "       DROP DATABASE [" & dbName.Replace("]", "]]") & "]" & vbCrLf &
                                           "       SELECT 1" & vbCrLf &
                                           "    END" & vbCrLf &
                                           "    ELSE" & vbCrLf &
                                           "    SELECT 0"

        Try
            Using SQLCmSrc As New SqlConnection(strConSrc)
                SQLCmSrc.Open()
                Using SQLCmd As New SqlCommand(strSQlcmd, SQLCmSrc)
                    SQLCmd.Parameters.AddWithValue("@dbName", dbName)
                    ' The selected 1 or 0 is discarded; the function returns True whenever the
                    ' batch runs, including when there was nothing to drop, and False only on an
                    ' exception.
                    SQLCmd.ExecuteScalar()

                End Using
                SQLCmSrc.Close()
            End Using
            acceptedSQLEx = True
        Catch ex As Exception
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            acceptedSQLEx = False
        End Try
        Return acceptedSQLEx
    End Function

    ''' <summary>
    ''' Attaches the extracted data and log files as a database named dbName and gives its ownership
    ''' to SA. Both files must sit under tmpBD/&lt;dbName&gt;/bdpdv and carry dbName without
    ''' _SepPdv: for BDPdvX_SepPdv it needs BDPdvX_Data.MDF and BDPdvX_Log.LDF. A missing file is
    ''' logged, shown and returns False.
    ''' </summary>
    Public Function SQLCmdAttach(ByVal dbName As String) As Boolean
        Dim acceptedSQLEx As Boolean
        Try
            Dim strSQlcmd As String
            Dim strConSrc As String

            Dim strMDFFile As String = mPathRootBin & "tmpBD/" & dbName & "/bdpdv/" & dbName.Replace("_SepPdv", "") & "_Data.MDF"
            Dim strLDFFile As String = mPathRootBin & "tmpBD/" & dbName & "/bdpdv/" & dbName.Replace("_SepPdv", "") & "_Log.LDF"

            If File.Exists(strMDFFile) Then
                If File.Exists(strLDFFile) Then

                    strConSrc = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"
                    ' File paths are embedded as string literals with single quotes doubled, and
                    ' the database name is bracketed with ] doubled, because CREATE DATABASE FOR
                    ' ATTACH takes neither as a parameter.
                    strSQlcmd = vbCrLf & "                        USE master" & vbCrLf & vbCrLf &
                                         "                        CREATE DATABASE [" & dbName.Replace("]", "]]") & "] ON" & vbCrLf &
                                         "                        (FILENAME = '" & strMDFFile.Replace("'", "''") & "')," & vbCrLf &
                                         "                        (FILENAME = '" & strLDFFile.Replace("'", "''") & "')" & vbCrLf &
                                         "                        FOR ATTACH" & vbCrLf & vbCrLf &
                                         "                        -- 5 - Switch owner to system admin" & vbCrLf &
                                         "                        ALTER AUTHORIZATION ON DATABASE::[" & dbName.Replace("]", "]]") & "] TO SA"

                    Try
                        Using SQLCmSrc As New SqlConnection(strConSrc)
                            SQLCmSrc.Open()
                            Using SQLCmd As New SqlCommand(strSQlcmd, SQLCmSrc)

                                SQLCmd.ExecuteNonQuery()
                            End Using
                            SQLCmSrc.Close()
                        End Using

                        acceptedSQLEx = True
                    Catch ex As Exception
                        WriteErrLog(strMsg & " - " & ex.Message)
                        MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
                        acceptedSQLEx = False
                    End Try
                Else
                    WriteErrLog("Archivo " & strLDFFile & " No Encontrado!!")
                    MsgBox("Archivo " & strLDFFile & " No Encontrado!!")
                    acceptedSQLEx = False
                End If
            Else
                WriteErrLog("Archivo " & strMDFFile & " No Encontrado!!")
                MsgBox("Archivo " & strMDFFile & " No Encontrado!!")
                acceptedSQLEx = False
            End If
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            acceptedSQLEx = False
        End Try
        Return acceptedSQLEx
    End Function
    ''' <summary>
    ''' Detaches the database if it exists, releasing its files so they can be zipped. It returns
    ''' True only when the batch selects 1, meaning the database was found and detached; a database
    ''' that does not exist gives False without a message.
    ''' </summary>
    Public Function SQLCmdDetach(ByVal dbName As String) As Boolean
        Dim acceptedSQLEx As Boolean
        Dim strSQlcmd As String
        Dim strConSrc As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"

        Dim intRes As Integer

        ' Single user with immediate rollback ends other connections; the database is set back to
        ' multi user before sp_detach_db, whose 'true' argument skips the statistics update.
        strSQlcmd = vbCrLf & "USE master" & vbCrLf & vbCrLf &
        "IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)" & vbCrLf &
        "BEGIN" & vbCrLf &
        "   ALTER DATABASE [" & dbName.Replace("]", "]]") & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE" & vbCrLf &
        "   ALTER DATABASE [" & dbName.Replace("]", "]]") & "] SET MULTI_USER" & vbCrLf &
        "   EXEC sp_detach_db @dbName, 'true'" & vbCrLf &
        "   SELECT 1" & vbCrLf &
        "END" & vbCrLf &
        "ELSE" & vbCrLf &
        "SELECT 0"

        Try
            Using SQLCmSrc As New SqlConnection(strConSrc)
                SQLCmSrc.Open()
                Using SQLCmd As New SqlCommand(strSQlcmd, SQLCmSrc)
                    SQLCmd.Parameters.AddWithValue("@dbName", dbName)

                    ' ExecuteScalar returns the 1 or 0 selected by the batch, converted to
                    ' Integer.
                    intRes = SQLCmd.ExecuteScalar()
                End Using
                SQLCmSrc.Close()
            End Using

            If intRes = 1 Then
                acceptedSQLEx = True
            Else
                acceptedSQLEx = False
            End If

        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            acceptedSQLEx = False
        End Try
        Return acceptedSQLEx
    End Function
    ''' <summary>
    ''' Wraps _7z7z so an unexpected exception is logged and shown under the current step and the
    ''' call returns False.
    ''' </summary>
    Public Function AddTo7z(ByVal strZipname As String, ByVal strFiles As String) As Boolean
        Try
            Return _7z7z(strZipname, strFiles)
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs z7za.exe from mPathRootBin to add files to a zip, collecting its standard output and
    ''' error text into mStr7zMsg and mStr7zMsgError and its exit code into mExitCode.
    ''' </summary>
    Public Function _7z7z(ByVal strZipname As String, ByVal strFiles As String) As Boolean
        Try
            Dim p As New Process
            Dim strZipArg As String

            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty

            'Next, set the arguments
            strZipArg = "a -tzip -mmt30 -bb3 " & """" & strZipname & """" & " " & """" & strFiles & """"

            p.StartInfo.Arguments = strZipArg

            p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized 'we Don't want to notify the user
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.RedirectStandardError = True
            p.StartInfo.RedirectStandardInput = True
            ' Redirected streams need UseShellExecute set to False; the runas verb applies only to
            ' shell execution, so it does not take effect here.
            p.StartInfo.UseShellExecute = False
            p.StartInfo.FileName = mPathRootBin & "z7za.exe" 'Name of file that we use to zip

            ' The working directory is tmpBD, where the extracted database folders are.
            p.StartInfo.WorkingDirectory = mPathRootBin & "tmpBD" 'the source location 
            p.StartInfo.Verb = "runas"
            p.StartInfo.CreateNoWindow = True

            p.Start() 'Start process
            Dim inputWriter As StreamWriter = p.StandardInput
            Dim outputReader As StreamReader = p.StandardOutput
            Dim outputErrorReader As StreamReader = p.StandardError

            ' Standard output is read to its end, then standard error, and only then does the code
            ' wait for the process to exit.
            Do While Not outputReader.EndOfStream
                Dim strTmp As String = outputReader.ReadLine
                mStr7zMsg = mStr7zMsg & strTmp & vbCrLf
            Loop

            Do While Not outputErrorReader.EndOfStream
                Dim strTmp As String = outputErrorReader.ReadLine
                mStr7zMsgError = mStr7zMsgError & strTmp & vbCrLf
            Loop

            inputWriter.Close()
            p.WaitForExit()
            mExitCode = p.ExitCode

            p.Close()

            '0 No error
            '1 Warning (Non fatal error(s)). For example, one or more files were locked by some other application, so they were not compressed.
            '2 Fatal error
            '7 Command line error
            '8 Not enough memory for operation
            '255 User stopped the process
            If mExitCode = 0 Then
                Return True
            ElseIf mExitCode = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            WriteErrLog("Error Zip: " & ex.Message)
            MsgBox("Error Zip: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps intFinal and the record count in step with the box; a non-numeric entry falls back to
    ''' intMax. Example: start 10 and end 25 give intRecs 16, since both ends count.
    ''' </summary>
    Private Sub TxbFinal_TextChanged(sender As Object, e As EventArgs) Handles TxbFinal.TextChanged
        If IsNumeric(TxbFinal.Text) Then
            intFinal = CInt(TxbFinal.Text)
        Else
            intFinal = intMax
        End If
        intRecs = intFinal - intInicial + 1
        TxbTotalReg.Text = intRecs
        ' Save cuts by these bounds, so a changed range waits for another split.
        BtnSave.Enabled = False
    End Sub

    ''' <summary>
    ''' A non-numeric start falls back to intMin; the count is recomputed the same way as for the
    ''' end box.
    ''' </summary>
    Private Sub TxbInicial_TextChanged(sender As Object, e As EventArgs) Handles TxbInicial.TextChanged
        If IsNumeric(TxbInicial.Text) Then
            intInicial = CInt(TxbInicial.Text)
        Else
            intInicial = intMin
        End If
        intRecs = intFinal - intInicial + 1
        TxbTotalReg.Text = intRecs
        BtnSave.Enabled = False
    End Sub

    ''' <summary>
    ''' Splitting only marks rows in memory, but it is still refused while any worker runs, because
    ''' the workers replace PdvCta.
    ''' </summary>
    Private Sub BtnSep_Click(sender As Object, e As EventArgs) Handles BtnSep.Click
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Or BGWDate.IsBusy Then
            Exit Sub
        Else
            SeparaVenta()
        End If
    End Sub
    ''' <summary>
    ''' Wraps _7zUn7z so an unexpected exception is logged and shown under the current step and the
    ''' call returns False.
    ''' </summary>
    Public Function Extract7z(ByVal strZipname As String, ByVal strTargetDir As String) As Boolean
        Try
            Return _7zUn7z(strZipname, strTargetDir)
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' GrabarVenta does its own busy check before starting the save job.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        GrabarVenta()
    End Sub
    ''' <summary>
    ''' Runs z7za.exe to extract an archive into strDest, capturing its output, error text and exit
    ''' code the same way _7z7z does.
    ''' </summary>
    Public Function _7zUn7z(ByVal strFile As String, ByVal strDest As String) As Boolean
        Try
            Dim p As Process = New Process
            Dim strUnZipArg As String

            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty

            'Next, set the arguments
            strUnZipArg = "-y -bb3 x -r " & """" & strFile & """" & " -o" & """" & strDest & """"

            ' -y answers yes to every prompt, so existing files are overwritten; x keeps the
            ' folder paths stored in the archive, which puts the bdpdv folder under strDest; -r
            ' recurses; -o sets the output folder, with no space before its quoted path.
            p.StartInfo.Arguments = strUnZipArg
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden 'we Don't want to notify the user
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.RedirectStandardError = True
            p.StartInfo.RedirectStandardInput = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.FileName = mPathRootBin & "z7za.exe" 'Name of file that we use to zip

            p.StartInfo.WorkingDirectory = mPathRootBin 'the source location 
            p.StartInfo.Verb = "runas"
            p.StartInfo.CreateNoWindow = True

            p.Start() 'Start process
            Dim inputWriter As StreamWriter = p.StandardInput
            Dim outputReader As StreamReader = p.StandardOutput
            Dim outputErrorReader As StreamReader = p.StandardError

            Do While Not outputReader.EndOfStream
                Dim strTmp As String = outputReader.ReadLine
                mStr7zMsg = mStr7zMsg & strTmp & vbCrLf
            Loop

            Do While Not outputErrorReader.EndOfStream
                Dim strTmp As String = outputErrorReader.ReadLine
                mStr7zMsgError = mStr7zMsgError & strTmp & vbCrLf
            Loop

            inputWriter.Close()
            p.WaitForExit()
            mExitCode = p.ExitCode

            p.Close()

            ' As in _7z7z, exit code 0 or 1 (a warning) is success; a higher code fails.
            Return mExitCode = 0 Or mExitCode = 1

        Catch ex As Exception
            WriteErrLog("Error Zip: " & ex.Message)
            MsgBox("Error Zip: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks each PdvCta row whose PdvCta_Con lies outside intInicial to intFinal with d, clears
    ''' the mark on the rest, recomputes the totals and enables Save. The bounds are inclusive: with
    ''' 10 and 25, rows 10 and 25 stay unmarked. Nothing is removed here; EliminaRegistros applies
    ''' the same bounds to the database during the save.
    ''' </summary>
    Public Sub SeparaVenta()
        Try
            For Each PdvCtaRow In PdvCta.Rows
                ' PdvCta_Con must convert to Integer; an exception ends the loop, leaves Save
                ' disabled and is shown.
                Dim intTmp As Integer = PdvCtaRow("PdvCta_Con")
                If intTmp < intInicial Or intTmp > intFinal Then
                    PdvCtaRow("SepPdv") = "d"
                Else
                    PdvCtaRow("SepPdv") = ""
                End If
            Next
            CalcTotales()
            BtnSave.Enabled = True

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' The grid is rebound whether or not marking succeeded, so the yellow rows always match
        ' the marks currently in PdvCta.
        DGVOrders.DataSource = Nothing
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
        DGVOrders.DataSource = PdvCta
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
    End Sub

    ''' <summary>
    ''' Computes the backup paths, the new database name and the target zip from the opened file and
    ''' the date in DTP1, then starts BGWGrabar.
    ''' </summary>
    Public Sub GrabarVenta()
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Or BGWDate.IsBusy Then
            Exit Sub
        End If

        ' strFolderBK becomes the opened file's folder plus /Original.
        strFolderBK = Path.GetDirectoryName(strBKFilePath)
        strNameBk = Path.GetFileName(strBKFilePath)
        strFolderBK += "/Original"
        Dim strOrgDate As String = Date.Now.ToString("yyyyMMdd_HHmmss")
        ' Backups go to an "Original" folder beside the opened file. strFileNameBk keeps the
        ' name of the zip being replaced, BK plus the chosen date. strFileNameBk_T adds the
        ' current time, e.g. name_yyyyMMdd_HHmmss.zip, and is used when strFileNameBk already
        ' exists, so no backup is overwritten.
        strFileNameBk = strFolderBK & "/BK" & DTP1.Value.ToString("yyyyMMdd") & Path.GetExtension(strBKFilePath)
        strFileNameBk_T = strFolderBK & "/BK" & DTP1.Value.ToString("yyyyMMdd") & "_" & strOrgDate & Path.GetExtension(strBKFilePath)

        dtFecVtaNew = DTP1.Value
        ' The new database and zip are named after the chosen date, and the zip goes into that
        ' date's year folder. As in CargaVenta, the "_SepPdv" suffix keeps the working database
        ' apart from a database of that date the server already holds.
        strDBNameNew = "BDPdv" & dtFecVtaNew.ToString("yyyyMMdd") & "_SepPdv"
        Dim strYYYY As String = dtFecVtaNew.ToString("yyyy")
        ' The target always ends in .zip, while the backup names keep the opened file's extension.
        strNewZipName = Path.GetFullPath("C:/SierraBDBak/Pdv/" & strYYYY & "/BK" & dtFecVtaNew.ToString("yyyyMMdd") & ".zip")

        Pb1.Value = 0
        Pb1.Maximum = 100
        LblMsg.Text = ""

        ' Cleared so BGWGrabar_RunWorkerCompleted reports an error unless the zip is written.
        bolProc = False

        If BGWGrabar.IsBusy Then
            MsgBox("Proceso ya se esta ejecutando.")
        Else
            BGWGrabar.WorkerReportsProgress = True
            BGWGrabar.WorkerSupportsCancellation = True
            BGWGrabar.RunWorkerAsync()

        End If


    End Sub



    ''' <summary>
    ''' Runs the whole read on the worker thread; CargaVenta's return value is not passed on,
    ''' bolProc carries the outcome.
    ''' </summary>
    Private Sub BGWLeer_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BGWLeer.DoWork
        CargaVenta(strBKFilePath)
    End Sub


    ''' <summary>
    ''' Saves the kept range as a new archive: extract the opened zip into a folder named after the
    ''' new database, rename the data files to the new date's name, attach, delete rows outside the
    ''' range and set PdvPrm's sale date, read back, detach, move any existing target zip into
    ''' Original, and zip the folder. A failed step ends the chain and leaves bolProc False.
    ''' </summary>
    Private Sub BGWGrabar_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BGWGrabar.DoWork

        Try
            intBar = 0 : strMsg = "Separando BD anterior."
            BGWGrabar.ReportProgress(100)
            ' The result is ignored; this only clears a working database left by an earlier run so
            ' the attach below can use that name.
            SQLCmdDetach(strDBNameNew)

            intBar = 12 : strMsg = "Extrayendo archivos."
            BGWGrabar.ReportProgress(100)
            If Extract7z(strBKFilePath, mPathRootBin & "tmpBD/" & strDBNameNew) Then
                intBar = 24 : strMsg = "Renombrando archivos."
                BGWGrabar.ReportProgress(100)

                ' The opened file's name without "BK", prefixed with "BDPdv", is the name the data
                ' files carry inside the archive. They are renamed to strDBNameNew without its
                ' suffix, the name SQLCmdAttach looks for.
                Dim strBKFileDB As String = Path.GetFileNameWithoutExtension(strBKFilePath)
                strBKFileDB = strBKFileDB.Replace("BK", "")
                strBKFileDB = "BDPdv" & strBKFileDB
                ' Example: for an opened BKA.zip and a new database BDPdvB_SepPdv, BDPdvA_Data.MDF
                ' becomes BDPdvB_Data.MDF, and the log file likewise.
                If RenameDBFiles(strBKFileDB, strDBNameNew.Replace("_SepPdv", ""), mPathRootBin & "tmpBD/" & strDBNameNew) Then
                    intBar = 36 : strMsg = "Adjuntando BD."
                    BGWGrabar.ReportProgress(100)
                    If SQLCmdAttach(strDBNameNew) Then
                        intBar = 48 : strMsg = "Eliminando Registros."
                        BGWGrabar.ReportProgress(100)
                        ' Uses intInicial and intFinal from the range boxes, the same bounds
                        ' SeparaVenta marked with, and dtFecVtaNew as the new sale date; ticket
                        ' dates are left as stored.
                        If EliminaRegistros(strDBNameNew) Then
                            intBar = 60 : strMsg = "Leyendo informacion de nuevo."
                            BGWGrabar.ReportProgress(100)
                            ' Reads the trimmed database back so PdvCta and the totals show what
                            ' the new archive holds; the grid and labels wait for the completion
                            ' handler because this worker is busy.
                            If ReadSQLDb(strDBNameNew) Then
                                CalcTotales()

                                intBar = 72 : strMsg = "Separando BD."
                                BGWGrabar.ReportProgress(100)

                                ' Detach rather than drop: the data files must stay on disk to be
                                ' zipped.
                                If SQLCmdDetach(strDBNameNew) Then

                                    intBar = 84 : strMsg = "Respaldando archivo original."
                                    BGWGrabar.ReportProgress(100)
                                    Directory.CreateDirectory(strFolderBK)
                                    Try
                                        ' An existing zip for the new date is moved out before
                                        ' zipping, because "a" would add to it instead of
                                        ' replacing it. It is stored in Original under its own
                                        ' name, with a time stamp when that name is already
                                        ' taken.
                                        If File.Exists(strNewZipName) Then
                                            If File.Exists(strFileNameBk) Then
                                                File.Move(strNewZipName, strFileNameBk_T)
                                            Else
                                                File.Move(strNewZipName, strFileNameBk)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' The move failed, so no zip is written; Exit Sub leaves
                                        ' bolProc False and the completion handler shows the error
                                        ' state.
                                        intBar = 5 : strMsg = "Error al respaldar archivo original."
                                        BGWGrabar.ReportProgress(100)
                                        MsgBox("Error al respaldar archivo original." & vbCrLf & vbCrLf & ex.Message)
                                        Exit Sub
                                    End Try
                                    intBar = 96 : strMsg = "Creando archivos."
                                    BGWGrabar.ReportProgress(100)
                                    ' The "/*" wildcard takes the folder's contents, so the zip
                                    ' holds the bdpdv folder at its root. That is the layout
                                    ' SQLCmdAttach expects on the next read.
                                    If AddTo7z(strNewZipName, mPathRootBin & "tmpBD/" & strDBNameNew & "/*") Then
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
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread and copies the shared intBar and strMsg fields into the progress bar
    ''' and label.
    ''' </summary>
    Private Sub BGWGrabar_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWGrabar.ProgressChanged
        Pb1.Value = intBar
        LblMsg.Text = strMsg
    End Sub

    ''' <summary>
    ''' Saves the server name first, as opening a file does, then shows FrmJuntar modally.
    ''' </summary>
    Private Sub BtnJuntar_Click(sender As Object, e As EventArgs) Handles BtnJuntar.Click
        strServerName = TxbSQLSvr.Text
        WriteDatFile()
        Dim FrmTmp As New FrmJuntar
        FrmTmp.ShowDialog()
    End Sub

    ''' <summary>
    ''' ChangeDate does its own busy check and disables the controls before starting the date job.
    ''' </summary>
    Private Sub BtnModDate_Click(sender As Object, e As EventArgs) Handles BtnModDate.Click
        ChangeDate()
    End Sub

    ''' <summary>
    ''' On success the split, save and date controls are turned off, so another save needs a new
    ''' read. In both cases the grid, labels and range boxes are refreshed from the state ReadSQLDb
    ''' and CalcTotales left.
    ''' </summary>
    Private Sub BGWGrabar_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWGrabar.RunWorkerCompleted
        If bolProc Then
            intBar = 100 : LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
            BtnSave.Enabled = False
            BtnSep.Enabled = False
            DTP1.Enabled = False
        Else
            intBar = 0 : LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
        End If
        DGVOrders.DataSource = Nothing
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
        DGVOrders.DataSource = PdvCta
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)

        LblFecVta.Text = "Fecha de la Venta : " & mDtFecVta.ToString("yyyy/MM/dd")

        LblOrdVta.Text = "Venta : " & decSubTotal.ToString("N2").PadLeft(13, " "c)
        LblOrdIva.Text = "Iva : " & decIva.ToString("N2").PadLeft(13, " "c)
        LblOrdTotalVta.Text = "Total Venta : " & decTotal.ToString("N2").PadLeft(13, " "c)

        ' Setting the boxes fires their TextChanged handlers, which recompute intInicial, intFinal
        ' and intRecs and disable Save. TxbTotalReg is then overwritten with intTotRec, the number
        ' of rows in PdvCta.
        TxbInicial.Text = intMin
        TxbFinal.Text = intMax
        TxbTotalReg.Text = intTotRec
    End Sub

    ''' <summary>
    ''' Deletes from PdvCta, PdvCdx and PdvPag each row whose number lies outside intInicial to
    ''' intFinal, then writes dtFecVtaNew into PdvPrm_FecVta. PdvCta is filtered on PdvCta_Con and
    ''' the other two tables on their _Ptr columns. Example: bounds 10 and 25 delete numbers 9 and
    ''' below and 26 and above.
    ''' </summary>
    Public Function EliminaRegistros(ByVal strDBToClean As String) As Boolean
        Dim bolRes As Boolean = False

        Try

            Dim strSQLCmd As String
            Dim strConSrc As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBToClean


            Using sql As New SqlConnection(strConSrc)
                sql.Open()
                ' The bounds are Integer fields, so they are concatenated as numbers into the
                ' statement.
                strSQLCmd = "DELETE FROM dbo.PdvCta WHERE PdvCta_Con < " & intInicial & " OR PdvCta_Con > " & intFinal
                Using cmd = New SqlCommand(strSQLCmd, sql)
                    cmd.ExecuteNonQuery()
                End Using

                strSQLCmd = "DELETE FROM dbo.PdvCdx WHERE PdvCdx_Ptr < " & intInicial & " OR PdvCdx_Ptr > " & intFinal
                Using cmd = New SqlCommand(strSQLCmd, sql)
                    cmd.ExecuteNonQuery()
                End Using

                strSQLCmd = "DELETE FROM dbo.PdvPag WHERE PdvPag_Ptr < " & intInicial & " OR PdvPag_Ptr > " & intFinal
                Using cmd = New SqlCommand(strSQLCmd, sql)
                    cmd.ExecuteNonQuery()
                End Using

                ' The statement has no WHERE clause, so every PdvPrm row gets the new date; the
                ' value is passed as a parameter, so no date text formatting is involved.
                strSQLCmd = "UPDATE PdvPrm SET PdvPrm_FecVta = @FecVta"
                Using cmd = New SqlCommand(strSQLCmd, sql)
                    cmd.Parameters.AddWithValue("@FecVta", dtFecVtaNew)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            bolRes = True

        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            bolRes = False
        End Try
        Return bolRes
    End Function

    ''' <summary>
    ''' Renames the extracted data and log files in pathFiles/bdpdv from dbName to dbNewName,
    ''' keeping the _Data.MDF and _Log.LDF endings. RenameFile takes only the new file name, which
    ''' is why strNewMDF and strNewLDF carry no folder.
    ''' </summary>
    Public Function RenameDBFiles(ByVal dbName As String, ByVal dbNewName As String, ByVal pathFiles As String)
        Dim bolRes As Boolean = False
        Dim strMDF As String = pathFiles & "/bdpdv/" & dbName & "_Data.MDF"
        Dim strLDF As String = pathFiles & "/bdpdv/" & dbName & "_Log.LDF"
        Dim strNewMDF As String = dbNewName & "_Data.MDF"
        Dim strNewLDF As String = dbNewName & "_Log.LDF"

        Dim strNewMDFPath As String = pathFiles & "/bdpdv/" & dbNewName & "_Data.MDF"
        Dim strNewLDFPath As String = pathFiles & "/bdpdv/" & dbNewName & "_Log.LDF"
        Try
            ' The rename is skipped when a file with the new name already exists. This covers the
            ' date change, where the old and new names are the same.
            If Not File.Exists(strNewMDFPath) Then
                My.Computer.FileSystem.RenameFile(strMDF, strNewMDF)
            End If

            If Not File.Exists(strNewLDFPath) Then
                My.Computer.FileSystem.RenameFile(strLDF, strNewLDF)
            End If

            bolRes = True
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            bolRes = False
        End Try

        Return bolRes
    End Function

    ''' <summary>
    ''' Same display as the save job's progress handler.
    ''' </summary>
    Private Sub BGWLeer_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles BGWLeer.ProgressChanged
        Pb1.Value = intBar
        LblMsg.Text = strMsg
    End Sub

    ''' <summary>
    ''' After a successful read the date, split and date-change controls are enabled, while Save
    ''' stays off until a split. The range boxes start at the lowest and highest PdvCta_Con, so
    ''' splitting without editing them keeps every row.
    ''' </summary>
    Private Sub BGWLeer_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWLeer.RunWorkerCompleted
        If bolProc Then
            intBar = 100 : LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
            BtnSave.Enabled = False

            DTP1.Enabled = True
            BtnSep.Enabled = True
            BtnModDate.Enabled = True
        Else
            intBar = 0 : LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
        End If

        DGVOrders.DataSource = Nothing
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
        DGVOrders.DataSource = PdvCta
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)

        LblFecVta.Text = "Fecha de la Venta : " & mDtFecVta.ToString("yyyy/MM/dd")

        LblOrdVta.Text = "Venta : " & decSubTotal.ToString("N2").PadLeft(13, " "c)
        LblOrdIva.Text = "Iva : " & decIva.ToString("N2").PadLeft(13, " "c)
        LblOrdTotalVta.Text = "Total Venta : " & decTotal.ToString("N2").PadLeft(13, " "c)

        TxbInicial.Text = intMin
        TxbFinal.Text = intMax
        TxbTotalReg.Text = intTotRec
    End Sub

    ''' <summary>
    ''' Prepares the date change for the opened archive and starts BGWDate. Every action button and
    ''' the picker stay disabled until BGWDate_RunWorkerCompleted turns them back on.
    ''' </summary>
    Private Sub ChangeDate()


        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Or BGWDate.IsBusy Then
            Exit Sub
        End If

        ' Turned off before the worker starts so nothing can change strBKFilePath, the picker or
        ' the shared fields during the run.
        BtnModDate.Enabled = False
        BtnSave.Enabled = False
        BtnSep.Enabled = False
        BtnJuntar.Enabled = False
        DTP1.Enabled = False
        BtnOpenOrder.Enabled = False


        strFolderBK = Path.GetDirectoryName(strBKFilePath)
        strNameBk = Path.GetFileName(strBKFilePath)
        strFolderBK += "/Original"
        Dim strOrgDate As String

        strOrgDate = Date.Now.ToString("yyyyMMdd_HHmmss")
        ' Unlike the save, the backup keeps the opened file's own name, with a time stamp added
        ' when Original already holds that name.
        strFileNameBk = strFolderBK & "/" & Path.GetFileNameWithoutExtension(strBKFilePath) & Path.GetExtension(strBKFilePath)
        strFileNameBk_T = strFolderBK & "/" & Path.GetFileNameWithoutExtension(strBKFilePath) & "_" & strOrgDate & Path.GetExtension(strBKFilePath)

        ' DTP1 stays disabled during the run, so CambiaFechaRegistros, which reads DTP1 itself,
        ' sees this same date.
        dtFecVtaNew = DTP1.Value
        Dim stBKFileDB = Path.GetFileNameWithoutExtension(strBKFilePath)
        stBKFileDB = stBKFileDB.Replace("BK", "")
        ' Built from the opened file, so without its "_SepPdv" suffix this matches the name inside
        ' the archive; the suffix keeps it apart from a database the server already holds.
        strDBNameNew = "BDPdv" & stBKFileDB & "_SepPdv"


        ' The target is the opened archive itself, so after the original is moved into Original
        ' the rewritten zip takes its place.
        strNewZipName = strBKFilePath

        Pb1.Value = 0
        Pb1.Maximum = 100
        LblMsg.Text = ""

        bolProc = False

        If BGWDate.IsBusy Then
            MsgBox("Proceso ya se esta ejecutando.")
        Else
            BGWDate.WorkerReportsProgress = True
            BGWDate.WorkerSupportsCancellation = True
            BGWDate.RunWorkerAsync()

        End If
    End Sub

    ''' <summary>
    ''' Same chain as the save, with CambiaFechaRegistros in place of EliminaRegistros: no rows are
    ''' removed, PdvPrm is not updated and no totals are recalculated on the worker.
    ''' </summary>
    Private Sub BGWDate_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BGWDate.DoWork

        Try
            intBar = 0 : strMsg = "Cambiando fechas en tablas."
            BGWDate.ReportProgress(100)
            ' As in the save, a leftover working database under this name is cleared and the
            ' result is not checked.
            SQLCmdDetach(strDBNameNew)

            intBar = 12 : strMsg = "Extrayendo archivos."
            BGWDate.ReportProgress(100)
            If Extract7z(strBKFilePath, mPathRootBin & "tmpBD/" & strDBNameNew) Then
                intBar = 24 : strMsg = "Renombrando archivos."
                BGWDate.ReportProgress(100)

                Dim strBKFileDB As String = Path.GetFileNameWithoutExtension(strBKFilePath)
                strBKFileDB = strBKFileDB.Replace("BK", "")
                strBKFileDB = "BDPdv" & strBKFileDB
                If RenameDBFiles(strBKFileDB, strDBNameNew.Replace("_SepPdv", ""), mPathRootBin & "tmpBD/" & strDBNameNew) Then
                    intBar = 36 : strMsg = "Adjuntando BD."
                    BGWDate.ReportProgress(100)
                    If SQLCmdAttach(strDBNameNew) Then
                        intBar = 48 : strMsg = "Cambiando Fecha de Registros."
                        BGWDate.ReportProgress(100)
                        If CambiaFechaRegistros(strDBNameNew) Then
                            intBar = 60 : strMsg = "Leyendo informacion de nuevo."
                            BGWDate.ReportProgress(100)
                            ' The read here serves as a success check before the detach; the table
                            ' it fills is replaced when the completion handler reloads the
                            ' rewritten archive.
                            If ReadSQLDb(strDBNameNew) Then

                                intBar = 72 : strMsg = "Separando BD."
                                BGWDate.ReportProgress(100)

                                If SQLCmdDetach(strDBNameNew) Then

                                    intBar = 84 : strMsg = "Respaldando archivo original."
                                    BGWDate.ReportProgress(100)
                                    Directory.CreateDirectory(strFolderBK)
                                    Try
                                        If File.Exists(strNewZipName) Then
                                            If File.Exists(strFileNameBk) Then
                                                File.Move(strNewZipName, strFileNameBk_T)
                                            Else
                                                File.Move(strNewZipName, strFileNameBk)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' The move failed, so the archive is not rewritten; Exit
                                        ' Sub leaves bolProc False.
                                        intBar = 5 : strMsg = "Error al respaldar archivo original."
                                        BGWDate.ReportProgress(100)
                                        MsgBox("Error al respaldar archivo original." & vbCrLf & vbCrLf & ex.Message)
                                        Exit Sub
                                    End Try
                                    intBar = 96 : strMsg = "Creando archivos."
                                    BGWDate.ReportProgress(100)
                                    If AddTo7z(strNewZipName, mPathRootBin & "tmpBD/" & strDBNameNew & "/*") Then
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
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub BGWDate_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles BGWDate.ProgressChanged
        Pb1.Value = intBar
        LblMsg.Text = strMsg
    End Sub

    ''' <summary>
    ''' On success the rewritten archive is read again on the UI thread through CargaVenta, so the
    ''' form waits for the extract, attach, read and drop. No worker is busy then, so ReadSQLDb and
    ''' CalcTotales update the grid and labels directly. The range boxes keep their previous values.
    ''' </summary>
    Private Sub BGWDate_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWDate.RunWorkerCompleted
        If bolProc Then

            LblMsg.Text = "Cargando Venta."
            ' strNewZipName equals strBKFilePath here, so the file read back is the one just
            ' rewritten.
            CargaVenta(strNewZipName)

            DGVOrders.DataSource = Nothing
            FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
            DGVOrders.DataSource = PdvCta
            FormatoDgvOrder1(DGVOrders, Color.GreenYellow)

            BtnSave.Enabled = False
            BtnSep.Enabled = True
            BtnModDate.Enabled = True
            BtnJuntar.Enabled = True
            DTP1.Enabled = True
            BtnOpenOrder.Enabled = True


            intBar = 100 : LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
        Else
            intBar = 0 : LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
            ' ChangeDate turned these off; Save waits for another split.
            BtnSep.Enabled = True
            BtnModDate.Enabled = True
            BtnJuntar.Enabled = True
            DTP1.Enabled = True
            BtnOpenOrder.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Moves each date in PdvCta_Fec, PdvCdx_Fec and PdvPag_Fec onto the day chosen in DTP1, all in
    ''' one batch. No rows are filtered, so every ticket ends on the same date whatever day it had
    ''' before.
    ''' </summary>
    Public Function CambiaFechaRegistros(ByVal strDBToClean As String) As Boolean
        Dim bolRes As Boolean = False

        Try
            Dim strSQLCmd As String
            Dim strConSrc As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBToClean


            Using sql As New SqlConnection(strConSrc)
                sql.Open()
                ' Each date is moved in three steps (month, then year, then day). Each step adds
                ' the difference between the target part and the stored part, so the time of day
                ' is kept. Example: a ticket stored on 10 March at 14:25 and moved to 15 June of
                ' the following year gets +3 months, +1 year and +5 days, and ends on 15 June at
                ' 14:25. DATEADD by months or years lands on the last valid day when the day does
                ' not exist in the result; the day step runs last, inside the target month, so a
                ' ticket from a shorter month still reaches the target day.
                strSQLCmd = vbCrLf & vbCrLf & "UPDATE PdvCta SET PdvCta_Fec = DATEADD(MONTH,(@month-MONTH(PdvCta_Fec)),PdvCta_Fec);" & vbCrLf &
                    "UPDATE PdvCta SET PdvCta_Fec = DATEADD(YEAR,(@year-YEAR(PdvCta_Fec)),PdvCta_Fec);" & vbCrLf &
                    "UPDATE PdvCta SET PdvCta_Fec = DATEADD(DAY,(@day-DAY(PdvCta_Fec)),PdvCta_Fec);" & vbCrLf & vbCrLf &
                    "UPDATE PdvCdx SET PdvCdx_Fec = DATEADD(MONTH,(@month-MONTH(PdvCdx_Fec)),PdvCdx_Fec);" & vbCrLf &
                    "UPDATE PdvCdx SET PdvCdx_Fec = DATEADD(YEAR,(@year-YEAR(PdvCdx_Fec)),PdvCdx_Fec);" & vbCrLf &
                    "UPDATE PdvCdx SET PdvCdx_Fec = DATEADD(DAY,(@day-DAY(PdvCdx_Fec)),PdvCdx_Fec);" & vbCrLf & vbCrLf &
                    "UPDATE PdvPag SET PdvPag_Fec = DATEADD(MONTH,(@month-MONTH(PdvPag_Fec)),PdvPag_Fec);" & vbCrLf &
                    "UPDATE PdvPag SET PdvPag_Fec = DATEADD(YEAR,(@year-YEAR(PdvPag_Fec)),PdvPag_Fec);" & vbCrLf &
                    "UPDATE PdvPag SET PdvPag_Fec = DATEADD(DAY,(@day-DAY(PdvPag_Fec)),PdvPag_Fec);" & vbCrLf

                Using cmd = New SqlCommand(strSQLCmd, sql)
                    ' Day, month and year are passed as separate integers, so the SQL does no date
                    ' parsing.
                    cmd.Parameters.AddWithValue("@day", DTP1.Value.Day)
                    cmd.Parameters.AddWithValue("@month", DTP1.Value.Month)
                    cmd.Parameters.AddWithValue("@year", DTP1.Value.Year)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            bolRes = True

        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            bolRes = False
        End Try
        Return bolRes

    End Function
End Class
