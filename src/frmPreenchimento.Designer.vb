<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlTopo As System.Windows.Forms.Panel
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cmdPreencher As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents timerScriptErrros As System.Windows.Forms.Timer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlTopo = New System.Windows.Forms.Panel()
        Me.txtLocalXml = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.cboXml = New System.Windows.Forms.ComboBox()
        Me.cmdPreencher = New System.Windows.Forms.Button()
        Me.lblMensagem = New System.Windows.Forms.Label()
        Me.WBrowser = New System.Windows.Forms.WebBrowser()
        Me.WBEmix = New System.Windows.Forms.WebBrowser()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.timerScriptErrros = New System.Windows.Forms.Timer(Me.components)
        Me.pnlTopo.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTopo
        '
        Me.pnlTopo.Controls.Add(Me.txtLocalXml)
        Me.pnlTopo.Controls.Add(Me.Button1)
        Me.pnlTopo.Controls.Add(Me.cboXml)
        Me.pnlTopo.Controls.Add(Me.cmdPreencher)
        Me.pnlTopo.Controls.Add(Me.lblMensagem)
        Me.pnlTopo.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTopo.Name = "pnlTopo"
        Me.pnlTopo.Size = New System.Drawing.Size(1008, 64)
        '
        'txtLocalXml
        '
        Me.txtLocalXml.Location = New System.Drawing.Point(8, 8)
        Me.txtLocalXml.Name = "txtLocalXml"
        Me.txtLocalXml.Size = New System.Drawing.Size(360, 20)
        Me.txtLocalXml.TabIndex = 0
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(372, 6)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(32, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "..."
        '
        'cboXml
        '
        Me.cboXml.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboXml.Location = New System.Drawing.Point(412, 8)
        Me.cboXml.Name = "cboXml"
        Me.cboXml.Size = New System.Drawing.Size(300, 21)
        Me.cboXml.TabIndex = 2
        '
        'cmdPreencher
        '
        Me.cmdPreencher.Location = New System.Drawing.Point(720, 6)
        Me.cmdPreencher.Name = "cmdPreencher"
        Me.cmdPreencher.Size = New System.Drawing.Size(100, 23)
        Me.cmdPreencher.TabIndex = 3
        Me.cmdPreencher.Text = "&Preencher"
        '
        'lblMensagem
        '
        Me.lblMensagem.AutoSize = True
        Me.lblMensagem.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblMensagem.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblMensagem.Location = New System.Drawing.Point(8, 40)
        Me.lblMensagem.Name = "lblMensagem"
        '
        'WBrowser
        '
        Me.WBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WBrowser.Name = "WBrowser"
        Me.WBrowser.ScriptErrorsSuppressed = True
        '
        'WBEmix
        '
        Me.WBEmix.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WBEmix.Name = "WBEmix"
        Me.WBEmix.ScriptErrorsSuppressed = True
        Me.WBEmix.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.ProgressBar1})
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Spring = True
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(150, 16)
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'Timer3
        '
        Me.Timer3.Interval = 1000
        '
        'timerScriptErrros
        '
        Me.timerScriptErrros.Enabled = True
        Me.timerScriptErrros.Interval = 1000
        '
        'frmPreenchimento
        '
        Me.ClientSize = New System.Drawing.Size(1008, 700)
        Me.Controls.Add(Me.WBrowser)
        Me.Controls.Add(Me.WBEmix)
        Me.Controls.Add(Me.pnlTopo)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Name = "frmPreenchimento"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MelsaVia"
        Me.pnlTopo.ResumeLayout(False)
        Me.pnlTopo.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
