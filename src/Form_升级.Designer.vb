<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_升级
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_升级))
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ProgressBar_下载进度 = New System.Windows.Forms.ProgressBar()
        Me.txtState = New System.Windows.Forms.Label()
        Me.Button_确定 = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'ProgressBar_下载进度
        '
        Me.ProgressBar_下载进度.Location = New System.Drawing.Point(23, 40)
        Me.ProgressBar_下载进度.Name = "ProgressBar_下载进度"
        Me.ProgressBar_下载进度.Size = New System.Drawing.Size(342, 28)
        Me.ProgressBar_下载进度.TabIndex = 4
        '
        'txtState
        '
        Me.txtState.AutoSize = True
        Me.txtState.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.txtState.ForeColor = System.Drawing.Color.Red
        Me.txtState.Location = New System.Drawing.Point(21, 14)
        Me.txtState.Name = "txtState"
        Me.txtState.Size = New System.Drawing.Size(127, 14)
        Me.txtState.TabIndex = 5
        Me.txtState.Text = "网络连接中。。。"
        '
        'Button_确定
        '
        Me.Button_确定.Enabled = False
        Me.Button_确定.Image = CType(resources.GetObject("Button_确定.Image"), System.Drawing.Image)
        Me.Button_确定.Location = New System.Drawing.Point(159, 82)
        Me.Button_确定.Name = "Button_确定"
        Me.Button_确定.Size = New System.Drawing.Size(70, 27)
        Me.Button_确定.TabIndex = 6
        Me.Button_确定.Text = " 确定"
        Me.Button_确定.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_确定.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'Form_升级
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(389, 123)
        Me.Controls.Add(Me.Button_确定)
        Me.Controls.Add(Me.txtState)
        Me.Controls.Add(Me.ProgressBar_下载进度)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form_升级"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "软件升级"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents ProgressBar_下载进度 As ProgressBar
    Friend WithEvents txtState As Label
    Friend WithEvents Button_确定 As Button
    Friend WithEvents Timer1 As Timer
End Class
