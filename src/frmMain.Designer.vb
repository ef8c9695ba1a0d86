<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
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

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.WebBanner = New System.Windows.Forms.WebBrowser()
        Me.prog1 = New System.Windows.Forms.ProgressBar()
        Me.prog2 = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblFileCount = New System.Windows.Forms.Label()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.lblFileNames = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'WebBanner
        '
        Me.WebBanner.Location = New System.Drawing.Point(12, 12)
        Me.WebBanner.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBanner.Name = "WebBanner"
        Me.WebBanner.ScrollBarsEnabled = False
        Me.WebBanner.Size = New System.Drawing.Size(370, 150)
        Me.WebBanner.TabIndex = 0
        '
        'prog1
        '
        Me.prog1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.prog1.Location = New System.Drawing.Point(12, 168)
        Me.prog1.Name = "prog1"
        Me.prog1.Size = New System.Drawing.Size(370, 15)
        Me.prog1.TabIndex = 3
        '
        'prog2
        '
        Me.prog2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.prog2.Location = New System.Drawing.Point(12, 189)
        Me.prog2.Name = "prog2"
        Me.prog2.Size = New System.Drawing.Size(370, 17)
        Me.prog2.TabIndex = 4
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 228)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(105, 12)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.Text = "Checking Files ..."
        '
        'lblFileCount
        '
        Me.lblFileCount.Location = New System.Drawing.Point(305, 224)
        Me.lblFileCount.Name = "lblFileCount"
        Me.lblFileCount.Size = New System.Drawing.Size(77, 16)
        Me.lblFileCount.TabIndex = 6
        Me.lblFileCount.Text = "0 / 0"
        Me.lblFileCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tmrStart
        '
        Me.tmrStart.Interval = 500
        '
        'lblFileNames
        '
        Me.lblFileNames.AutoSize = True
        Me.lblFileNames.Location = New System.Drawing.Point(12, 210)
        Me.lblFileNames.Name = "lblFileNames"
        Me.lblFileNames.Size = New System.Drawing.Size(0, 12)
        Me.lblFileNames.TabIndex = 7
        '
        'btnCancel
        '
        Me.btnCancel.BackgroundImage = CType(resources.GetObject("btnCancel.BackgroundImage"), System.Drawing.Image)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(317, 241)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(65, 40)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.BackgroundImage = CType(resources.GetObject("btnStart.BackgroundImage"), System.Drawing.Image)
        Me.btnStart.Enabled = False
        Me.btnStart.Location = New System.Drawing.Point(246, 241)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(65, 40)
        Me.btnStart.TabIndex = 1
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.SystemColors.ControlLight
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(394, 293)
        Me.Controls.Add(Me.lblFileNames)
        Me.Controls.Add(Me.lblFileCount)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.prog2)
        Me.Controls.Add(Me.prog1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.WebBanner)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Updater"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents WebBanner As System.Windows.Forms.WebBrowser
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents prog1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prog2 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblFileCount As System.Windows.Forms.Label
    Friend WithEvents tmrStart As Timer
    Friend WithEvents lblFileNames As Label
End Class
