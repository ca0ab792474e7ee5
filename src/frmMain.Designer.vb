<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.DGVOrders = New System.Windows.Forms.DataGridView()
        Me.BtnOpenOrder = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.LblFecVta = New System.Windows.Forms.Label()
        Me.LblOrdTotalVta = New System.Windows.Forms.Label()
        Me.LblOrdIva = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LblOrdVta = New System.Windows.Forms.Label()
        Me.TxbTotalReg = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxbInicial = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxbFinal = New System.Windows.Forms.TextBox()
        Me.BtnSep = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DTP1 = New System.Windows.Forms.DateTimePicker()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxbSQLSvr = New System.Windows.Forms.TextBox()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.Pb1 = New System.Windows.Forms.ProgressBar()
        Me.LblMsg = New System.Windows.Forms.Label()
        Me.BGWGrabar = New System.ComponentModel.BackgroundWorker()
        Me.BGWLeer = New System.ComponentModel.BackgroundWorker()
        Me.BtnJuntar = New System.Windows.Forms.Button()
        Me.BtnModDate = New System.Windows.Forms.Button()
        Me.BGWDate = New System.ComponentModel.BackgroundWorker()
        CType(Me.DGVOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGVOrders
        '
        Me.DGVOrders.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVOrders.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DGVOrders.Location = New System.Drawing.Point(12, 12)
        Me.DGVOrders.Name = "DGVOrders"
        Me.DGVOrders.Size = New System.Drawing.Size(430, 430)
        Me.DGVOrders.TabIndex = 6
        '
        'BtnOpenOrder
        '
        Me.BtnOpenOrder.Location = New System.Drawing.Point(558, 56)
        Me.BtnOpenOrder.Name = "BtnOpenOrder"
        Me.BtnOpenOrder.Size = New System.Drawing.Size(90, 37)
        Me.BtnOpenOrder.TabIndex = 8
        Me.BtnOpenOrder.Text = "Leer Venta"
        Me.BtnOpenOrder.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.LblFecVta)
        Me.GroupBox3.Controls.Add(Me.LblOrdTotalVta)
        Me.GroupBox3.Controls.Add(Me.LblOrdIva)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.LblOrdVta)
        Me.GroupBox3.Controls.Add(Me.TxbTotalReg)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.TxbInicial)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.TxbFinal)
        Me.GroupBox3.Location = New System.Drawing.Point(450, 99)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(198, 177)
        Me.GroupBox3.TabIndex = 56
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Totales"
        '
        'LblFecVta
        '
        Me.LblFecVta.Location = New System.Drawing.Point(2, 16)
        Me.LblFecVta.Name = "LblFecVta"
        Me.LblFecVta.Size = New System.Drawing.Size(189, 13)
        Me.LblFecVta.TabIndex = 72
        Me.LblFecVta.Text = "Fecha de la Venta :           "
        Me.LblFecVta.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblOrdTotalVta
        '
        Me.LblOrdTotalVta.Location = New System.Drawing.Point(5, 63)
        Me.LblOrdTotalVta.Name = "LblOrdTotalVta"
        Me.LblOrdTotalVta.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdTotalVta.TabIndex = 11
        Me.LblOrdTotalVta.Text = "Total Venta:                "
        Me.LblOrdTotalVta.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblOrdIva
        '
        Me.LblOrdIva.Location = New System.Drawing.Point(5, 49)
        Me.LblOrdIva.Name = "LblOrdIva"
        Me.LblOrdIva.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdIva.TabIndex = 10
        Me.LblOrdIva.Text = "IVA :             "
        Me.LblOrdIva.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(32, 147)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 13)
        Me.Label4.TabIndex = 71
        Me.Label4.Text = "Total Registros"
        '
        'LblOrdVta
        '
        Me.LblOrdVta.Location = New System.Drawing.Point(5, 35)
        Me.LblOrdVta.Name = "LblOrdVta"
        Me.LblOrdVta.Size = New System.Drawing.Size(177, 13)
        Me.LblOrdVta.TabIndex = 9
        Me.LblOrdVta.Text = "Venta :             "
        Me.LblOrdVta.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TxbTotalReg
        '
        Me.TxbTotalReg.Location = New System.Drawing.Point(135, 144)
        Me.TxbTotalReg.MaxLength = 5
        Me.TxbTotalReg.Name = "TxbTotalReg"
        Me.TxbTotalReg.ReadOnly = True
        Me.TxbTotalReg.Size = New System.Drawing.Size(37, 20)
        Me.TxbTotalReg.TabIndex = 70
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(26, 95)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 68
        Me.Label2.Text = "Registro Inicial"
        '
        'TxbInicial
        '
        Me.TxbInicial.Location = New System.Drawing.Point(135, 92)
        Me.TxbInicial.MaxLength = 5
        Me.TxbInicial.Name = "TxbInicial"
        Me.TxbInicial.Size = New System.Drawing.Size(37, 20)
        Me.TxbInicial.TabIndex = 65
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(38, 121)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 13)
        Me.Label3.TabIndex = 69
        Me.Label3.Text = "Registro Final"
        '
        'TxbFinal
        '
        Me.TxbFinal.Location = New System.Drawing.Point(135, 118)
        Me.TxbFinal.MaxLength = 5
        Me.TxbFinal.Name = "TxbFinal"
        Me.TxbFinal.Size = New System.Drawing.Size(37, 20)
        Me.TxbFinal.TabIndex = 66
        '
        'BtnSep
        '
        Me.BtnSep.Location = New System.Drawing.Point(518, 284)
        Me.BtnSep.Name = "BtnSep"
        Me.BtnSep.Size = New System.Drawing.Size(130, 29)
        Me.BtnSep.TabIndex = 67
        Me.BtnSep.Text = "Separar venta"
        Me.BtnSep.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(517, 318)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(109, 13)
        Me.Label1.TabIndex = 63
        Me.Label1.Text = "Nueva Fecha Venta"
        '
        'DTP1
        '
        Me.DTP1.Font = New System.Drawing.Font("Consolas", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DTP1.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DTP1.Location = New System.Drawing.Point(518, 334)
        Me.DTP1.Name = "DTP1"
        Me.DTP1.Size = New System.Drawing.Size(130, 26)
        Me.DTP1.TabIndex = 64
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(455, 12)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 75
        Me.Label5.Text = "Instancia:"
        '
        'TxbSQLSvr
        '
        Me.TxbSQLSvr.Location = New System.Drawing.Point(453, 28)
        Me.TxbSQLSvr.Name = "TxbSQLSvr"
        Me.TxbSQLSvr.Size = New System.Drawing.Size(195, 20)
        Me.TxbSQLSvr.TabIndex = 74
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(518, 365)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(130, 29)
        Me.BtnSave.TabIndex = 76
        Me.BtnSave.Text = "Grabar venta"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'Pb1
        '
        Me.Pb1.Location = New System.Drawing.Point(12, 448)
        Me.Pb1.Name = "Pb1"
        Me.Pb1.Size = New System.Drawing.Size(636, 8)
        Me.Pb1.TabIndex = 96
        '
        'LblMsg
        '
        Me.LblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblMsg.Location = New System.Drawing.Point(12, 459)
        Me.LblMsg.Name = "LblMsg"
        Me.LblMsg.Size = New System.Drawing.Size(636, 13)
        Me.LblMsg.TabIndex = 97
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
        'BtnJuntar
        '
        Me.BtnJuntar.Location = New System.Drawing.Point(453, 56)
        Me.BtnJuntar.Name = "BtnJuntar"
        Me.BtnJuntar.Size = New System.Drawing.Size(55, 37)
        Me.BtnJuntar.TabIndex = 98
        Me.BtnJuntar.Text = "Juntar Ventas"
        Me.BtnJuntar.UseVisualStyleBackColor = True
        '
        'BtnModDate
        '
        Me.BtnModDate.Location = New System.Drawing.Point(518, 400)
        Me.BtnModDate.Name = "BtnModDate"
        Me.BtnModDate.Size = New System.Drawing.Size(130, 42)
        Me.BtnModDate.TabIndex = 99
        Me.BtnModDate.Text = "Modificar fecha de la venta"
        Me.BtnModDate.UseVisualStyleBackColor = True
        '
        'BGWDate
        '
        Me.BGWDate.WorkerReportsProgress = True
        Me.BGWDate.WorkerSupportsCancellation = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(657, 479)
        Me.Controls.Add(Me.BtnModDate)
        Me.Controls.Add(Me.BtnJuntar)
        Me.Controls.Add(Me.LblMsg)
        Me.Controls.Add(Me.Pb1)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TxbSQLSvr)
        Me.Controls.Add(Me.BtnSep)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DTP1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.BtnOpenOrder)
        Me.Controls.Add(Me.DGVOrders)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Separar Ventas"
        CType(Me.DGVOrders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DGVOrders As System.Windows.Forms.DataGridView
    Friend WithEvents BtnOpenOrder As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents LblOrdTotalVta As System.Windows.Forms.Label
    Friend WithEvents LblOrdIva As System.Windows.Forms.Label
    Friend WithEvents LblOrdVta As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TxbTotalReg As System.Windows.Forms.TextBox
    Friend WithEvents BtnSep As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxbFinal As System.Windows.Forms.TextBox
    Friend WithEvents TxbInicial As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DTP1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents LblFecVta As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TxbSQLSvr As System.Windows.Forms.TextBox
    Friend WithEvents BtnSave As System.Windows.Forms.Button
    Friend WithEvents Pb1 As System.Windows.Forms.ProgressBar
    Friend WithEvents LblMsg As System.Windows.Forms.Label
    Friend WithEvents BGWGrabar As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWLeer As System.ComponentModel.BackgroundWorker
    Friend WithEvents BtnJuntar As System.Windows.Forms.Button
    Friend WithEvents BtnModDate As System.Windows.Forms.Button
    Friend WithEvents BGWDate As System.ComponentModel.BackgroundWorker

End Class
