' Windows form that edits a scan schedule and server target, keeps those settings in the registry
' through Util, and can start a scan on demand. Form1_Load fills the controls from stored values,
' and the text and radio handlers rebuild the read-only target URL on each edit. Both buttons that
' persist settings go through SaveConfig, which runs ValidConfig first, so invalid input throws
' before anything is written. The numeric codes written for frequency and server type must match
' the codes Form1_Load reads back.
Imports ValdeNor.Client.Shared

Public Class frmSchedule

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New frmSchedule())
    End Sub 'Main

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub BuildTargetUrl()
        Dim sUrl As String
        sUrl = "http://" & txtServer.Text
        ' The port is written out only when it is not 80.
        If Util.String2Int(txtPort.Text) <> 80 Then
            sUrl &= ":" & txtPort.Text
        End If
        sUrl &= "/" & txtAppName.Text
        If rdoIIS.Checked Then
            sUrl &= "/scanner/process.aspx"
        ElseIf rdoJava.Checked Then
            sUrl &= "/ScanUpload"
        End If
        txtTarget.Text = sUrl
    End Sub

    Private Sub chkEnableTime1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableTime1.CheckedChanged
        dtTime1.Enabled = chkEnableTime1.Checked
    End Sub

    Private Sub chkEnableTime2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableTime2.CheckedChanged
        dtTime2.Enabled = chkEnableTime2.Checked
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes only after a successful save; a validation failure keeps the form open and shows the
    ''' message.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            If SaveConfig() Then Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ValdeNor 执行时间表")
        End Try
    End Sub

    ''' <summary>
    ''' Saves first so the scan runs with the settings on screen; an exception from ValidConfig
    ''' stops the scan before it starts.
    ''' </summary>
    Private Sub cmdScanNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdScanNow.Click
        Dim sRootPath As String = Application.StartupPath
        Dim Agent As New Client.Shared.Agent

        Try
            If SaveConfig() Then
                ocxEventLog.WriteEntry("Begining scan this computer manually.")
                Me.Cursor = Cursors.WaitCursor
                ' The agent is handed the init.config path in the application's startup folder.
                Agent.ScanNow(sRootPath & "\init.config")
                Me.Cursor = Cursors.Default
                ' An error reported by the agent is logged, but the completion entry and message
                ' box still follow.
                If Agent.ErrorMessage <> "" Then
                    ocxEventLog.WriteEntry(Agent.ErrorMessage)
                End If
                ocxEventLog.WriteEntry("Scan this computer completed.")
                MsgBox("扫瞄完成", MsgBoxStyle.Information, "ValdeNor扫瞄")
            End If
        Catch ex As Exception
            ' Restores the cursor here as well, because an exception from ScanNow skips the reset
            ' above.
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ValdeNor 执行时间表")
        End Try
    End Sub

    ''' <summary>
    ''' Each control is changed only when its stored value is non-empty, so an empty registry keeps
    ''' the designer defaults.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim value As String

        Me.Text = Me.Text & " " & Application.ProductVersion

        ' Called before any value is read.
        Init.InitReg()

        value = Util.GetRegValue(Config.Frequency)
        If value <> "" Then
            ' A stored -1 checks Daily, matching what SaveConfig writes. Any other value only
            ' clears Daily and does not itself check Weekly.
            rdoDaily.Checked = (Util.String2Int(value) = -1)
        End If

        value = Util.GetRegValue(Config.Monday)
        If value <> "" Then chkMonday.Checked = Util.String2Boolean(value)
        value = Util.GetRegValue(Config.Tuesday)
        If value <> "" Then chkTuesday.Checked = Util.String2Boolean(value)
        value = Util.GetRegValue(Config.Wednesday)
        If value <> "" Then chkWednesday.Checked = Util.String2Boolean(value)
        value = Util.GetRegValue(Config.Thursday)
        If value <> "" Then chkThursday.Checked = Util.String2Boolean(value)
        value = Util.GetRegValue(Config.Friday)
        If value <> "" Then chkFriday.Checked = Util.String2Boolean(value)
        value = Util.GetRegValue(Config.Saturday)
        If value <> "" Then chkSaturday.Checked = Util.String2Boolean(value)
        value = Util.GetRegValue(Config.Sunday)
        If value <> "" Then chkSunday.Checked = Util.String2Boolean(value)

        value = Util.GetRegValue(Config.Time1Enabled)
        If value <> "" Then
            chkEnableTime1.Checked = Util.String2Boolean(value)
            ' Set directly because CheckedChanged does not fire when the stored value equals the
            ' current state.
            dtTime1.Enabled = chkEnableTime1.Checked
        End If
        value = Util.GetRegValue(Config.Time2Enabled)
        If value <> "" Then
            chkEnableTime2.Checked = Util.String2Boolean(value)
            dtTime2.Enabled = chkEnableTime2.Checked
        End If

        value = Util.GetRegValue(Config.Time1)
        ' Times are saved as "HH:mm", so only the time of day comes back.
        If value <> "" Then dtTime1.Value = Util.String2Date(value)
        value = Util.GetRegValue(Config.Time2)
        If value <> "" Then dtTime2.Value = Util.String2Date(value)

        ' Assigning these texts raises their TextChanged handlers, so the target URL is rebuilt as
        ' the form loads.
        txtServer.Text = Util.GetRegValue(Config.Server)
        txtAppName.Text = Util.GetRegValue(Config.AppName)
        If Util.GetRegValue(Config.ServerPort) <> "" Then
            txtPort.Text = Util.GetRegValue(Config.ServerPort)
        End If

        value = Util.GetRegValue(Config.ServerType)
        If value <> "" Then
            ' A stored -4 selects IIS and -3 selects Java. Any other value clears both, and the
            ' URL then has no path.
            rdoIIS.Checked = (Util.String2Int(value) = -4)
            rdoJava.Checked = (Util.String2Int(value) = -3)
        End If
    End Sub

    Private Sub rdoIIS_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoIIS.CheckedChanged
        BuildTargetUrl()
    End Sub

    Private Sub rdoJava_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoJava.CheckedChanged
        BuildTargetUrl()
    End Sub

    Private Sub rdoWeekly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoWeekly.CheckedChanged
        ' GroupBox2 is shown only while Weekly is checked.
        GroupBox2.Visible = rdoWeekly.Checked
    End Sub

    ''' <summary>
    ''' Returns True on every path that completes; invalid input leaves it through an exception from
    ''' ValidConfig instead.
    ''' </summary>
    Private Function SaveConfig() As Boolean
        'Make sure the config info is valid
        ValidConfig()

        If rdoDaily.Checked Then
            Util.SetRegValue(Config.Frequency, CStr(-1))
        Else
            ' Every choice other than Daily is saved as -2.
            Util.SetRegValue(Config.Frequency, CStr(-2))
        End If

        Util.SetRegValue(Config.Monday, CStr(chkMonday.Checked))
        Util.SetRegValue(Config.Tuesday, CStr(chkTuesday.Checked))
        Util.SetRegValue(Config.Wednesday, CStr(chkWednesday.Checked))
        Util.SetRegValue(Config.Thursday, CStr(chkThursday.Checked))
        Util.SetRegValue(Config.Friday, CStr(chkFriday.Checked))
        Util.SetRegValue(Config.Saturday, CStr(chkSaturday.Checked))
        Util.SetRegValue(Config.Sunday, CStr(chkSunday.Checked))

        Util.SetRegValue(Config.Time1Enabled, CStr(chkEnableTime1.Checked))
        Util.SetRegValue(Config.Time2Enabled, CStr(chkEnableTime2.Checked))
        Util.SetRegValue(Config.Time1, dtTime1.Value.ToString("HH:mm"))
        Util.SetRegValue(Config.Time2, dtTime2.Value.ToString("HH:mm"))

        Util.SetRegValue(Config.Server, txtServer.Text.Trim)
        Util.SetRegValue(Config.AppName, txtAppName.Text.Trim)
        Util.SetRegValue(Config.ServerPort, txtPort.Text.Trim)
        If rdoIIS.Checked Then
            Util.SetRegValue(Config.ServerType, CStr(-4))
        Else
            ' Every choice other than IIS is saved as -3, including when neither option is
            ' checked.
            Util.SetRegValue(Config.ServerType, CStr(-3))
        End If

        Return True
    End Function

    Private Sub txtAppName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAppName.TextChanged
        BuildTargetUrl()
    End Sub

    Private Sub txtPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPort.TextChanged
        BuildTargetUrl()
    End Sub

    Private Sub txtServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServer.TextChanged
        BuildTargetUrl()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure: a time enabled, a weekday when
    ''' Weekly is checked, then server and application name.
    ''' </summary>
    Private Sub ValidConfig()
        If Not chkEnableTime1.Checked And Not chkEnableTime2.Checked Then
            Throw New Exception("沒有设定扫瞄时间表。")
        End If

        If rdoWeekly.Checked Then
            If Not (chkMonday.Checked Or chkTuesday.Checked Or chkWednesday.Checked Or chkThursday.Checked Or _
               chkFriday.Checked Or chkSaturday.Checked Or chkSunday.Checked) Then
                Throw New Exception("沒有设定星期天扫瞄时间表")
            End If
        End If

        If txtServer.Text.Trim = "" Then
            ' Focus moves to the empty field before the throw, so the user lands on it when the
            ' message appears.
            txtServer.Select()
            Throw New Exception("服务器名称未输入")
        End If

        If txtAppName.Text.Trim = "" Then
            txtAppName.Select()
            Throw New Exception("应用程序名称未输入")
        End If

        ' Only an exactly empty port gets the default. Whitespace passes here and is trimmed when
        ' saved. Setting 80 also rebuilds the URL through txtPort_TextChanged.
        If txtPort.Text = "" Then
            txtPort.Text = CStr(80)
        End If

    End Sub

End Class
