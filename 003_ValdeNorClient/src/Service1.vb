' Runs as a Windows service that decides once a minute whether to scan this computer, using a
' schedule kept in the registry under HKLM\Software\<Util.AppName>. OnStart fills that key from
' init.config if the key is missing, starts the one-second timer and checks the current minute at
' once. After that, Timer1_Elapsed calls RunApp at most once per clock minute. RunApp checks the
' frequency, the day flags and two time slots, and calls ScanMe when a slot matches. fRunning, set
' through TryBeginScan, lets only one scan start in a matching minute. Settings are written by
' SetRegValue and read by Util.GetRegValue, both using Config numbers as value names.
Imports System.IO
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports ValdeNor.Client.[Shared]

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Stops a second scan when another check lands in the same matching minute. It is cleared
    ''' when no enabled time slot matches the current minute.
    ''' </summary>
    Private fRunning As Boolean
    ''' <summary>
    ''' Held by TryBeginScan so that testing fRunning and setting it happen as one step, even when
    ''' OnStart and timer threads call RunApp together.
    ''' </summary>
    Private ReadOnly fRunningLock As New Object()
    ''' <summary>
    ''' Holds the "yyyyMMddHHmm" text of the last minute Timer1_Elapsed acted on. It starts as
    ''' Nothing, so the first tick at or after second 1 always runs RunApp.
    ''' </summary>
    Private lastCheckedMinute As String

    ''' <summary>
    ''' Returns True only to the caller that changes fRunning from False to True. Any later call
    ''' gets False until RunApp clears the flag in a minute where no enabled slot matches.
    ''' </summary>
    Private Function TryBeginScan() As Boolean
        SyncLock fRunningLock
            If fRunning Then Return False
            fRunning = True
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Registers the event source if it is absent and then points ocxEventLog at it. This replaces
    ''' the source set in InitializeComponent, so log entries use the source that was just
    ''' registered.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        If Not System.Diagnostics.EventLog.SourceExists("ValdeNorClient") Then
            System.Diagnostics.EventLog.CreateEventSource("ValdeNorClient", "Application")
        End If
        ocxEventLog.Source = "ValdeNorClient"
        ocxEventLog.Log = "Application"
    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Blocks, handing control to the service control manager until the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ocxEventLog As System.Diagnostics.EventLog
    ''' <summary>
    ''' Set in InitializeComponent to tick every 1000 ms. Its Elapsed events run on thread-pool
    ''' threads, which is why starting a scan goes through the lock.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ocxEventLog = New System.Diagnostics.EventLog()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.ocxEventLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ocxEventLog
        '
        Me.ocxEventLog.Log = "Application"
        Me.ocxEventLog.Source = "ValdeNor"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'Service1
        '
        Me.ServiceName = "ValdeNorClient"
        CType(Me.ocxEventLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Gives "True" or "False", which CBool in Util.String2Boolean reads back.
    ''' </summary>
    Private Function Bool2String(ByVal Value As Boolean) As String
        Return Convert.ToString(Value)
    End Function

    ''' <summary>
    ''' Returns Nothing when init.config is absent or cannot be opened, because that path reaches no
    ''' Return.
    ''' </summary>
    Private Function GetReader() As StreamReader
        Try
            Dim strFilename As String
            strFilename = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "init.config")
            If File.Exists(strFilename) Then
                Return New StreamReader(strFilename)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Does its work only when the application key is missing. It reads init.config as NAME=value
    ''' lines, skips blank lines and lines that start with '#', and writes each known name through
    ''' SetRegValue. If the key already exists, the file is not read.
    ''' </summary>
    Private Sub InitReg()
        Dim ikey As Microsoft.Win32.RegistryKey
        Dim skey As Microsoft.Win32.RegistryKey
        Dim ckey As Microsoft.Win32.RegistryKey
        Dim aryString() As String
        Dim strLine, strTmp As String
        Dim objReader As StreamReader

        Try
            ' Inisalisasi object untuk Regedit
            ikey = Microsoft.Win32.Registry.LocalMachine
            ' Opened writable so that CreateSubKey below can add the application key.
            skey = ikey.OpenSubKey("Software", True)
            ckey = skey.OpenSubKey(Util.AppName, True)
            If ckey Is Nothing Then
                objReader = GetReader()
                ' If GetReader gave Nothing, this line throws before CreateSubKey runs. The catch
                ' then ends InitReg, the key stays missing, and RunApp later writes its own
                ' defaults.
                strLine = objReader.ReadLine
                ckey = skey.CreateSubKey(Util.AppName)
                Do Until strLine Is Nothing
                    If (strLine.Trim.Length > 0) Then
                        ' Only a '#' in the very first column marks a comment. A line such as "
                        ' #x" is handled like any other line.
                        If Not (strLine.Substring(0, 1) = "#") Then
                            ' Only the text between the first and second "=" is kept. A line with
                            ' no "=" matches no name and is skipped.
                            aryString = strLine.Split("="c)
                            ' Names are compared after ToUpper but are not trimmed. "monday=1"
                            ' matches, but "MONDAY =1" gives "MONDAY " and is ignored.
                            If aryString.Length > 1 Then strTmp = aryString(0).ToUpper Else strTmp = ""
                            If strTmp = "SERVER" Then
                                SetRegValue(Config.Server, aryString(1))
                            ElseIf strTmp = "PORT" Then
                                SetRegValue(Config.ServerPort, aryString(1))
                            ElseIf strTmp = "APPNAME" Then
                                SetRegValue(Config.AppName, aryString(1))
                            ElseIf strTmp = "SERVERTYPE" Then
                                SetRegValue(Config.ServerType, aryString(1))
                            ElseIf strTmp = "FREQUENCY" Then
                                ' Stored as raw text. RunApp parses it with String2Int, and only
                                ' -1 (Daily) skips the day check.
                                SetRegValue(Config.Frequency, aryString(1))
                            ElseIf strTmp = "MONDAY" Then
                                ' Day and enabled flags are stored as "True" or "False". Text that
                                ' CBool cannot read, such as "yes", is stored as "True".
                                SetRegValue(Config.Monday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "TUESDAY" Then
                                SetRegValue(Config.Tuesday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "WEDNESDAY" Then
                                SetRegValue(Config.Wednesday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "THURSDAY" Then
                                SetRegValue(Config.Thursday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "FRIDAY" Then
                                SetRegValue(Config.Friday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "SATURDAY" Then
                                SetRegValue(Config.Saturday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "SUNDAY" Then
                                SetRegValue(Config.Sunday, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "TIME1" Then
                                ' Times are stored raw and parsed later by String2Date in RunApp.
                                SetRegValue(Config.Time1, aryString(1))
                            ElseIf strTmp = "TIME1ENABLED" Then
                                SetRegValue(Config.Time1Enabled, Bool2String(Util.String2Boolean(aryString(1))))
                            ElseIf strTmp = "TIME2" Then
                                SetRegValue(Config.Time2, aryString(1))
                            ElseIf strTmp = "TIME2ENABLED" Then
                                SetRegValue(Config.Time2Enabled, Bool2String(Util.String2Boolean(aryString(1))))
                            End If
                        End If
                    End If
                    strLine = objReader.ReadLine
                Loop
                objReader.Close()
            Else
                ckey.Close()
            End If

            skey.Close()
            ikey.Close()
        Catch Ex As Exception
        Finally
            If Not objReader Is Nothing Then
                objReader.Close()
            End If
            If Not ckey Is Nothing Then ckey.Close()
            If Not skey Is Nothing Then skey.Close()
            If Not ikey Is Nothing Then ikey.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only restarts the timer. lastCheckedMinute is kept, so a minute already checked before the
    ''' pause is not checked again.
    ''' </summary>
    Protected Overrides Sub OnContinue()
        ocxEventLog.WriteEntry("ValdeNor client resumed and is in running state.")
        Timer1.Start()
    End Sub

    Protected Overrides Sub OnPause()
        ocxEventLog.WriteEntry("ValdeNor client paused.")
        Timer1.Stop()
    End Sub

    ''' <summary>
    ''' InitReg runs first so that the values RunApp reads exist. If the current minute matches a
    ''' slot, the scan runs inside OnStart before it returns. Timer ticks that arrive meanwhile are
    ''' held back by TryBeginScan.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ocxEventLog.WriteEntry("ValdeNor client started successfully and is in running state.")
        InitReg()
        Timer1.Start()
        RunApp()
    End Sub

    Protected Overrides Sub OnStop()
        ocxEventLog.WriteEntry("ValdeNor client stopped.")
        Timer1.Stop()
    End Sub

    ''' <summary>
    ''' Chooses whether today is a scan day, then compares the current minute with the two enabled
    ''' time slots. Any missing setting is filled with a default and written back, so later calls
    ''' read the same value.
    ''' </summary>
    Private Sub RunApp()
        Try
            Dim fToScan As Boolean
            Dim CurrFreq As String = Util.GetRegValue(Config.Frequency)
            ' With no frequency stored, it writes Weekly ("-2") and scans today without a day
            ' check. From the next call on, "-2" leads to the per-day check.
            If CurrFreq = "" Then
                SetRegValue(Config.Frequency, Config.Weekly)
                fToScan = True
            ElseIf Util.String2Int(CurrFreq) = Config.Daily Then
                fToScan = True
            Else
                ' DayOfWeek numbers equal Config.Sunday to Config.Saturday, so this reads today's
                ' flag. A missing flag gives "", which String2Boolean turns into True, so an unset
                ' day is scanned.
                CurrFreq = Util.GetRegValue(DateTime.Today.DayOfWeek)
                fToScan = Util.String2Boolean(CurrFreq)
            End If

            If fToScan Then
                Dim strTmp As String
                Dim dtTime1, dtTime2 As DateTime
                Dim Time1Enabled, Time2Enabled As Boolean

                ' Inisialisasi Time_1
                strTmp = Util.GetRegValue(Config.Time1)
                If strTmp = "" Then
                    SetRegValue(Config.Time1, "10:00")
                    strTmp = "10:00"
                End If
                ' "10:00" becomes today's date at 10:00. Text that cannot be parsed becomes
                ' midnight.
                dtTime1 = Util.String2Date(strTmp)

                ' Inisialisasi Time_2
                strTmp = Util.GetRegValue(Config.Time2)
                If strTmp = "" Then
                    SetRegValue(Config.Time2, "13:15")
                    strTmp = "13:15"
                End If
                dtTime2 = Util.String2Date(strTmp)

                strTmp = Util.GetRegValue(Config.Time1Enabled)
                If strTmp = "" Then
                    ' The Boolean is stored as its text "True".
                    SetRegValue(Config.Time1Enabled, True)
                    strTmp = CStr(True)
                End If
                Time1Enabled = Util.String2Boolean(strTmp)

                strTmp = Util.GetRegValue(Config.Time2Enabled)
                If strTmp = "" Then
                    SetRegValue(Config.Time2Enabled, True)
                    strTmp = CStr(True)
                End If
                Time2Enabled = Util.String2Boolean(strTmp)

                ' The enabled flags are swapped with the times, so each flag stays with its own
                ' time.
                If dtTime1 > dtTime2 Then ' Swap jika jam time1 melebihi time2
                    ' For example, Time1 14:00 enabled and Time2 09:30 disabled become Time1 09:30
                    ' disabled and Time2 14:00 enabled.
                    Dim dtTmp As DateTime = dtTime1
                    dtTime1 = dtTime2
                    dtTime2 = dtTmp
                    Dim fTmp As Boolean = Time1Enabled
                    Time1Enabled = Time2Enabled
                    Time2Enabled = fTmp
                End If

                ' The clock is read once, so both slots are judged against the same minute.
                Dim strNow As String = DateTime.Now.ToString("HH:mm")
                ' When both slots are off, nothing is compared and fRunning keeps its last value.
                If Time1Enabled Or Time2Enabled Then
                    If Time1Enabled Then
                        ' At 10:00 with Time1 set to 10:00, the first call that minute scans. A
                        ' repeat call, such as OnStart followed by the first tick, finds fRunning
                        ' set and does not scan.
                        If strNow = dtTime1.ToString("HH:mm") Then
                            ' Time1 Matched
                            If TryBeginScan() Then
                                ocxEventLog.WriteEntry("ValdeNor client is ready to scan this computer.")
                                ScanMe()
                                ocxEventLog.WriteEntry("ValdeNor client finished to scan this computer.")
                            End If
                        ElseIf Not (Time2Enabled AndAlso strNow = dtTime2.ToString("HH:mm")) Then
                            fRunning = False
                        End If
                    End If

                    ' If both enabled slots hold the same time, the Time1 branch has already set
                    ' fRunning, so TryBeginScan here returns False and only one scan runs.
                    If Time2Enabled Then
                        If strNow = dtTime2.ToString("HH:mm") Then
                            ' Time2 Matched
                            If TryBeginScan() Then
                                ocxEventLog.WriteEntry("ValdeNor client is ready to scan this computer.")
                                ScanMe()
                                ocxEventLog.WriteEntry("ValdeNor client finished to scan this computer.")
                            End If
                        ElseIf Not (Time1Enabled AndAlso strNow = dtTime1.ToString("HH:mm")) Then
                            fRunning = False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Written through the service base class's own EventLog rather than ocxEventLog.
            Dim ErrMsg As String = "Error occur at RunApp() when scheduled application running."
            ErrMsg &= vbCrLf
            ErrMsg &= ex.Message & vbCrLf & ex.StackTrace
            EventLog.WriteEntry(ErrMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Always calls Agent.ScanNow with the init.config path, even when the file is missing; in that
    ''' case it only adds a log entry. Agent errors and exceptions are logged and not thrown, so
    ''' RunApp carries on and fRunning stays set for the rest of the minute.
    ''' </summary>
    Private Sub ScanMe()
        ocxEventLog.WriteEntry("ValdeNor Scanning Task started.")
        Try
            Dim strFilename As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "init.config")
            Dim agent As New Agent
            If Not File.Exists(strFilename) Then
                ocxEventLog.WriteEntry("ValdeNor Initial Configuration not found.")
            End If
            agent.ScanNow(strFilename)
            If agent.ErrorMessage <> "" Then
                ocxEventLog.WriteEntry(agent.ErrorMessage)
            End If
            ocxEventLog.WriteEntry("ValdeNor Scanning Task completed.")
        Catch Ex As Exception
            Dim ErrMsg As String = "ValdeNor Scanning Task Exception" & vbCrLf
            ErrMsg &= Ex.Message & vbCrLf
            ErrMsg &= Ex.StackTrace
            ocxEventLog.WriteEntry(ErrMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Simpan Konfigurasi aplikasi dalam bentuk Registry
    ''' </summary>
    Private Sub SetRegValue(ByVal ConfigOption As Config, ByVal Value As String)
        ' Creates the application key if needed and writes one value. Errors are not caught here:
        ' RunApp logs them and InitReg swallows them.
        Dim ikey As Microsoft.Win32.RegistryKey
        Dim skey As Microsoft.Win32.RegistryKey
        Dim ckey As Microsoft.Win32.RegistryKey
        ikey = Microsoft.Win32.Registry.LocalMachine
        skey = ikey.OpenSubKey("Software", True)
        ckey = skey.OpenSubKey(Util.AppName, True)
        If ckey Is Nothing Then
            ckey = skey.CreateSubKey(Util.AppName)
        End If
        ' CStr of an enum gives its number, so Config.Server writes the value named "101" and
        ' Config.Monday writes "1".
        ckey.SetValue(CStr(ConfigOption), Value)
        ckey.Close()
        skey.Close()
        ikey.Close()
    End Sub

    ''' <summary>
    ''' The first tick at or after second 1 of each minute triggers a check, so a late tick does
    ''' not skip a minute.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' For example, a tick at 10:00:00.5 is skipped because its second is 0. The tick at
        ' 10:00:01.5 runs RunApp and stores the minute, and the ticks up to 10:00:59.5 find it
        ' stored and skip. Because the date is part of the key, 10:00 on the next day counts as a
        ' new minute.
        Dim dtNow As DateTime = DateTime.Now
        Dim strMinute As String = dtNow.ToString("yyyyMMddHHmm")
        If dtNow.Second >= 1 AndAlso strMinute <> lastCheckedMinute Then
            lastCheckedMinute = strMinute
            RunApp()
        End If
    End Sub

End Class
