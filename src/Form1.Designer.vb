<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.ReaderListBox = New System.Windows.Forms.ListBox()
        Me.Memo = New System.Windows.Forms.RichTextBox()
        Me.PanelLog = New System.Windows.Forms.Panel()
        Me.label_aprichiudi = New System.Windows.Forms.Label()
        Me.label_clearlog = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StatusFooter = New System.Windows.Forms.ToolStrip()
        Me.ToolStripConnectionStatus = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripCardReader = New System.Windows.Forms.ToolStripLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerUpdateOffline = New System.Windows.Forms.Timer(Me.components)
        Me.WebBrowserDebug = New System.Windows.Forms.WebBrowser()
        Me.PanelLog.SuspendLayout()
        Me.StatusFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.ScrollBarsEnabled = False
        Me.WebBrowser1.Size = New System.Drawing.Size(1024, 594)
        Me.WebBrowser1.TabIndex = 4
        Me.WebBrowser1.Url = New System.Uri("", System.UriKind.Relative)
        '
        'ReaderListBox
        '
        Me.ReaderListBox.BackColor = System.Drawing.SystemColors.Control
        Me.ReaderListBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ReaderListBox.FormattingEnabled = True
        Me.ReaderListBox.IntegralHeight = False
        Me.ReaderListBox.ItemHeight = 30
        Me.ReaderListBox.Location = New System.Drawing.Point(940, 324)
        Me.ReaderListBox.Margin = New System.Windows.Forms.Padding(0)
        Me.ReaderListBox.Name = "ReaderListBox"
        Me.ReaderListBox.Size = New System.Drawing.Size(72, 60)
        Me.ReaderListBox.TabIndex = 9
        Me.ReaderListBox.Visible = False
        '
        'Memo
        '
        Me.Memo.AutoWordSelection = True
        Me.Memo.BackColor = System.Drawing.SystemColors.Info
        Me.Memo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Memo.DetectUrls = False
        Me.Memo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Memo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Memo.HideSelection = False
        Me.Memo.Location = New System.Drawing.Point(0, 0)
        Me.Memo.Name = "Memo"
        Me.Memo.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.Memo.Size = New System.Drawing.Size(1024, 170)
        Me.Memo.TabIndex = 7
        Me.Memo.Text = ""
        '
        'PanelLog
        '
        Me.PanelLog.BackColor = System.Drawing.SystemColors.Info
        Me.PanelLog.Controls.Add(Me.label_aprichiudi)
        Me.PanelLog.Controls.Add(Me.label_clearlog)
        Me.PanelLog.Controls.Add(Me.Label3)
        Me.PanelLog.Controls.Add(Me.Label2)
        Me.PanelLog.Controls.Add(Me.Label1)
        Me.PanelLog.Controls.Add(Me.Memo)
        Me.PanelLog.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelLog.Location = New System.Drawing.Point(0, 424)
        Me.PanelLog.Name = "PanelLog"
        Me.PanelLog.Size = New System.Drawing.Size(1024, 170)
        Me.PanelLog.TabIndex = 13
        Me.PanelLog.Visible = False
        '
        'label_aprichiudi
        '
        Me.label_aprichiudi.AutoSize = True
        Me.label_aprichiudi.Cursor = System.Windows.Forms.Cursors.Hand
        Me.label_aprichiudi.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.label_aprichiudi.Location = New System.Drawing.Point(898, 0)
        Me.label_aprichiudi.Name = "label_aprichiudi"
        Me.label_aprichiudi.Size = New System.Drawing.Size(61, 13)
        Me.label_aprichiudi.TabIndex = 12
        Me.label_aprichiudi.Text = "apri - chiudi"
        '
        'label_clearlog
        '
        Me.label_clearlog.AutoSize = True
        Me.label_clearlog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.label_clearlog.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.label_clearlog.Location = New System.Drawing.Point(965, 0)
        Me.label_clearlog.Name = "label_clearlog"
        Me.label_clearlog.Size = New System.Drawing.Size(56, 13)
        Me.label_clearlog.TabIndex = 11
        Me.label_clearlog.Text = "elimina log"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label3.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label3.Location = New System.Drawing.Point(760, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "AccessCard"
        Me.Label3.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label2.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label2.Location = New System.Drawing.Point(924, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(95, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Resetta Eyes Card"
        Me.Label2.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label1.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label1.Location = New System.Drawing.Point(830, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Resetta Gift Card"
        Me.Label1.Visible = False
        '
        'StatusFooter
        '
        Me.StatusFooter.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.StatusFooter.BackColor = System.Drawing.Color.SteelBlue
        Me.StatusFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StatusFooter.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.StatusFooter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripConnectionStatus, Me.ToolStripCardReader})
        Me.StatusFooter.Location = New System.Drawing.Point(0, 399)
        Me.StatusFooter.Name = "StatusFooter"
        Me.StatusFooter.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.StatusFooter.Size = New System.Drawing.Size(1024, 25)
        Me.StatusFooter.TabIndex = 11
        Me.StatusFooter.Text = "ToolStrip1"
        '
        'ToolStripConnectionStatus
        '
        Me.ToolStripConnectionStatus.BackColor = System.Drawing.Color.Transparent
        Me.ToolStripConnectionStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripConnectionStatus.ForeColor = System.Drawing.Color.White
        Me.ToolStripConnectionStatus.Name = "ToolStripConnectionStatus"
        Me.ToolStripConnectionStatus.Size = New System.Drawing.Size(43, 22)
        Me.ToolStripConnectionStatus.Text = "Pronto"
        '
        'ToolStripCardReader
        '
        Me.ToolStripCardReader.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripCardReader.BackColor = System.Drawing.Color.Transparent
        Me.ToolStripCardReader.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripCardReader.ForeColor = System.Drawing.Color.White
        Me.ToolStripCardReader.Name = "ToolStripCardReader"
        Me.ToolStripCardReader.Size = New System.Drawing.Size(40, 22)
        Me.ToolStripCardReader.Text = "reader"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 5000
        '
        'TimerUpdateOffline
        '
        Me.TimerUpdateOffline.Enabled = True
        Me.TimerUpdateOffline.Interval = 300000
        '
        'WebBrowserDebug
        '
        Me.WebBrowserDebug.Location = New System.Drawing.Point(877, 443)
        Me.WebBrowserDebug.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserDebug.Name = "WebBrowserDebug"
        Me.WebBrowserDebug.ScriptErrorsSuppressed = True
        Me.WebBrowserDebug.Size = New System.Drawing.Size(135, 137)
        Me.WebBrowserDebug.TabIndex = 14
        Me.WebBrowserDebug.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1024, 594)
        Me.Controls.Add(Me.WebBrowserDebug)
        Me.Controls.Add(Me.StatusFooter)
        Me.Controls.Add(Me.ReaderListBox)
        Me.Controls.Add(Me.PanelLog)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "QuaroTia - il mini gestionale cloud"
        Me.PanelLog.ResumeLayout(False)
        Me.PanelLog.PerformLayout()
        Me.StatusFooter.ResumeLayout(False)
        Me.StatusFooter.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Private WithEvents ReaderListBox As System.Windows.Forms.ListBox
    Friend WithEvents PanelLog As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Public WithEvents Memo As System.Windows.Forms.RichTextBox
    Friend WithEvents TimerUpdateOffline As System.Windows.Forms.Timer
    Friend WithEvents StatusFooter As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripConnectionStatus As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripCardReader As System.Windows.Forms.ToolStripLabel
    Friend WithEvents WebBrowserDebug As System.Windows.Forms.WebBrowser
    Friend WithEvents label_clearlog As System.Windows.Forms.Label
    Friend WithEvents label_aprichiudi As System.Windows.Forms.Label

End Class
