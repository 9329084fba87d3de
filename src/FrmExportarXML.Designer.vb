<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmExportarXML
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTipo = New System.Windows.Forms.Label()
        Me.TpFich_XML = New System.Windows.Forms.TextBox()
        Me.btnLista = New System.Windows.Forms.Button()
        Me.btnExportar = New System.Windows.Forms.Button()
        Me.lblAlerta = New System.Windows.Forms.Label()
        Me.dgvLog = New System.Windows.Forms.DataGridView()
        CType(Me.dgvLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTipo
        '
        Me.lblTipo.AutoSize = True
        Me.lblTipo.Location = New System.Drawing.Point(12, 15)
        Me.lblTipo.Name = "lblTipo"
        Me.lblTipo.Text = "Tipo Fich. XML"
        '
        'TpFich_XML
        '
        Me.TpFich_XML.Location = New System.Drawing.Point(110, 12)
        Me.TpFich_XML.Name = "TpFich_XML"
        Me.TpFich_XML.Size = New System.Drawing.Size(250, 20)
        '
        'btnLista
        '
        Me.btnLista.Location = New System.Drawing.Point(366, 10)
        Me.btnLista.Name = "btnLista"
        Me.btnLista.Size = New System.Drawing.Size(30, 23)
        Me.btnLista.Text = "..."
        '
        'btnExportar
        '
        Me.btnExportar.Location = New System.Drawing.Point(410, 10)
        Me.btnExportar.Name = "btnExportar"
        Me.btnExportar.Size = New System.Drawing.Size(90, 23)
        Me.btnExportar.Text = "Exportar"
        '
        'lblAlerta
        '
        Me.lblAlerta.Location = New System.Drawing.Point(12, 42)
        Me.lblAlerta.Name = "lblAlerta"
        Me.lblAlerta.Size = New System.Drawing.Size(760, 40)
        Me.lblAlerta.Visible = False
        '
        'dgvLog
        '
        Me.dgvLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvLog.Location = New System.Drawing.Point(12, 90)
        Me.dgvLog.Name = "dgvLog"
        Me.dgvLog.ReadOnly = True
        Me.dgvLog.Size = New System.Drawing.Size(760, 260)
        '
        'FrmExportarXML
        '
        Me.ClientSize = New System.Drawing.Size(784, 362)
        Me.Controls.Add(Me.lblTipo)
        Me.Controls.Add(Me.TpFich_XML)
        Me.Controls.Add(Me.btnLista)
        Me.Controls.Add(Me.btnExportar)
        Me.Controls.Add(Me.lblAlerta)
        Me.Controls.Add(Me.dgvLog)
        Me.Name = "FrmExportarXML"
        Me.Text = "Exportar para XML"
        CType(Me.dgvLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblTipo As System.Windows.Forms.Label
    Friend WithEvents TpFich_XML As System.Windows.Forms.TextBox
    Friend WithEvents btnLista As System.Windows.Forms.Button
    Friend WithEvents btnExportar As System.Windows.Forms.Button
    Friend WithEvents lblAlerta As System.Windows.Forms.Label
    Friend WithEvents dgvLog As System.Windows.Forms.DataGridView
End Class
