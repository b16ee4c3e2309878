<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSchedule
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rdoDaily As System.Windows.Forms.RadioButton
    Friend WithEvents rdoWeekly As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkMonday As System.Windows.Forms.CheckBox
    Friend WithEvents chkTuesday As System.Windows.Forms.CheckBox
    Friend WithEvents chkThursday As System.Windows.Forms.CheckBox
    Friend WithEvents chkWednesday As System.Windows.Forms.CheckBox
    Friend WithEvents chkSaturday As System.Windows.Forms.CheckBox
    Friend WithEvents chkFriday As System.Windows.Forms.CheckBox
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents chkSunday As System.Windows.Forms.CheckBox
    Friend WithEvents dtTime1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkEnableTime1 As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents rdoIIS As System.Windows.Forms.RadioButton
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents chkEnableTime2 As System.Windows.Forms.CheckBox
    Friend WithEvents dtTime2 As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtAppName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents rdoJava As System.Windows.Forms.RadioButton
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtTarget As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdScanNow As System.Windows.Forms.Button
    Friend WithEvents ocxEventLog As System.Diagnostics.EventLog
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSchedule))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.rdoWeekly = New System.Windows.Forms.RadioButton
        Me.rdoDaily = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.chkSunday = New System.Windows.Forms.CheckBox
        Me.chkSaturday = New System.Windows.Forms.CheckBox
        Me.chkFriday = New System.Windows.Forms.CheckBox
        Me.chkThursday = New System.Windows.Forms.CheckBox
        Me.chkWednesday = New System.Windows.Forms.CheckBox
        Me.chkTuesday = New System.Windows.Forms.CheckBox
        Me.chkMonday = New System.Windows.Forms.CheckBox
        Me.dtTime1 = New System.Windows.Forms.DateTimePicker
        Me.chkEnableTime1 = New System.Windows.Forms.CheckBox
        Me.chkEnableTime2 = New System.Windows.Forms.CheckBox
        Me.dtTime2 = New System.Windows.Forms.DateTimePicker
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.txtAppName = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.rdoJava = New System.Windows.Forms.RadioButton
        Me.rdoIIS = New System.Windows.Forms.RadioButton
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtTarget = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cmdScanNow = New System.Windows.Forms.Button
        Me.ocxEventLog = New System.Diagnostics.EventLog
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.ocxEventLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rdoWeekly)
        Me.GroupBox1.Controls.Add(Me.rdoDaily)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(88, 80)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "执行"
        '
        'rdoWeekly
        '
        Me.rdoWeekly.Checked = True
        Me.rdoWeekly.Location = New System.Drawing.Point(16, 48)
        Me.rdoWeekly.Name = "rdoWeekly"
        Me.rdoWeekly.Size = New System.Drawing.Size(64, 24)
        Me.rdoWeekly.TabIndex = 1
        Me.rdoWeekly.TabStop = True
        Me.rdoWeekly.Text = "每周"
        '
        'rdoDaily
        '
        Me.rdoDaily.Location = New System.Drawing.Point(16, 24)
        Me.rdoDaily.Name = "rdoDaily"
        Me.rdoDaily.Size = New System.Drawing.Size(56, 24)
        Me.rdoDaily.TabIndex = 0
        Me.rdoDaily.Text = "每日"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 120)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(112, 20)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "执行计算机扫瞄于"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkSunday)
        Me.GroupBox2.Controls.Add(Me.chkSaturday)
        Me.GroupBox2.Controls.Add(Me.chkFriday)
        Me.GroupBox2.Controls.Add(Me.chkThursday)
        Me.GroupBox2.Controls.Add(Me.chkWednesday)
        Me.GroupBox2.Controls.Add(Me.chkTuesday)
        Me.GroupBox2.Controls.Add(Me.chkMonday)
        Me.GroupBox2.Location = New System.Drawing.Point(112, 16)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(376, 80)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "每周"
        '
        'chkSunday
        '
        Me.chkSunday.Location = New System.Drawing.Point(88, 48)
        Me.chkSunday.Name = "chkSunday"
        Me.chkSunday.Size = New System.Drawing.Size(64, 24)
        Me.chkSunday.TabIndex = 6
        Me.chkSunday.Text = "星期日"
        '
        'chkSaturday
        '
        Me.chkSaturday.Location = New System.Drawing.Point(16, 48)
        Me.chkSaturday.Name = "chkSaturday"
        Me.chkSaturday.Size = New System.Drawing.Size(64, 24)
        Me.chkSaturday.TabIndex = 5
        Me.chkSaturday.Text = "星期六"
        '
        'chkFriday
        '
        Me.chkFriday.Checked = True
        Me.chkFriday.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFriday.Location = New System.Drawing.Point(304, 24)
        Me.chkFriday.Name = "chkFriday"
        Me.chkFriday.Size = New System.Drawing.Size(64, 24)
        Me.chkFriday.TabIndex = 4
        Me.chkFriday.Text = "星期五"
        '
        'chkThursday
        '
        Me.chkThursday.Checked = True
        Me.chkThursday.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkThursday.Location = New System.Drawing.Point(232, 24)
        Me.chkThursday.Name = "chkThursday"
        Me.chkThursday.Size = New System.Drawing.Size(64, 24)
        Me.chkThursday.TabIndex = 3
        Me.chkThursday.Text = "星期四"
        '
        'chkWednesday
        '
        Me.chkWednesday.Checked = True
        Me.chkWednesday.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWednesday.Location = New System.Drawing.Point(160, 24)
        Me.chkWednesday.Name = "chkWednesday"
        Me.chkWednesday.Size = New System.Drawing.Size(64, 24)
        Me.chkWednesday.TabIndex = 2
        Me.chkWednesday.Text = "星期三"
        '
        'chkTuesday
        '
        Me.chkTuesday.Checked = True
        Me.chkTuesday.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTuesday.Location = New System.Drawing.Point(88, 24)
        Me.chkTuesday.Name = "chkTuesday"
        Me.chkTuesday.Size = New System.Drawing.Size(64, 24)
        Me.chkTuesday.TabIndex = 1
        Me.chkTuesday.Text = "星期二"
        '
        'chkMonday
        '
        Me.chkMonday.Checked = True
        Me.chkMonday.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMonday.Location = New System.Drawing.Point(16, 24)
        Me.chkMonday.Name = "chkMonday"
        Me.chkMonday.Size = New System.Drawing.Size(64, 24)
        Me.chkMonday.TabIndex = 0
        Me.chkMonday.Text = "星期一"
        '
        'dtTime1
        '
        Me.dtTime1.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtTime1.Location = New System.Drawing.Point(128, 120)
        Me.dtTime1.Name = "dtTime1"
        Me.dtTime1.ShowUpDown = True
        Me.dtTime1.Size = New System.Drawing.Size(104, 20)
        Me.dtTime1.TabIndex = 3
        Me.dtTime1.Value = New Date(2005, 2, 8, 10, 0, 0, 0)
        '
        'chkEnableTime1
        '
        Me.chkEnableTime1.Checked = True
        Me.chkEnableTime1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableTime1.Location = New System.Drawing.Point(240, 120)
        Me.chkEnableTime1.Name = "chkEnableTime1"
        Me.chkEnableTime1.Size = New System.Drawing.Size(72, 20)
        Me.chkEnableTime1.TabIndex = 4
        Me.chkEnableTime1.Text = "使用"
        '
        'chkEnableTime2
        '
        Me.chkEnableTime2.Checked = True
        Me.chkEnableTime2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableTime2.Location = New System.Drawing.Point(240, 144)
        Me.chkEnableTime2.Name = "chkEnableTime2"
        Me.chkEnableTime2.Size = New System.Drawing.Size(72, 20)
        Me.chkEnableTime2.TabIndex = 6
        Me.chkEnableTime2.Text = "使用"
        '
        'dtTime2
        '
        Me.dtTime2.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtTime2.Location = New System.Drawing.Point(128, 144)
        Me.dtTime2.Name = "dtTime2"
        Me.dtTime2.ShowUpDown = True
        Me.dtTime2.Size = New System.Drawing.Size(104, 20)
        Me.dtTime2.TabIndex = 5
        Me.dtTime2.Value = New Date(2005, 2, 8, 13, 15, 0, 0)
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdOK.Location = New System.Drawing.Point(320, 296)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabIndex = 16
        Me.cmdOK.Text = "保存"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(400, 296)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 17
        Me.cmdCancel.Text = "取消"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 184)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 20)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "服务器名称"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(128, 184)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(344, 20)
        Me.txtServer.TabIndex = 8
        Me.txtServer.Text = ""
        '
        'txtAppName
        '
        Me.txtAppName.Location = New System.Drawing.Point(128, 232)
        Me.txtAppName.Name = "txtAppName"
        Me.txtAppName.Size = New System.Drawing.Size(344, 20)
        Me.txtAppName.TabIndex = 12
        Me.txtAppName.Text = ""
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 232)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 20)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "应用程序名称"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.rdoJava)
        Me.GroupBox3.Controls.Add(Me.rdoIIS)
        Me.GroupBox3.Location = New System.Drawing.Point(344, 104)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(88, 64)
        Me.GroupBox3.TabIndex = 18
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Platform"
        Me.GroupBox3.Visible = False
        '
        'rdoJava
        '
        Me.rdoJava.Location = New System.Drawing.Point(16, 40)
        Me.rdoJava.Name = "rdoJava"
        Me.rdoJava.Size = New System.Drawing.Size(48, 16)
        Me.rdoJava.TabIndex = 1
        Me.rdoJava.Text = "Java"
        '
        'rdoIIS
        '
        Me.rdoIIS.Checked = True
        Me.rdoIIS.Location = New System.Drawing.Point(16, 24)
        Me.rdoIIS.Name = "rdoIIS"
        Me.rdoIIS.Size = New System.Drawing.Size(48, 16)
        Me.rdoIIS.TabIndex = 0
        Me.rdoIIS.TabStop = True
        Me.rdoIIS.Text = "IIS"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(128, 208)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(344, 20)
        Me.txtPort.TabIndex = 10
        Me.txtPort.Text = "80"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 208)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 20)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "连接阜"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtTarget
        '
        Me.txtTarget.Location = New System.Drawing.Point(128, 256)
        Me.txtTarget.Name = "txtTarget"
        Me.txtTarget.ReadOnly = True
        Me.txtTarget.Size = New System.Drawing.Size(344, 20)
        Me.txtTarget.TabIndex = 14
        Me.txtTarget.TabStop = False
        Me.txtTarget.Text = ""
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 256)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 20)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "目标地址"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdScanNow
        '
        Me.cmdScanNow.Location = New System.Drawing.Point(16, 296)
        Me.cmdScanNow.Name = "cmdScanNow"
        Me.cmdScanNow.TabIndex = 15
        Me.cmdScanNow.Text = "立即扫瞄"
        '
        'ocxEventLog
        '
        Me.ocxEventLog.Log = "Application"
        Me.ocxEventLog.Source = "ValdeNor"
        Me.ocxEventLog.SynchronizingObject = Me
        '
        'frmSchedule
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(498, 336)
        Me.Controls.Add(Me.cmdScanNow)
        Me.Controls.Add(Me.txtTarget)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtAppName)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.chkEnableTime2)
        Me.Controls.Add(Me.dtTime2)
        Me.Controls.Add(Me.chkEnableTime1)
        Me.Controls.Add(Me.dtTime1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSchedule"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ValdeNor 执行时间表"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.ocxEventLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
