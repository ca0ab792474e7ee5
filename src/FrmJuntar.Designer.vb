<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmJuntar
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxbSQLSvr = New System.Windows.Forms.TextBox()
        Me.BtnOpenOrder1 = New System.Windows.Forms.Button()
        Me.DGVVenta_1 = New System.Windows.Forms.DataGridView()
        Me.BtnOpenOrder2 = New System.Windows.Forms.Button()
        Me.DGVVenta_2 = New System.Windows.Forms.DataGridView()
        Me.BGWGrabar = New System.ComponentModel.BackgroundWorker()
        Me.BGWLeer = New System.ComponentModel.BackgroundWorker()
        Me.LblMsg = New System.Windows.Forms.Label()
        Me.Pb1 = New System.Windows.Forms.ProgressBar()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.LblOrdCtas = New System.Windows.Forms.Label()
        Me.LblOrdCtasDiasAnt = New System.Windows.Forms.Label()
        Me.LblOrdTotalDiasAnt = New System.Windows.Forms.Label()
        Me.LblOrdTotalAbierto = New System.Windows.Forms.Label()
        Me.LblFecVta = New System.Windows.Forms.Label()
        Me.LblOrdTotalVta = New System.Windows.Forms.Label()
        Me.LblOrdIva = New System.Windows.Forms.Label()
        Me.LblOrdVta = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxbTotalReg = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxbInicial = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxbFinal = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DTP1 = New System.Windows.Forms.DateTimePicker()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.BtnJoin = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LblOrdCtas_2 = New System.Windows.Forms.Label()
        Me.LblOrdCtasDiasAnt_2 = New System.Windows.Forms.Label()
        Me.LblOrdCtasAbierto_2 = New System.Windows.Forms.Label()
        Me.LblOrdTotalDiasAnt_2 = New System.Windows.Forms.Label()
        Me.LblOrdTotalAbierto_2 = New System.Windows.Forms.Label()
        Me.LblFecVta_2 = New System.Windows.Forms.Label()
        Me.LblOrdTotalVta_2 = New System.Windows.Forms.Label()
        Me.LblOrdIva_2 = New System.Windows.Forms.Label()
        Me.LblOrdVta_2 = New System.Windows.Forms.Label()
        Me.LblOrdCtasAbierto = New System.Windows.Forms.Label()
        Me.TxbTotalReg_2 = New System.Windows.Forms.TextBox()
        Me.TxbInicial_2 = New System.Windows.Forms.TextBox()
        Me.TxbFinal_2 = New System.Windows.Forms.TextBox()
        Me.BtnClean_1 = New System.Windows.Forms.Button()
        Me.BtnClean_2 = New System.Windows.Forms.Button()
        CType(Me.DGVVenta_1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DGVVenta_2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(321, 7)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 79
        Me.Label5.Text = "Instancia:"
        '
        'TxbSQLSvr
        '
        Me.TxbSQLSvr.Location = New System.Drawing.Point(319, 23)
        Me.TxbSQLSvr.Name = "TxbSQLSvr"
        Me.TxbSQLSvr.Size = New System.Drawing.Size(195, 20)
        Me.TxbSQLSvr.TabIndex = 78
        '
        'BtnOpenOrder1
        '
        Me.BtnOpenOrder1.Location = New System.Drawing.Point(319, 54)
        Me.BtnOpenOrder1.Name = "BtnOpenOrder1"
        Me.BtnOpenOrder1.Size = New System.Drawing.Size(90, 40)
        Me.BtnOpenOrder1.TabIndex = 77
        Me.BtnOpenOrder1.Text = "Leer Venta 1"
        Me.BtnOpenOrder1.UseVisualStyleBackColor = True
        '
        'DGVVenta_1
        '
        Me.DGVVenta_1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVVenta_1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DGVVenta_1.Location = New System.Drawing.Point(12, 8)
        Me.DGVVenta_1.Name = "DGVVenta_1"
        Me.DGVVenta_1.Size = New System.Drawing.Size(296, 318)
        Me.DGVVenta_1.TabIndex = 76
        '
        'BtnOpenOrder2
        '
        Me.BtnOpenOrder2.Location = New System.Drawing.Point(424, 54)
        Me.BtnOpenOrder2.Name = "BtnOpenOrder2"
        Me.BtnOpenOrder2.Size = New System.Drawing.Size(90, 40)
        Me.BtnOpenOrder2.TabIndex = 80
        Me.BtnOpenOrder2.Text = "Leer Venta 2"
        Me.BtnOpenOrder2.UseVisualStyleBackColor = True
        '
        'DGVVenta_2
        '
        Me.DGVVenta_2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVVenta_2.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DGVVenta_2.Location = New System.Drawing.Point(525, 8)
        Me.DGVVenta_2.Name = "DGVVenta_2"
        Me.DGVVenta_2.Size = New System.Drawing.Size(296, 318)
        Me.DGVVenta_2.TabIndex = 81
        '
        'BGWGrabar
        '
        Me.BGWGrabar.WorkerReportsProgress = True
        Me.BGWGrabar.WorkerSupportsCancellation = True
        '
        'BGWLeer
        '
        Me.BGWLeer.WorkerReportsProgress = True
        Me.BGWLeer.WorkerSupportsCancellation = True
        '
        'LblMsg
        '
        Me.LblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblMsg.Location = New System.Drawing.Point(12, 460)
        Me.LblMsg.Name = "LblMsg"
        Me.LblMsg.Size = New System.Drawing.Size(809, 13)
        Me.LblMsg.TabIndex = 99
        '
        'Pb1
        '
        Me.Pb1.Location = New System.Drawing.Point(12, 449)
        Me.Pb1.Name = "Pb1"
        Me.Pb1.Size = New System.Drawing.Size(809, 8)
        Me.Pb1.TabIndex = 98
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.LblOrdCtas)
        Me.GroupBox3.Controls.Add(Me.LblOrdCtasDiasAnt)
        Me.GroupBox3.Controls.Add(Me.LblOrdTotalDiasAnt)
        Me.GroupBox3.Controls.Add(Me.LblOrdTotalAbierto)
        Me.GroupBox3.Controls.Add(Me.LblFecVta)
        Me.GroupBox3.Controls.Add(Me.LblOrdTotalVta)
        Me.GroupBox3.Controls.Add(Me.LblOrdIva)
        Me.GroupBox3.Controls.Add(Me.LblOrdVta)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 332)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(296, 112)
        Me.GroupBox3.TabIndex = 100
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Totales Venta 1"
        '
        'LblOrdCtas
        '
        Me.LblOrdCtas.Location = New System.Drawing.Point(192, 32)
        Me.LblOrdCtas.Name = "LblOrdCtas"
        Me.LblOrdCtas.Size = New System.Drawing.Size(98, 13)
        Me.LblOrdCtas.TabIndex = 108
        Me.LblOrdCtas.Text = "Ctas: "
        Me.LblOrdCtas.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblOrdCtasDiasAnt
        '
        Me.LblOrdCtasDiasAnt.Location = New System.Drawing.Point(192, 96)
        Me.LblOrdCtasDiasAnt.Name = "LblOrdCtasDiasAnt"
        Me.LblOrdCtasDiasAnt.Size = New System.Drawing.Size(98, 13)
        Me.LblOrdCtasDiasAnt.TabIndex = 105
        Me.LblOrdCtasDiasAnt.Text = "Ctas: "
        Me.LblOrdCtasDiasAnt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblOrdTotalDiasAnt
        '
        Me.LblOrdTotalDiasAnt.Location = New System.Drawing.Point(9, 96)
        Me.LblOrdTotalDiasAnt.Name = "LblOrdTotalDiasAnt"
        Me.LblOrdTotalDiasAnt.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalDiasAnt.TabIndex = 74
        Me.LblOrdTotalDiasAnt.Text = "Dias Ant :              "
        Me.LblOrdTotalDiasAnt.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdTotalAbierto
        '
        Me.LblOrdTotalAbierto.Location = New System.Drawing.Point(9, 80)
        Me.LblOrdTotalAbierto.Name = "LblOrdTotalAbierto"
        Me.LblOrdTotalAbierto.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalAbierto.TabIndex = 73
        Me.LblOrdTotalAbierto.Text = "Abierto :              "
        Me.LblOrdTotalAbierto.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblFecVta
        '
        Me.LblFecVta.Location = New System.Drawing.Point(9, 16)
        Me.LblFecVta.Name = "LblFecVta"
        Me.LblFecVta.Size = New System.Drawing.Size(189, 13)
        Me.LblFecVta.TabIndex = 72
        Me.LblFecVta.Text = "Fecha de la Venta :           "
        Me.LblFecVta.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblOrdTotalVta
        '
        Me.LblOrdTotalVta.Location = New System.Drawing.Point(9, 64)
        Me.LblOrdTotalVta.Name = "LblOrdTotalVta"
        Me.LblOrdTotalVta.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalVta.TabIndex = 11
        Me.LblOrdTotalVta.Text = "Total Venta :              "
        Me.LblOrdTotalVta.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdIva
        '
        Me.LblOrdIva.Location = New System.Drawing.Point(9, 48)
        Me.LblOrdIva.Name = "LblOrdIva"
        Me.LblOrdIva.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdIva.TabIndex = 10
        Me.LblOrdIva.Text = "IVA :              "
        Me.LblOrdIva.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdVta
        '
        Me.LblOrdVta.Location = New System.Drawing.Point(9, 32)
        Me.LblOrdVta.Name = "LblOrdVta"
        Me.LblOrdVta.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdVta.TabIndex = 9
        Me.LblOrdVta.Text = "Venta :              "
        Me.LblOrdVta.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(369, 197)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 13)
        Me.Label4.TabIndex = 71
        Me.Label4.Text = "Total Registros"
        '
        'TxbTotalReg
        '
        Me.TxbTotalReg.Location = New System.Drawing.Point(319, 194)
        Me.TxbTotalReg.MaxLength = 5
        Me.TxbTotalReg.Name = "TxbTotalReg"
        Me.TxbTotalReg.ReadOnly = True
        Me.TxbTotalReg.Size = New System.Drawing.Size(37, 20)
        Me.TxbTotalReg.TabIndex = 70
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(366, 151)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 68
        Me.Label2.Text = "Registro Inicial"
        '
        'TxbInicial
        '
        Me.TxbInicial.Location = New System.Drawing.Point(319, 148)
        Me.TxbInicial.MaxLength = 5
        Me.TxbInicial.Name = "TxbInicial"
        Me.TxbInicial.ReadOnly = True
        Me.TxbInicial.Size = New System.Drawing.Size(37, 20)
        Me.TxbInicial.TabIndex = 65
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(371, 174)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 13)
        Me.Label3.TabIndex = 69
        Me.Label3.Text = "Registro Final"
        '
        'TxbFinal
        '
        Me.TxbFinal.Location = New System.Drawing.Point(319, 171)
        Me.TxbFinal.MaxLength = 5
        Me.TxbFinal.Name = "TxbFinal"
        Me.TxbFinal.ReadOnly = True
        Me.TxbFinal.Size = New System.Drawing.Size(37, 20)
        Me.TxbFinal.TabIndex = 66
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(381, 335)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(109, 13)
        Me.Label1.TabIndex = 101
        Me.Label1.Text = "Nueva Fecha Venta"
        '
        'DTP1
        '
        Me.DTP1.Font = New System.Drawing.Font("Consolas", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DTP1.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DTP1.Location = New System.Drawing.Point(384, 353)
        Me.DTP1.Name = "DTP1"
        Me.DTP1.Size = New System.Drawing.Size(130, 26)
        Me.DTP1.TabIndex = 102
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(434, 401)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(80, 40)
        Me.BtnSave.TabIndex = 104
        Me.BtnSave.Text = "Grabar venta"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'BtnJoin
        '
        Me.BtnJoin.Location = New System.Drawing.Point(434, 229)
        Me.BtnJoin.Name = "BtnJoin"
        Me.BtnJoin.Size = New System.Drawing.Size(80, 40)
        Me.BtnJoin.TabIndex = 103
        Me.BtnJoin.Text = "Juntar Venta"
        Me.BtnJoin.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LblOrdCtas_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdCtasDiasAnt_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdCtasAbierto_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdTotalDiasAnt_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdTotalAbierto_2)
        Me.GroupBox1.Controls.Add(Me.LblFecVta_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdTotalVta_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdIva_2)
        Me.GroupBox1.Controls.Add(Me.LblOrdVta_2)
        Me.GroupBox1.Location = New System.Drawing.Point(525, 332)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(296, 112)
        Me.GroupBox1.TabIndex = 101
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Totales Venta 2"
        '
        'LblOrdCtas_2
        '
        Me.LblOrdCtas_2.Location = New System.Drawing.Point(192, 32)
        Me.LblOrdCtas_2.Name = "LblOrdCtas_2"
        Me.LblOrdCtas_2.Size = New System.Drawing.Size(98, 13)
        Me.LblOrdCtas_2.TabIndex = 109
        Me.LblOrdCtas_2.Text = "Ctas: "
        Me.LblOrdCtas_2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblOrdCtasDiasAnt_2
        '
        Me.LblOrdCtasDiasAnt_2.Location = New System.Drawing.Point(192, 96)
        Me.LblOrdCtasDiasAnt_2.Name = "LblOrdCtasDiasAnt_2"
        Me.LblOrdCtasDiasAnt_2.Size = New System.Drawing.Size(98, 13)
        Me.LblOrdCtasDiasAnt_2.TabIndex = 106
        Me.LblOrdCtasDiasAnt_2.Text = "Ctas:"
        Me.LblOrdCtasDiasAnt_2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblOrdCtasAbierto_2
        '
        Me.LblOrdCtasAbierto_2.Location = New System.Drawing.Point(192, 80)
        Me.LblOrdCtasAbierto_2.Name = "LblOrdCtasAbierto_2"
        Me.LblOrdCtasAbierto_2.Size = New System.Drawing.Size(98, 13)
        Me.LblOrdCtasAbierto_2.TabIndex = 107
        Me.LblOrdCtasAbierto_2.Text = "Ctas: "
        Me.LblOrdCtasAbierto_2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblOrdTotalDiasAnt_2
        '
        Me.LblOrdTotalDiasAnt_2.Location = New System.Drawing.Point(9, 96)
        Me.LblOrdTotalDiasAnt_2.Name = "LblOrdTotalDiasAnt_2"
        Me.LblOrdTotalDiasAnt_2.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalDiasAnt_2.TabIndex = 76
        Me.LblOrdTotalDiasAnt_2.Text = "Dias Ant :              "
        Me.LblOrdTotalDiasAnt_2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdTotalAbierto_2
        '
        Me.LblOrdTotalAbierto_2.Location = New System.Drawing.Point(9, 80)
        Me.LblOrdTotalAbierto_2.Name = "LblOrdTotalAbierto_2"
        Me.LblOrdTotalAbierto_2.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalAbierto_2.TabIndex = 75
        Me.LblOrdTotalAbierto_2.Text = "Abierto :              "
        Me.LblOrdTotalAbierto_2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblFecVta_2
        '
        Me.LblFecVta_2.Location = New System.Drawing.Point(9, 16)
        Me.LblFecVta_2.Name = "LblFecVta_2"
        Me.LblFecVta_2.Size = New System.Drawing.Size(189, 13)
        Me.LblFecVta_2.TabIndex = 72
        Me.LblFecVta_2.Text = "Fecha de la Venta :           "
        Me.LblFecVta_2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblOrdTotalVta_2
        '
        Me.LblOrdTotalVta_2.Location = New System.Drawing.Point(9, 64)
        Me.LblOrdTotalVta_2.Name = "LblOrdTotalVta_2"
        Me.LblOrdTotalVta_2.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalVta_2.TabIndex = 11
        Me.LblOrdTotalVta_2.Text = "Total Venta :              "
        Me.LblOrdTotalVta_2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdIva_2
        '
        Me.LblOrdIva_2.Location = New System.Drawing.Point(9, 48)
        Me.LblOrdIva_2.Name = "LblOrdIva_2"
        Me.LblOrdIva_2.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdIva_2.TabIndex = 10
        Me.LblOrdIva_2.Text = "IVA :              "
        Me.LblOrdIva_2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdVta_2
        '
        Me.LblOrdVta_2.Location = New System.Drawing.Point(9, 32)
        Me.LblOrdVta_2.Name = "LblOrdVta_2"
        Me.LblOrdVta_2.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdVta_2.TabIndex = 9
        Me.LblOrdVta_2.Text = "Venta :              "
        Me.LblOrdVta_2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdCtasAbierto
        '
        Me.LblOrdCtasAbierto.Location = New System.Drawing.Point(204, 412)
        Me.LblOrdCtasAbierto.Name = "LblOrdCtasAbierto"
        Me.LblOrdCtasAbierto.Size = New System.Drawing.Size(98, 13)
        Me.LblOrdCtasAbierto.TabIndex = 75
        Me.LblOrdCtasAbierto.Text = "Ctas: "
        Me.LblOrdCtasAbierto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TxbTotalReg_2
        '
        Me.TxbTotalReg_2.Location = New System.Drawing.Point(477, 194)
        Me.TxbTotalReg_2.MaxLength = 5
        Me.TxbTotalReg_2.Name = "TxbTotalReg_2"
        Me.TxbTotalReg_2.ReadOnly = True
        Me.TxbTotalReg_2.Size = New System.Drawing.Size(37, 20)
        Me.TxbTotalReg_2.TabIndex = 107
        '
        'TxbInicial_2
        '
        Me.TxbInicial_2.Location = New System.Drawing.Point(477, 148)
        Me.TxbInicial_2.MaxLength = 5
        Me.TxbInicial_2.Name = "TxbInicial_2"
        Me.TxbInicial_2.ReadOnly = True
        Me.TxbInicial_2.Size = New System.Drawing.Size(37, 20)
        Me.TxbInicial_2.TabIndex = 105
        '
        'TxbFinal_2
        '
        Me.TxbFinal_2.Location = New System.Drawing.Point(477, 171)
        Me.TxbFinal_2.MaxLength = 5
        Me.TxbFinal_2.Name = "TxbFinal_2"
        Me.TxbFinal_2.ReadOnly = True
        Me.TxbFinal_2.Size = New System.Drawing.Size(37, 20)
        Me.TxbFinal_2.TabIndex = 106
        '
        'BtnClean_1
        '
        Me.BtnClean_1.Location = New System.Drawing.Point(319, 102)
        Me.BtnClean_1.Name = "BtnClean_1"
        Me.BtnClean_1.Size = New System.Drawing.Size(90, 24)
        Me.BtnClean_1.TabIndex = 108
        Me.BtnClean_1.Text = "Limpiar 1"
        Me.BtnClean_1.UseVisualStyleBackColor = True
        '
        'BtnClean_2
        '
        Me.BtnClean_2.Location = New System.Drawing.Point(424, 102)
        Me.BtnClean_2.Name = "BtnClean_2"
        Me.BtnClean_2.Size = New System.Drawing.Size(90, 24)
        Me.BtnClean_2.TabIndex = 109
        Me.BtnClean_2.Text = "Limpiar 2"
        Me.BtnClean_2.UseVisualStyleBackColor = True
        '
        'FrmJuntar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(833, 479)
        Me.Controls.Add(Me.BtnClean_2)
        Me.Controls.Add(Me.BtnClean_1)
        Me.Controls.Add(Me.TxbTotalReg_2)
        Me.Controls.Add(Me.TxbInicial_2)
        Me.Controls.Add(Me.TxbFinal_2)
        Me.Controls.Add(Me.LblOrdCtasAbierto)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.BtnJoin)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.DTP1)
        Me.Controls.Add(Me.TxbTotalReg)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LblMsg)
        Me.Controls.Add(Me.TxbInicial)
        Me.Controls.Add(Me.Pb1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.DGVVenta_2)
        Me.Controls.Add(Me.TxbFinal)
        Me.Controls.Add(Me.BtnOpenOrder2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TxbSQLSvr)
        Me.Controls.Add(Me.BtnOpenOrder1)
        Me.Controls.Add(Me.DGVVenta_1)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KeyPreview = True
        Me.Name = "FrmJuntar"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Juntar"
        CType(Me.DGVVenta_1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DGVVenta_2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TxbSQLSvr As System.Windows.Forms.TextBox
    Friend WithEvents BtnOpenOrder1 As System.Windows.Forms.Button
    Friend WithEvents DGVVenta_1 As System.Windows.Forms.DataGridView
    Friend WithEvents BtnOpenOrder2 As System.Windows.Forms.Button
    Friend WithEvents DGVVenta_2 As System.Windows.Forms.DataGridView
    Friend WithEvents BGWGrabar As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWLeer As System.ComponentModel.BackgroundWorker
    Friend WithEvents LblMsg As System.Windows.Forms.Label
    Friend WithEvents Pb1 As System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents LblFecVta As System.Windows.Forms.Label
    Friend WithEvents LblOrdTotalVta As System.Windows.Forms.Label
    Friend WithEvents LblOrdIva As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LblOrdVta As System.Windows.Forms.Label
    Friend WithEvents TxbTotalReg As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxbInicial As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TxbFinal As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DTP1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents BtnSave As System.Windows.Forms.Button
    Friend WithEvents BtnJoin As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LblFecVta_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdTotalVta_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdIva_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdVta_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdTotalDiasAnt As System.Windows.Forms.Label
    Friend WithEvents LblOrdTotalAbierto As System.Windows.Forms.Label
    Friend WithEvents LblOrdTotalDiasAnt_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdTotalAbierto_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdCtasDiasAnt As System.Windows.Forms.Label
    Friend WithEvents LblOrdCtasDiasAnt_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdCtasAbierto_2 As System.Windows.Forms.Label
    Friend WithEvents LblOrdCtasAbierto As System.Windows.Forms.Label
    Friend WithEvents LblOrdCtas As System.Windows.Forms.Label
    Friend WithEvents LblOrdCtas_2 As System.Windows.Forms.Label
    Friend WithEvents TxbTotalReg_2 As System.Windows.Forms.TextBox
    Friend WithEvents TxbInicial_2 As System.Windows.Forms.TextBox
    Friend WithEvents TxbFinal_2 As System.Windows.Forms.TextBox
    Friend WithEvents BtnClean_1 As System.Windows.Forms.Button
    Friend WithEvents BtnClean_2 As System.Windows.Forms.Button
End Class
