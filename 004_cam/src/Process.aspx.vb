Option Explicit

Imports System
Imports System.IO
Imports System.Data
Imports System.Drawing
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Configuration

''' <summary>
''' Processes a posted hardware and software scan of one computer and reconciles it with the stored
''' inventory. Page_Load reads the posted form into scalar fields and parallel arrays, copies them
''' into labels and grids, checks the client address against the allowed ranges, and then identifies
''' the computer by name, by serial number, or as a new machine subject to the license count. For a
''' known or newly saved computer it compares CPUs, disks, partitions, drives, software and network
''' cards with the database and writes inserts, updates and deletes through the helper. Detected
''' differences go into the scan log and, when the matching setting is on, become rows of an HTML
''' alert email. That email is closed and sent at the end only when a row was added and the alert
''' settings allow it.
''' </summary>
Public Class Process
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The posted PlatformID is tested against these values in SetControlValues to pick the table
    ''' that turns Major and Minor into an operating system name.
    ''' </summary>
    Private Enum Platform As Integer
        Win9x = 1
        WinNT = 2
    End Enum
    ''' <summary>
    ''' Declared as Byte so the posted MachineType text converts to it directly. A posted 0 is
    ''' turned into Workstation, and any value not listed here is also displayed as Workstation. The
    ''' numeric value is what gets stored as TypeID on insert.
    ''' </summary>
    Private Enum MachineTypeNumber As Byte
        Workstation = 1
        Server = 2
        DomainController = 3
    End Enum

    ''' <summary>
    ''' InitInputParams fills these from the posted form. SetControlValues copies most of them into
    ''' labels, and for those fields the label text, not the field, is what SaveComputer_GetSQL
    ''' stores and SaveScanLogItem4Computer compares.
    ''' </summary>
    Private Email As String
    ''' <summary>
    ''' Stays 0 until a stored computer is matched by name or serial number, or until SaveComputer
    ''' inserts a new row. Every component query filters on it, and GetComputerBySerialNo excludes
    ''' it from the serial search.
    ''' </summary>
    Private ComputerID As Integer
    Private ComputerName As String
    Private UserName As String
    Private IP As String
    Private Make As String
    Private Model As String
    Private Memory As String
    Private OS As String
    Private Version As String
    Private Build As String
    Private ServicePack As String
    Private Language As String

    Private SerialNo As String
    ''' <summary>
    ''' Keeps the Date default unless the posted BIOSDate passes IsDate. It is written to the
    ''' database only when BIOSVersion is non-blank.
    ''' </summary>
    Private BIOSDate As Date
    Private BIOSVersion As String
    ''' <summary>
    ''' A posted 0 is replaced by Workstation before the value is displayed or stored.
    ''' </summary>
    Private MachineType As MachineTypeNumber

    ''' <summary>
    ''' SetControlValues uses these posted version numbers to replace the posted OS text with a
    ''' product name. For example, PlatformID 2 with Major 5 and Minor 1 gives Windows XP.
    ''' </summary>
    Private Major As Integer
    Private Minor As Integer
    Private PlatformID As Integer
    ''' <summary>
    ''' Holds the posted suite text with Terminal Server removed. It is appended to the NT product
    ''' name.
    ''' </summary>
    Private ProductSuite As String

    '-- CPU --
    Private CPU() As String

    '-- NICs --
    Private NICName() As String
    ''' <summary>
    ''' Parallel to NICName. ProcessNIC fills each slot with the matched stored NICID, and
    ''' ProcessNIC_AddNIC fills it with the newly inserted ID.
    ''' </summary>
    Private NICID() As Integer
    ''' <summary>
    ''' Index i describes the same card as NICName(i). When MAC values are posted and the NIC table
    ''' has a MAC column, cards are matched by MAC instead of by name.
    ''' </summary>
    Private MAC() As String

    '-- Drives --
    Private Drive() As String
    ''' <summary>
    ''' Drive, DriveSpace, DriveType and FreeSpace are parallel: index i describes one volume in
    ''' every array. BuildDriveTable and ProcessDrives read all four at the same index.
    ''' </summary>
    Private DriveSpace() As String
    Private DriveType() As String
    Private FreeSpace() As String

    '-- Disks --
    Private DeviceID() As String
    ''' <summary>
    ''' DeviceID, DiskModel, DiskInterface and DiskSize hold one physical disk per index and are
    ''' always read together.
    ''' </summary>
    Private DiskModel() As String
    Private DiskInterface() As String
    Private DiskSize() As String

    '-- Partitions --
    Private PartitionDeviceID() As String
    ''' <summary>
    ''' The partition arrays are parallel. DiskDeviceID holds the owning disk's device ID, which
    ''' GetDiskID turns into the stored DiskID.
    ''' </summary>
    Private DiskDeviceID() As String
    Private FileSystem() As String
    Private PartitionSize() As String
    Private PartitionDrive() As String

    '-- Softwares --
    Private App() As String = {}
    ''' <summary>
    ''' App starts as an empty array, so a loop from 0 to -1 runs no iterations when no software was
    ''' posted. AppVersion is read at the same index as App.
    ''' </summary>
    Private AppVersion() As String
    ''' <summary>
    ''' Every entry is False after ReDim. ProcessSoftwares replaces an entry with the stored
    ''' Approved flag only when the title already exists in the Software table, and
    ''' BuildSoftwareTable shows yes only for True.
    ''' </summary>
    Private AppApproved() As Boolean
    ''' <summary>
    ''' Parallel to App and filled with each title's SoftwareID by ProcessSoftwares. The
    ''' removed-software pass looks stored links up here. Because it starts empty, a post with no
    ''' software makes every stored link count as removed.
    ''' </summary>
    Private AppID() As String = {}

    ''' <summary>
    ''' Created in Page_Load right after SetControlValues. All SQL and configuration reads in this
    ''' class go through it, so it must exist before ValidateClientIP and any lookup.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Created before anything else in Page_Load. Each entry is written by setting Category,
    ''' UserName and Details and then calling Append.
    ''' </summary>
    Private SysLog As SysLogWriter
    ''' <summary>
    ''' Created only after the computer has been accepted. The component comparison methods add old
    ''' and new value items to it, so they must run after it exists.
    ''' </summary>
    Private ScanLog As ScanLogWriter
    ''' <summary>
    ''' EmailMessageInit replaces this object. The comparison methods append table rows to it, and
    ''' EmailMessageComplete closes the markup.
    ''' </summary>
    Private EmailAgent As EmailAgent
    ''' <summary>
    ''' Set whenever an alert row is appended. The final send requires it, so a scan with no
    ''' reportable change sends no email.
    ''' </summary>
    Private HasEmailContent As Boolean
    ''' <summary>
    ''' True when an unknown name was matched to a stored computer by serial number. It makes the
    ''' UPDATE statement also write the new ComputerName.
    ''' </summary>
    Private ComputerNameChanged As Boolean

    ''' <summary>
    ''' Read once per request from the helper. When False, disk and partition reconciliation is
    ''' skipped.
    ''' </summary>
    Private fDiskExist As Boolean

    Protected WithEvents dlCPUs As System.Web.UI.WebControls.DataList
    Protected WithEvents lblIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblMemory As System.Web.UI.WebControls.Label
    Protected WithEvents lblBuild As System.Web.UI.WebControls.Label
    Protected WithEvents lblServicePack As System.Web.UI.WebControls.Label
    Protected WithEvents lblVersion As System.Web.UI.WebControls.Label
    Protected WithEvents lblOS As System.Web.UI.WebControls.Label
    Protected WithEvents lblModel As System.Web.UI.WebControls.Label
    Protected WithEvents lblMake As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents dgDrives As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgSoftware As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents lblLanguage As System.Web.UI.WebControls.Label
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblMachineType As System.Web.UI.WebControls.Label
    Protected WithEvents lblSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSDate As System.Web.UI.WebControls.Label

    Protected WithEvents lblBIOSVersion As System.Web.UI.WebControls.Label

    Protected WithEvents dlNIC As System.Web.UI.WebControls.DataList
    Protected WithEvents dgDisks As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgPartitions As System.Web.UI.WebControls.DataGrid

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Builds a one-column table with one row per posted processor string for the CPU list. On an
    ''' exception the message is written into the response and the function returns Nothing.
    ''' </summary>
    Private Function BuildCPUTable() As DataTable
        Dim dt As DataTable
        Dim row As DataRow
        Try
            dt = New DataTable
            dt.Columns.Add("Description", Type.GetType("System.String"))
            Dim i As Integer
            ' The loop covers the whole array, so a processor list of n items yields n rows.
            For i = LBound(CPU) To UBound(CPU)
                row = dt.NewRow()
                row(0) = CPU(i)
                dt.Rows.Add(row)
            Next
            Return dt
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Builds the disk grid source from the four parallel disk arrays. When DeviceID was not
    ''' posted, the result is a table with columns but no rows. The returned view sorts by DeviceID.
    ''' </summary>
    Private Function BuildDiskTable() As DataView
        Dim dt As DataTable
        Dim row As DataRow
        Try
            dt = New DataTable
            dt.Columns.Add("DeviceID", Type.GetType("System.String"))
            dt.Columns.Add("DiskModel", Type.GetType("System.String"))
            dt.Columns.Add("DiskInterface", Type.GetType("System.String"))
            dt.Columns.Add("DiskSize", Type.GetType("System.String"))

            If Not DeviceID Is Nothing Then
                Dim i As Integer
                ' DiskModel, DiskInterface and DiskSize are read at the same index as DeviceID. A
                ' shorter array raises here, the message is written to the response, and the
                ' function returns Nothing.
                For i = LBound(DeviceID) To UBound(DeviceID)
                    row = dt.NewRow()
                    row(0) = DeviceID(i)
                    row(1) = DiskModel(i)
                    row(2) = DiskInterface(i)
                    row(3) = DiskSize(i)
                    dt.Rows.Add(row)
                Next
            End If
            ' The sort compares strings, so Disk10 sorts before Disk2.
            dt.DefaultView.Sort = "DeviceID"
            Return dt.DefaultView
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Builds the drive grid source from the parallel volume arrays, sorted by drive name. When
    ''' Drive is Nothing, the result has columns and no rows.
    ''' </summary>
    Private Function BuildDriveTable() As DataView
        Dim dt As DataTable
        Dim row As DataRow
        Try
            dt = New DataTable
            dt.Columns.Add("Drive", Type.GetType("System.String"))
            dt.Columns.Add("DriveType", Type.GetType("System.String"))
            dt.Columns.Add("TotalSpace", Type.GetType("System.String"))
            dt.Columns.Add("FreeSpace", Type.GetType("System.String"))
            If Not Drive Is Nothing Then
                Dim i As Integer
                For i = LBound(Drive) To UBound(Drive)
                    row = dt.NewRow()
                    row(0) = Drive(i)
                    row(1) = DriveType(i)
                    ' The TotalSpace column is filled from DriveSpace, and FreeSpace goes into the
                    ' FreeSpace column.
                    row(2) = DriveSpace(i)
                    row(3) = FreeSpace(i)
                    dt.Rows.Add(row)
                Next
            End If
            dt.DefaultView.Sort = "Drive"
            Return dt.DefaultView
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Builds the NIC list with name and MAC columns. SetControlValues calls it only when NIC was
    ''' posted, because the loop reads NICName without a Nothing check.
    ''' </summary>
    Private Function BuildNICTable() As DataTable
        Dim dt As DataTable
        Dim row As DataRow
        Try
            dt = New DataTable
            dt.Columns.Add("NICName", Type.GetType("System.String"))
            dt.Columns.Add("MAC", Type.GetType("System.String"))
            Dim i As Integer
            For i = LBound(NICName) To UBound(NICName)
                row = dt.NewRow()
                row(0) = NICName(i)
                ' Without posted MAC values the MAC column stays DBNull. When MAC values are
                ' present, MAC(i) is read at the NIC's index.
                If Not MAC Is Nothing Then
                    row(1) = MAC(i)
                End If
                dt.Rows.Add(row)
            Next
            Return dt
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13) & Chr(10), "<br>"))
        End Try
    End Function
    ''' <summary>
    ''' Builds the partition grid source from the five parallel partition arrays, sorted as text by
    ''' partition device ID. When PartitionDeviceID was not posted, the table is empty.
    ''' </summary>
    Private Function BuildPartitionTable() As DataView
        Dim dt As DataTable
        Dim row As DataRow
        Try
            dt = New DataTable
            dt.Columns.Add("PartitionDeviceID", Type.GetType("System.String"))
            dt.Columns.Add("DiskDeviceID", Type.GetType("System.String"))
            dt.Columns.Add("FileSystem", Type.GetType("System.String"))
            dt.Columns.Add("PartitionDrive", Type.GetType("System.String"))
            dt.Columns.Add("PartitionSize", Type.GetType("System.String"))
            If Not PartitionDeviceID Is Nothing Then
                Dim i As Integer
                For i = LBound(PartitionDeviceID) To UBound(PartitionDeviceID)
                    row = dt.NewRow()
                    row(0) = PartitionDeviceID(i)
                    row(1) = DiskDeviceID(i)
                    row(2) = FileSystem(i)
                    row(3) = PartitionDrive(i)
                    row(4) = PartitionSize(i)
                    dt.Rows.Add(row)
                Next
            End If
            dt.DefaultView.Sort = "PartitionDeviceID"
            Return dt.DefaultView
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Builds the software grid source. Authorized is set to yes only where AppApproved is True and
    ''' is otherwise left DBNull. On the normal path this runs after ProcessSoftwares, so stored
    ''' approval flags are shown. On the rejected path every title still has its initial False.
    ''' </summary>
    Private Function BuildSoftwareTable() As DataView
        Dim dt As DataTable
        Dim row As DataRow
        Try
            dt = New DataTable
            dt.Columns.Add("Description", Type.GetType("System.String"))
            dt.Columns.Add("Version", Type.GetType("System.String"))
            dt.Columns.Add("Authorized", Type.GetType("System.String"))
            If Not App Is Nothing Then
                Dim i As Integer
                For i = LBound(App) To UBound(App)
                    row = dt.NewRow()
                    row(0) = App(i)
                    row(1) = AppVersion(i)
                    ' Leaving the cell empty instead of writing no is what
                    ' dgSoftware_ItemDataBound relies on to colour the row red.
                    If AppApproved(i) = True Then
                        row(2) = "yes"
                    End If
                    dt.Rows.Add(row)
                Next
            End If
            dt.DefaultView.Sort = "Description"
            Return dt.DefaultView
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the license validates. On failure it logs the needed and purchased counts
    ''' and returns False. On an exception it logs the message and falls through to the default
    ''' False. Used + 1 counts the computer being scanned, so Used 25 with Authorized 25 is logged
    ''' as 26 against 25.
    ''' </summary>
    Private Function CheckLicense() As Boolean
        ' Details is prefilled with the abort prefix, so each failure path only appends its reason
        ' before calling Append.
        SysLog.Category = SysLogCategory.Scan
        SysLog.UserName() = "System"
        SysLog.Details = "Computer scan data processing aborted. "
        Try
            Dim objLicense As License
            objLicense = New License()
            If objLicense.Validate() = False Then
                SysLog.Details &= "计算机数量 (" & objLicense.Used + 1 & ") 超过已购买用戶证 (" & objLicense.Authorized & ") 数量。"
                SysLog.Append()
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            SysLog.Details &= ex.Message
            SysLog.Append()
        End Try
    End Function
    ''' <summary>
    ''' Header and footer items have ItemIndex -1 and are skipped. A data row is coloured red when
    ''' its third cell does not read yes, ignoring case. That includes an empty cell, which is the
    ''' case for software not marked approved.
    ''' </summary>
    Private Sub dgSoftware_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSoftware.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            If e.Item.Cells(2).Text.ToLower() <> "yes" Then
                e.Item.ForeColor = Color.Red
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when this computer is already linked to the given software. An exception is
    ''' written to the response and leaves the default False. Used only to avoid linking the OS
    ''' entry twice.
    ''' </summary>
    Private Function ComputerSoftwareExist(ByVal SoftwareID As Integer) As Boolean
        Try
            Dim SQL As String

            SQL = "SELECT * FROM ComputerSoftware WHERE "
            SQL &= "(ComputerID = " & ComputerID & ") AND "
            SQL &= "(SoftwareID = " & SoftwareID & ")"
            Dim dt As DataTable = objHelp.GetDataSet(SQL).Tables(0)
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Closes the table, body and document opened by EmailMessageInit. It must run after the last
    ''' alert row and before Send.
    ''' </summary>
    Private Sub EmailMessageComplete()
        Dim CrLf As String = Chr(13) & Chr(10)
        Me.EmailAgent.AddText("</table>")
        Me.EmailAgent.AddText("</body>" & CrLf)
        Me.EmailAgent.AddText("</html>" & CrLf)
    End Sub
    ''' <summary>
    ''' Replaces EmailAgent with a fresh instance and writes the HTML head, inline styles, an intro
    ''' line naming the computer, and a three-column header row for item, old value and new value.
    ''' Alert rows added later must supply the same three cells. It reads lblComputerName, so
    ''' SetControlValues must have run first.
    ''' </summary>
    Private Sub EmailMessageInit()
        Dim CrLf As String = Chr(13) & Chr(10)

        Me.EmailAgent = New EmailAgent

        Me.EmailAgent.AddText("<html>" & CrLf)
        Me.EmailAgent.AddText("<head>" & CrLf)
        Me.EmailAgent.AddText("<style>" & CrLf)
        Me.EmailAgent.AddText("BODY {" & CrLf)
        Me.EmailAgent.AddText("FONT-FAMILY: Verdana, Helvetica, sans-serif;" & CrLf)
        Me.EmailAgent.AddText("FONT-SIZE: 9pt;" & CrLf)
        Me.EmailAgent.AddText("}" & CrLf)
        Me.EmailAgent.AddText("TD {" & CrLf)
        Me.EmailAgent.AddText("font-size:" & vbTab & "9pt;" & CrLf)
        Me.EmailAgent.AddText("font-family: verdana, Arial, Helvetica, sans-serif;" & CrLf)
        Me.EmailAgent.AddText("}" & CrLf)
        Me.EmailAgent.AddText(".header {" & CrLf)
        Me.EmailAgent.AddText("font-weight: bold;" & CrLf)
        Me.EmailAgent.AddText("color: white;" & CrLf)
        Me.EmailAgent.AddText("}" & CrLf)
        Me.EmailAgent.AddText("</style>" & CrLf)
        Me.EmailAgent.AddText("</head>" & CrLf)
        Me.EmailAgent.AddText("<body>" & CrLf)
        ' The computer name comes from the request, so it is HTML-encoded, as are the values
        ' placed in alert rows.
        Me.EmailAgent.AddText("<p>计算机扫瞄於 """ & Server.HtmlEncode(lblComputerName.Text) & """ 完成並找到以下改变</p>" & CrLf)
        Me.EmailAgent.AddText("<table cellspacing='0' cellpadding='3' bordercolor='Gainsboro' border='1' style='width:100%;border-collapse:collapse'>" & CrLf)
        Me.EmailAgent.AddText("<tr class='Header' bgcolor='indianred'>" & CrLf)
        Me.EmailAgent.AddText("<td>明細</td>" & CrLf)
        Me.EmailAgent.AddText("<td>旧资料值</td>" & CrLf)
        Me.EmailAgent.AddText("<td>新资料值</td>" & CrLf)
        Me.EmailAgent.AddText("</tr>" & CrLf)
    End Sub
    ''' <summary>
    ''' Looks the computer up by its trimmed name, with single quotes doubled for the SQL literal.
    ''' Returns the first matching row. With no match, or when the query throws, the function ends
    ''' without a Return and yields Nothing.
    ''' </summary>
    Private Function GetComputer() As DataRow
        Try
            Dim SQL As String
            Dim ds As DataSet

            SQL = "SELECT * FROM Computers "
            SQL &= "WHERE ComputerName = '" & ComputerName.Trim.Replace("'", "''") & "'"
            ds = objHelp.GetDataSet(SQL)
            If ds.Tables(0).Rows.Count > 0 Then
                Return (ds.Tables(0).Rows(0))
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Finds another stored computer with the same trimmed serial number, excluding ComputerID.
    ''' While ComputerID is still 0, any stored computer with that serial matches.
    ''' </summary>
    Private Function GetComputerBySerialNo() As DataRow
        ' A blank serial returns Nothing before any query runs, so blank serials never produce a
        ' conflict or a rename.
        If SerialNo.Trim = "" Then
            GetComputerBySerialNo = Nothing
            Exit Function
        End If
        Try
            Dim SQL As String
            Dim ds As DataSet

            SQL = "SELECT * FROM Computers WHERE SerialNo = '" & SerialNo.Trim.Replace("'", "''") & "' AND ComputerID <> " & ComputerID
            ds = objHelp.GetDataSet(SQL)
            If ds.Tables(0).Rows.Count > 0 Then
                Return (ds.Tables(0).Rows(0))
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Maps a disk device ID to the stored DiskID for this computer. Returns 0 when nothing matches
    ''' or on an exception, so partitions must be handled after ProcessDisks has inserted any new
    ''' disks.
    ''' </summary>
    Private Function GetDiskID(ByVal DeviceID As String) As Integer
        Dim SQL As String

        Try
            SQL = "SELECT DiskID FROM Disks WHERE "
            SQL &= "DeviceID = '" & DeviceID.Trim.Replace("'", "''") & "' AND "
            SQL &= "ComputerID = " & ComputerID
            Dim dr As DataRowCollection = objHelp.GetDataSet(SQL).Tables(0).Rows
            If dr.Count > 0 Then
                Return dr(0).Item(0)
            End If
            dr = Nothing
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Tests each space-separated address in UserHostAddress against the stored site ranges and
    ''' returns the value iFlag holds once Compare reports a match. When nothing matches, or when an
    ''' address does not split into four byte-sized octets (for example an IPv6 address such as
    ''' ::1), the function returns the default 0. SaveComputer_GetSQL treats 0 as no site.
    ''' </summary>
    Private Function GetSiteID() As Integer
        Try
            Dim objIPComparer As New IPComparer
            Dim dsSiteIP As DataSet
            Dim i As Integer
            Dim iFlag As Integer = -1
            Dim UserIP() As String
            Dim oNetAddress As NetAddress
            ' Sized for four octets, but each Split result replaces the array, so its length
            ' follows the address text.
            Dim ClientIP(3) As String
            dsSiteIP = GetSiteIPRs() '-- Get site IP address from database
            For Each thisIP As String In Request.UserHostAddress.Split(" ")
                ClientIP = thisIP.Split(".")
                oNetAddress = New NetAddress()
                oNetAddress.Octet1 = CByte(ClientIP(0))
                oNetAddress.Octet2 = CByte(ClientIP(1))
                oNetAddress.Octet3 = CByte(ClientIP(2))
                oNetAddress.Octet4 = CByte(ClientIP(3))
                '-- Check if ip address exist in sites table
                If objIPComparer.Compare(oNetAddress, dsSiteIP, iFlag) = True Then
                    Return iFlag
                End If
            Next
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Returns every site range ordered by its four octet columns, in the shape IPComparer.Compare
    ''' receives.
    ''' </summary>
    Private Function GetSiteIPRs() As DataSet
        Try
            Dim SQL As String = "SELECT * FROM SiteIPRanges ORDER BY IP1, IP2, IP3, IP4"
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Looks up a catalog entry by trimmed description using an N-prefixed literal, so non-ASCII
    ''' titles keep their characters. Returns SoftwareID and Approved of the first match, or
    ''' Nothing.
    ''' </summary>
    Private Function GetSoftware(ByVal Description As String) As DataRow
        Try
            Dim SQL As String
            Dim ds As DataSet

            SQL = "SELECT SoftwareID, Approved FROM Software "
            SQL &= "WHERE Description = N'" & Description.Trim.Replace("'", "''") & "'"
            ds = objHelp.GetDataSet(SQL)
            If ds.Tables(0).Rows.Count > 0 Then
                Return (ds.Tables(0).Rows(0))
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function

    ''' <summary>
    ''' Copies the posted scan fields into the class fields. A multi-valued field arrives as one
    ''' delimited string and is split into an array: the space-comma separator is tried first, then
    ''' a plain comma, and otherwise the value becomes a one-element array. For example, Processor
    ''' 'CPU A ,CPU B' gives {'CPU A','CPU B'}, while 'CPU A,CPU B' is split on the comma alone.
    ''' </summary>
    Private Sub InitInputParams()
        ' Any posted CloseFlag unchecks chkClose, whatever its value.
        If Not Request.Form("CloseFlag") Is Nothing Then
            chkClose.Checked = False
        End If

        Email = Request.Form("Email")

        ComputerName = Request.Form("ComputerName")
        UserName = Request.Form("UserName")
        IP = Request.Form("IP")
        Make = Request.Form("Make")
        Model = Request.Form("Model")
        SerialNo = Request.Form("SerialNo")
        Memory = Request.Form("Memory")
        OS = Request.Form("OS")
        Version = Request.Form("Version")
        Build = Request.Form("Build")
        ServicePack = Request.Form("ServicePack")
        Major = Request.Form("Major")
        Minor = Request.Form("Minor")
        PlatformID = Request.Form("PlatformID")
        ' Removing Terminal Server leaves only the other suite words. For example, 'Enterprise
        ' Terminal Server' becomes 'Enterprise', which is later appended to the NT product name.
        ProductSuite = Request.Form("ProductSuite").Replace("Terminal Server", "").Trim()
        Language = Request.Form("Language")
        BIOSVersion = Request.Form("BIOSVersion")
        MachineType = Request.Form("MachineType")
        ' A posted 0 would match no enum member, so it is stored as Workstation before display and
        ' saving.
        If MachineType = CType(0, MachineTypeNumber) Then
            MachineType = MachineTypeNumber.Workstation
        End If
        ' BIOSDate is assigned only when the text parses as a date, so malformed input keeps the
        ' Date default instead of raising a conversion error.
        If IsDate(Request.Form("BIOSDate")) Then
            BIOSDate = Request.Form("BIOSDate")
        End If

        ' NICID is sized to match NICName in each branch, so ProcessNIC can record one stored ID
        ' per posted card.
        If Not Request.Form("NIC") Is Nothing Then
            If Request.Form("NIC").IndexOf(" ,") >= 0 Then
                NICName = Split(Request.Form("NIC"), " ,")
                ReDim NICID(NICName.GetUpperBound(0))
            ElseIf Request.Form("NIC").IndexOf(",") >= 0 Then
                NICName = Request.Form("NIC").Split(",")
                ReDim NICID(NICName.GetUpperBound(0))
            Else
                ReDim NICID(0)
                ReDim NICName(0)
                NICName(0) = Request.Form("NIC")
            End If
        End If
        ' MAC uses the same separator rules as NIC, and ProcessNIC reads MAC(i) for card i. It
        ' stays Nothing when no MAC field was posted.
        If Not Request.Form("MAC") Is Nothing Then
            If Request.Form("MAC").IndexOf(" ,") >= 0 Then
                MAC = Split(Request.Form("MAC"), " ,")
            ElseIf Request.Form("MAC").IndexOf(",") >= 0 Then
                MAC = Request.Form("MAC").Split(",")
            Else
                ReDim MAC(0)
                MAC(0) = Request.Form("MAC")
            End If
        End If
        ' Processor is read without a Nothing check. A post without it raises here, and
        ' Page_Load's handler reports the exception.
        If Request.Form("Processor").IndexOf(" ,") >= 0 Then
            CPU = Split(Request.Form("Processor"), " ,")
        ElseIf Request.Form("Processor").IndexOf(",") >= 0 Then
            CPU = Request.Form("Processor").Split(",")
        Else
            ReDim CPU(0)
            CPU(0) = Request.Form("Processor")
        End If

        ' The four disk fields are split together on commas. Later disk code reads all four arrays
        ' at the same index.
        If Not Request.Form("DeviceID") Is Nothing Then
            If InStr(Request.Form("DeviceID"), ",") >= 0 Then
                DeviceID = Request.Form("DeviceID").Split(",")
                DiskModel = Request.Form("DiskModel").Split(",")
                DiskInterface = Request.Form("Interface").Split(",")
                DiskSize = Request.Form("DiskSize").Split(",")
            Else
                ReDim DeviceID(0)
                ReDim DiskModel(0)
                ReDim DiskInterface(0)
                ReDim DiskSize(0)
                DeviceID(0) = Request.Form("DeviceID")
                DiskModel(0) = Request.Form("DiskModel")
                DiskInterface(0) = Request.Form("Interface")
                DiskSize(0) = Request.Form("DiskSize")
            End If
        End If

        ' The five partition fields are split together, and ProcessPartitions reads them at the
        ' same index.
        If Not Request.Form("PartitionDeviceID") Is Nothing Then
            If InStr(Request.Form("PartitionDeviceID"), ",") >= 0 Then
                PartitionDeviceID = Request.Form("PartitionDeviceID").Split(",")
                DiskDeviceID = Request.Form("DiskDeviceID").Split(",")
                FileSystem = Request.Form("FileSystem").Split(",")
                PartitionSize = Request.Form("PartitionSize").Split(",")
                PartitionDrive = Request.Form("PartitionDrive").Split(",")
            Else
                ReDim PartitionDeviceID(0)
                ReDim DiskDeviceID(0)
                ReDim FileSystem(0)
                ReDim PartitionSize(0)
                ReDim PartitionDrive(0)
                PartitionDeviceID(0) = Request.Form("PartitionDeviceID")
                DiskDeviceID(0) = Request.Form("DiskDeviceID")
                FileSystem(0) = Request.Form("FileSystem")
                PartitionSize(0) = Request.Form("PartitionSize")
                PartitionDrive(0) = Request.Form("PartitionDrive")
            End If
        End If

        ' Drive and DriveType are split on a plain comma, while DriveSpace and the free-space
        ' field use the space-comma separator.
        If InStr(Request.Form("Drive"), ",") >= 0 Then
            Drive = Request.Form("Drive").Split(",")
            DriveSpace = Split(Request.Form("DriveSpace"), " ,")
            DriveType = Request.Form("DriveType").Split(",")
            FreeSpace = Split(Request.Form("EmptySpace"), " ,")
        Else
            ReDim Drive(0)
            ReDim DriveSpace(0)
            ReDim DriveType(0)
            ReDim FreeSpace(0)
            Drive(0) = Request.Form("Drive")
            DriveSpace(0) = Request.Form("DriveSpace")
            DriveType(0) = Request.Form("DriveType")
            FreeSpace(0) = Request.Form("FreeSpace")
        End If

        ' The software list is split only on the space-comma separator. A single non-empty title
        ' becomes a one-element array, and an empty field leaves App and AppID as their initial
        ' empty arrays.
        If InStr(Request.Form("App"), " ,") > 0 Then
            App = Split(Request.Form("App"), " ,")
            AppVersion = Split(Request.Form("AppVersion"), " ,")
            ' AppID and AppApproved are sized to App. Every flag starts False until
            ' ProcessSoftwares reads the catalog.
            ReDim AppID(App.GetUpperBound(0))
            ReDim AppApproved(UBound(App))
        Else
            If Not Request.Form("App") = "" Then
                ReDim App(0)
                ReDim AppVersion(0)
                ReDim AppApproved(0)
                ReDim AppID(0)
                App(0) = Request.Form("App")
                AppVersion(0) = Request.Form("AppVersion")
                AppApproved(0) = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs the whole scan in order: parse and display the input, verify the client address,
    ''' identify the computer, save it, reconcile each component, then finish and send the alert
    ''' email. An exception anywhere is caught at the end.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim StartTime As Date = Date.Now()

            SysLog = New SysLogWriter()

            ' SetControlValues must follow InitInputParams because it copies the parsed fields
            ' into labels, and later steps save and compare the label text.
            InitInputParams()
            SetControlValues()

            objHelp = New Helper()

            ' DiskExist is asked once per request, and the answer decides below whether disks and
            ' partitions are processed.
            fDiskExist = objHelp.DiskExist()

            '-- Initialize Email Notification
            EmailMessageInit()

            '-- Validate clien ip address
            If ValidateClientIP() = True Then
                ' An accepted submission is logged first, and processing then continues with
                ' identification.
                SaveSysLog(False)
            Else
                ' A rejected submission is logged with the caller's address, and only the posted
                ' software is displayed. Nothing is written to the inventory tables.
                SaveSysLog(True)
                dgSoftware.DataSource = BuildSoftwareTable()
                dgSoftware.DataBind()
                Exit Sub
            End If

            '-- Log Scan Result
            Dim CC As String
            Dim MailTo As String
            Dim dr As DataRow
            ' When the name is known, the computer's ID and alert recipients are taken from the
            ' row, and the only further check is whether its serial also belongs to another
            ' computer.
            dr = GetComputer()
            If Not dr Is Nothing Then
                ComputerID = dr("ComputerID")

                ' MailTo and CC stay Nothing when the stored columns are null, and they are passed
                ' to EmailAgent unchanged.
                If dr.IsNull("MailTo") = False Then
                    MailTo = dr("MailTo")
                End If

                If dr.IsNull("Cc") = False Then
                    CC = dr("Cc")
                End If

                '-- Check if serial no conflict
                Dim dr2 As DataRow
                ' ComputerID is already set here, so this finds a different computer with the same
                ' serial. The conflict is logged and optionally alerted, but processing continues.
                dr2 = GetComputerBySerialNo()
                If Not dr2 Is Nothing Then
                    SysLog.Category = SysLogCategory.Scan
                    SysLog.UserName() = "System"
                    SysLog.Details = "序号沖突" & vbCrLf
                    SysLog.Details &= "扫瞄计算机 '" & ComputerName & "' 发现序号 '" & SerialNo & "' "
                    SysLog.Details &= "与另一计算机 '" & dr2("ComputerName") & "' 序号相同。"
                    SysLog.Append()
                    ' An unset value means the alert is off. Otherwise the setting must be text
                    ' that Convert.ToBoolean accepts, such as True or False.
                    If objHelp.GetDefaultValue(Config.SendEmailAlertIfSerialNumberConflict) <> "" Then
                        If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSerialNumberConflict)) = True Then
                            EmailAgent.AddText("<tr>" & vbCrLf)
                            EmailAgent.AddText("<td>序号沖突</td>" & vbCrLf)
                            EmailAgent.AddText("<td>&nbsp;</td>" & vbCrLf)
                            EmailAgent.AddText("<td>" & "计算机序号 '" & Server.HtmlEncode(SerialNo) & "' 与另一计算机 '" & Server.HtmlEncode(Convert.ToString(dr2("ComputerName"))) & "' 序号相同</td>" & vbCrLf)
                            EmailAgent.AddText("</tr>" & vbCrLf)
                            HasEmailContent = True
                        End If
                    End If
                End If
            Else
                '-- Validate License
                If CheckLicense() = True Then
                    '-- Check if computer name changed
                    If Convert.ToBoolean(objHelp.GetDefaultValue(Config.FindComputerNameBySerialNo)) Then
                        ' The name is unknown but the setting allows matching by serial number. A
                        ' stored computer with the same serial is adopted as this machine, its ID
                        ' is reused, and ComputerNameChanged makes the UPDATE rename it.
                        Dim dr2 As DataRow
                        dr2 = GetComputerBySerialNo()
                        If Not dr2 Is Nothing Then
                            ' dr stays Nothing on this path, so SaveScanLogItem4Computer logs the
                            ' renamed computer's properties as if they were new.
                            ComputerID = dr2("ComputerID")
                            ComputerNameChanged = True

                            If dr2.IsNull("MailTo") = False Then
                                MailTo = dr2("MailTo")
                            End If

                            If dr2.IsNull("Cc") = False Then
                                CC = dr2("Cc")
                            End If

                            SysLog.Category = SysLogCategory.Scan
                            SysLog.UserName() = "系统"
                            SysLog.Details = "计算机名称变更 " & "(序号 " & SerialNo & ") "
                            SysLog.Details &= "由 '" & dr2("ComputerName") & "' "
                            SysLog.Details &= "变更为 '" & ComputerName & "'."
                            SysLog.Append()
                        End If
                    End If
                Else
                    ' The license count is exceeded, so the computer is logged as found but not
                    ' stored. The method returns after these entries, before the scan log, the
                    ' database writes and the final send.
                    SysLog.Category = SysLogCategory.Scan
                    SysLog.UserName() = "系统"
                    SysLog.Details = "发现新计算机 '" & ComputerName & "' 序号 '" & SerialNo & "'"
                    SysLog.Append()

                    If objHelp.GetDefaultValue(Config.SendEmailAlertIfNewComputerFound) <> "" Then
                        If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfNewComputerFound)) = True Then
                            EmailAgent.AddText("<tr>" & vbCrLf)
                            EmailAgent.AddText("<td>发现新计算机</td>" & vbCrLf)
                            EmailAgent.AddText("<td>&nbsp;</td>" & vbCrLf)
                            EmailAgent.AddText("<td>" & Server.HtmlEncode(ComputerName) & "</td>" & vbCrLf)
                            EmailAgent.AddText("</tr>" & vbCrLf)
                            HasEmailContent = True
                        End If
                    End If

                    Dim dr2 As DataRow
                    ' ComputerID is still 0 here, so any stored computer with the same non-blank
                    ' serial is reported as a conflict.
                    dr2 = GetComputerBySerialNo()
                    If Not dr2 Is Nothing Then
                        SysLog.Category = SysLogCategory.Scan
                        SysLog.UserName() = "System"
                        SysLog.Details = "序号沖突" & vbCrLf
                        SysLog.Details &= "扫瞄计算机 '" & ComputerName & "' 发现序号 '" & SerialNo & "' "
                        SysLog.Details &= "与另一计算机 '" & dr2("ComputerName") & "' 序号相同。"
                        SysLog.Append()

                        If objHelp.GetDefaultValue(Config.SendEmailAlertIfSerialNumberConflict) <> "" Then
                            If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSerialNumberConflict)) = True Then
                                EmailAgent.AddText("<tr>" & vbCrLf)
                                EmailAgent.AddText("<td>序号沖突</td>" & vbCrLf)
                                EmailAgent.AddText("<td>&nbsp;</td>" & vbCrLf)
                                EmailAgent.AddText("<td>" & "计算机序号 '" & Server.HtmlEncode(SerialNo) & "' 与另一计算机 '" & Server.HtmlEncode(Convert.ToString(dr2("ComputerName"))) & "' 序号相同</td>" & vbCrLf)
                                EmailAgent.AddText("</tr>" & vbCrLf)
                                HasEmailContent = True
                            End If
                        End If
                    End If
                    Exit Sub
                End If
            End If

            ' The scan log entry is created only for accepted computers. The comparison methods
            ' add their items to this writer.
            ScanLog = New ScanLogWriter()
            ScanLog.ComputerName = lblComputerName.Text
            ScanLog.Status = "Computer Scan"
            ScanLog.UserName = "系统"
            ScanLog.Append()

            ' Change detection compares the row read before saving with the new label values, so
            ' it must run before SaveComputer overwrites that row. For a new or renamed computer
            ' dr is Nothing, and every property is logged as new.
            SaveScanLogItem4Computer(dr)
            ' SaveComputer sets ComputerID for a new computer only if the INSERT succeeds. A
            ' failed save leaves it at 0, and all component processing below is skipped.
            SaveComputer()

            If ComputerID > 0 Then
                '-- Process CPUs
                ProcessCPUs()

                '-- Process Disks
                If fDiskExist Then
                    ' Disks are processed before partitions because a new partition looks up the
                    ' DiskID of a disk that may only be inserted in this pass.
                    ProcessDisks()

                    '-- Process Partitions
                    ProcessPartitions()
                End If

                '-- Process Drives
                ProcessDrives()

                '-- Process Softwares
                ProcessSoftwares()

                '-- Process Network Interface Card
                If Not NICName Is Nothing Then
                    ' NIC reconciliation is skipped when no NIC field was posted, so stored cards
                    ' are then left untouched.
                    ProcessNIC()
                End If
            End If

            ' Bound after ProcessSoftwares, so the Authorized column reflects the stored approval
            ' flags.
            dgSoftware.DataSource = BuildSoftwareTable()
            dgSoftware.DataBind()

            ' The markup is closed even when no row was added, and sending is decided afterwards.
            EmailMessageComplete()

            EmailAgent.Subject = "计算机系统配置变更警报 - " & lblComputerName.Text
            EmailAgent.MailTo = MailTo
            EmailAgent.Cc = CC

            ' Sending needs both the global alert switch and the after-scan switch, plus at least
            ' one row. Each kind of alert also had its own switch checked when its row was added.
            If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlert)) = True Then
                If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertAfterComputerScan)) = True AndAlso HasEmailContent = True Then
                    EmailAgent.Send()
                End If
            End If
        Catch ex As Exception
            ' An unhandled exception in the flow is logged in the Error category with its message
            ' and stack trace, and is also written into the response.
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName() = "系统"
            SysLog.Details = "扫瞄计算机後发送电邮警报失败" & vbCrLf & vbCrLf
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13) & Chr(10), "<br>"))
        End Try
    End Sub
    ''' <summary>
    ''' Compares the posted CPUs with the stored ones as a summary of the first description and the
    ''' count. For example, two posted entries of CPU A give 'CPU A x 2'. When the count or the
    ''' first description differs, ignoring case, the change is logged and optionally alerted, all
    ''' stored CPUs for the computer are deleted, and one row per posted entry is inserted.
    ''' Otherwise the table is left as it is.
    ''' </summary>
    Private Sub ProcessCPUs()
        Dim ds As DataSet
        Dim CrLf As String = Chr(13) & Chr(10)

        Dim SendNoti As Boolean = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCpuChanged))

        ds = ProcessCPUs_GetCPUs()

        Dim newCPU As String
        newCPU = CPU(0) & " x " & CPU.Length

        Dim oldCPU As String = ""
        ' With no stored rows oldCPU stays empty. The posted list always has at least one entry
        ' from the split, so the counts differ and every posted CPU is inserted.
        If ds.Tables(0).Rows.Count > 0 Then
            With ds.Tables(0).Rows
                oldCPU = .Item(0)("Description") & " x " & .Count
            End With
        End If

        ' Equal counts with a non-empty posted list guarantee that Rows(0) exists, so the
        ' description check can index it. Only the first stored and first posted descriptions are
        ' compared.
        Dim fRemoveAndAddAllCpu As Boolean = ds.Tables(0).Rows.Count <> CPU.Length
        If fRemoveAndAddAllCpu = False Then
            fRemoveAndAddAllCpu = Not Convert.ToString(ds.Tables(0).Rows(0)("Description")).ToLower().Equals(CPU(0).ToLower())
        End If


        If fRemoveAndAddAllCpu Then
            '**********************
            ScanLog.AddItem("CPU changed", oldCPU, newCPU)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>处理器变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(oldCPU) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(newCPU) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************

            If ProcessCPUs_DeleteCPUs() Then
                Dim i As Integer
                ' Reinsertion only happens inside the branch where the delete reported success, so
                ' a failed delete leaves the old rows instead of adding duplicates beside them.
                For i = CPU.GetLowerBound(0) To CPU.GetUpperBound(0)
                    ProcessCPUs_SaveCPUs(CPU(i))
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the helper's success flag for the delete. An exception is written out and leaves the
    ''' default False.
    ''' </summary>
    Private Function ProcessCPUs_DeleteCPUs() As Boolean
        Try
            Dim SQL As String
            SQL = "DELETE FROM CPUs WHERE ComputerID = " & ComputerID
            Return (objHelp.Execute(SQL))
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Reads every stored CPU row for this computer. ProcessCPUs uses only the row count and the
    ''' first row's Description.
    ''' </summary>
    Private Function ProcessCPUs_GetCPUs() As DataSet
        Try
            Dim SQL As String
            SQL = "SELECT * FROM CPUs WHERE ComputerID = " & ComputerID
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Inserts one CPU row with a key from the helper and the trimmed, quote-escaped description.
    ''' The parameter name shadows the CPU array field inside this method.
    ''' </summary>
    Private Sub ProcessCPUs_SaveCPUs(ByVal CPU As String)
        Dim ID As Integer
        Dim SQL As String
        Try
            ID = CType(objHelp.GetNextID("CPUs", "CPUID", 1, 1), Integer)
            SQL = "INSERT INTO CPUs (CPUID, ComputerID, Description) "
            SQL &= "VALUES (" & ID & ", " & ComputerID & ", N'" & CPU.Trim.Replace("'", "''") & "')"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Reconciles posted disks with stored ones by DeviceID, ignoring case. A matched disk is
    ''' updated, logged and optionally alerted only when its model or interface differs (trimmed,
    ''' ignoring case) or its stored Capacity differs from the posted size. An unmatched posted disk
    ''' is inserted, and a stored disk missing from the post is deleted. When no DeviceID was
    ''' posted, nothing happens and stored disks are kept.
    ''' </summary>
    Private Sub ProcessDisks()
        Dim dr As DataRow
        Dim ds As DataSet
        Dim blnFound As Boolean
        Dim i As Integer

        Dim newDisk As String
        Dim oldDisk As String
        Dim CrLf As String = Chr(13) & Chr(10)

        Dim SendNoti As Boolean = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfDiskChanged))

        ds = ProcessDisks_GetDisks()
        If Not DeviceID Is Nothing Then
            For i = DeviceID.GetLowerBound(0) To DeviceID.GetUpperBound(0)
                blnFound = False
                ' Scans the stored rows linearly for each posted disk and stops at the first row
                ' with the same device ID.
                For Each dr In ds.Tables(0).Rows
                    If Convert.ToString(dr("DeviceID")).ToUpper = DeviceID(i).ToUpper Then
                        ' Capacity is compared as it stands, without trimming or case folding,
                        ' unlike model and interface.
                        If Convert.ToString(dr("Model")).Trim.ToLower.Equals(DiskModel(i).Trim.ToLower) = False Or Convert.ToString(dr("Interface")).Trim.ToLower.Equals(DiskInterface(i).Trim.ToLower) = False Or dr("Capacity") <> DiskSize(i) Then
                            oldDisk = dr("DeviceID") & vbCrLf & dr("Model") & vbCrLf
                            oldDisk &= dr("Interface") & vbCrLf & dr("Capacity")

                            newDisk = DeviceID(i) & vbCrLf & DiskModel(i) & vbCrLf
                            newDisk &= DiskInterface(i) & vbCrLf & DiskSize(i)
                            '**********************
                            ScanLog.AddItem("Disk changed", oldDisk, newDisk)

                            If SendNoti Then
                                EmailAgent.AddText("<tr>" & CrLf)
                                EmailAgent.AddText("<td>Disk changed</td>")
                                EmailAgent.AddText("<td>" & Server.HtmlEncode(oldDisk) & "</td>" & CrLf)
                                EmailAgent.AddText("<td>" & Server.HtmlEncode(newDisk) & "</td>" & CrLf)
                                EmailAgent.AddText("</tr>" & CrLf)
                                HasEmailContent = True
                            End If
                            '**********************

                            ProcessDisks_UpdDisk(i)
                        End If
                        ' Set for any match, changed or not, so an unchanged disk is neither added
                        ' nor updated.
                        blnFound = True
                        Exit For
                    End If
                Next
                If blnFound = False Then

                    oldDisk = ""
                    newDisk = DeviceID(i) & vbCrLf & DiskModel(i) & vbCrLf
                    newDisk &= DiskInterface(i) & vbCrLf & DiskSize(i)

                    '**********************
                    ScanLog.AddItem("Disk added", oldDisk, newDisk)

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>New Disk</td>")
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(newDisk) & "</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************

                    ProcessDisks_AddDisk(i)
                End If
            Next

            '-- Check for removed disks
            For Each dr In ds.Tables(0).Rows
                ' This pass runs over the rows read before this call's inserts, so disks just
                ' added are not among them and cannot be deleted.
                blnFound = False
                For i = DeviceID.GetLowerBound(0) To DeviceID.GetUpperBound(0)
                    If Convert.ToString(dr("DeviceID")).ToUpper = DeviceID(i).ToUpper Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If blnFound = False Then
                    oldDisk = dr("DeviceID") & vbCrLf & dr("Model") & vbCrLf
                    oldDisk &= dr("Interface") & vbCrLf & dr("Capacity")

                    newDisk = ""
                    '**********************
                    ScanLog.AddItem("Disk removed", oldDisk, newDisk)

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>Disk removed</td>")
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(oldDisk) & "</td>" & CrLf)
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************

                    ProcessDisks_DeleteDisk(dr("DiskID"))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Inserts posted disk Index with a key from GetNextID. Device ID, model and interface are
    ''' trimmed and quote-escaped, while the size is only quote-escaped.
    ''' </summary>
    Private Sub ProcessDisks_AddDisk(ByVal Index As Integer)
        Try
            Dim ID As Integer
            Dim SQL As String

            ID = CType(objHelp.GetNextID("Disks", "DiskID", 1, 1), Integer)
            SQL = "INSERT INTO Disks "
            SQL &= "(DiskID, ComputerID, DeviceID, Model, Interface, Capacity) "
            SQL &= "VALUES ("
            SQL &= ID & ", "
            SQL &= ComputerID & ", "
            SQL &= "'" & DeviceID(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & DiskModel(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & DiskInterface(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & Replace(DiskSize(Index), "'", "''") & "'"
            SQL &= ")"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes one stored disk by its key. Partitions that reference it are not touched here.
    ''' </summary>
    Private Sub ProcessDisks_DeleteDisk(ByVal DiskID As Integer)
        Try
            Dim SQL As String
            SQL = "DELETE FROM Disks WHERE DiskID = " & DiskID
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Reads this computer's disks ordered by DeviceID. Matching does not depend on this order.
    ''' </summary>
    Private Function ProcessDisks_GetDisks() As DataSet
        Try
            Dim SQL As String
            SQL = "SELECT * FROM Disks "
            SQL &= "WHERE ComputerID = " & ComputerID & " "
            SQL &= "ORDER BY DeviceID"
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Rewrites model, interface and capacity of the disk identified by this computer and the
    ''' trimmed device ID. The device ID itself is unchanged.
    ''' </summary>
    Private Sub ProcessDisks_UpdDisk(ByVal Index As Integer)
        Try
            Dim SQL As String
            SQL = "UPDATE Disks SET "
            SQL &= "Model = '" & DiskModel(Index).Trim.Replace("'", "''") & "', "
            SQL &= "Interface = '" & DiskInterface(Index).Trim.Replace("'", "''") & "', "
            SQL &= "Capacity = '" & Replace(DiskSize(Index), "'", "''") & "'"
            SQL &= " WHERE ComputerID = " & ComputerID & " AND "
            SQL &= "DeviceID = '" & DeviceID(Index).Trim.Replace("'", "''") & "'"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Reconciles posted volumes with stored ones by drive name, ignoring case. A match is updated
    ''' when DriveType or TotalSpace differs (trimmed, ignoring case). Free space alone triggers no
    ''' update, so the stored AvailableSpace is refreshed only together with those changes.
    ''' Unmatched posted drives are inserted, and stored drives missing from the post are deleted.
    ''' </summary>
    Private Sub ProcessDrives()
        Dim dr As DataRow
        Dim ds As DataSet
        Dim blnFound As Boolean
        Dim i As Integer

        Dim newDrive As String
        Dim oldDrive As String
        Dim CrLf As String = Chr(13) & Chr(10)
        Dim SendNoti As Boolean = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfDriveVolumePropertyChanged))

        ds = ProcessDrives_GetDrives()
        ' Drive is always set by InitInputParams, as a split result or a one-element array, so
        ' this loop needs no Nothing check.
        For i = Drive.GetLowerBound(0) To Drive.GetUpperBound(0)
            blnFound = False
            For Each dr In ds.Tables(0).Rows
                If Convert.ToString(dr("Drive")).ToUpper = Drive(i).ToUpper Then
                    If Convert.ToString(dr("DriveType")).Trim.ToLower.Equals(DriveType(i).Trim.ToLower) = False Or Convert.ToString(dr("TotalSpace")).Trim.ToLower.Equals(DriveSpace(i).Trim.ToLower) = False Then
                        oldDrive = dr("Drive") & ", " & dr("DriveType") & ", "
                        oldDrive &= "总容量" & dr("TotalSpace")

                        newDrive = Drive(i) & ", " & DriveType(i) & ", "
                        newDrive &= "总容量" & DriveSpace(i)

                        '**********************
                        ScanLog.AddItem("磁盘容量变更", oldDrive, newDrive)

                        If SendNoti Then
                            EmailAgent.AddText("<tr>" & CrLf)
                            EmailAgent.AddText("<td>磁盘容量变更</td>")
                            EmailAgent.AddText("<td>" & Server.HtmlEncode(oldDrive) & "</td>" & CrLf)
                            EmailAgent.AddText("<td>" & Server.HtmlEncode(newDrive) & "</td>" & CrLf)
                            EmailAgent.AddText("</tr>" & CrLf)
                            HasEmailContent = True
                        End If
                        '**********************

                        ProcessDrives_UpdDrive(i)
                    End If
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then

                oldDrive = ""
                newDrive = Drive(i) & ", " & DriveType(i) & ", "
                ' The message for an added drive also shows free space, while the change message
                ' shows only type and total size.
                newDrive &= "总容量" & DriveSpace(i) & ", "
                newDrive &= "可用空间" & FreeSpace(i)

                '**********************
                ScanLog.AddItem("Drive volume added", oldDrive, newDrive)

                If SendNoti Then
                    EmailAgent.AddText("<tr>" & CrLf)
                    EmailAgent.AddText("<td>新磁盘</td>")
                    EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                    EmailAgent.AddText("<td>" & Server.HtmlEncode(newDrive) & "</td>" & CrLf)
                    EmailAgent.AddText("</tr>" & CrLf)
                    HasEmailContent = True
                End If
                '**********************

                ProcessDrives_AddDrive(i)
            End If
        Next

        '-- Check for removed drives
        For Each dr In ds.Tables(0).Rows
            ' The removal test uses the same case-insensitive drive name comparison as the
            ' matching pass.
            blnFound = False
            For i = Drive.GetLowerBound(0) To Drive.GetUpperBound(0)
                If Convert.ToString(dr("Drive")).ToUpper = Drive(i).ToUpper Then
                    blnFound = True
                    Exit For
                End If
            Next
            ' The removal message includes the stored AvailableSpace. Deletion is by computer and
            ' drive name.
            If blnFound = False Then
                oldDrive = dr("Drive") & ", " & dr("DriveType") & ", "
                oldDrive &= "总容量" & dr("TotalSpace") & ", "
                oldDrive &= "可用空间" & dr("AvailableSpace")

                newDrive = ""
                '**********************
                ScanLog.AddItem("磁盘移除", oldDrive, newDrive)

                If SendNoti Then
                    EmailAgent.AddText("<tr>" & CrLf)
                    EmailAgent.AddText("<td>磁盘移除</td>")
                    EmailAgent.AddText("<td>" & Server.HtmlEncode(oldDrive) & "</td>" & CrLf)
                    EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                    EmailAgent.AddText("</tr>" & CrLf)
                    HasEmailContent = True
                End If
                '**********************

                ProcessDrives_DeleteDrives(dr("Drive"))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Inserts a volume without an explicit key column, unlike the other insert helpers, which take
    ''' their key from GetNextID.
    ''' </summary>
    Private Sub ProcessDrives_AddDrive(ByVal Index As Integer)
        Dim SQL As String
        Try
            SQL = "INSERT INTO Drives "
            SQL &= "(ComputerID, Drive, DriveType, TotalSpace, AvailableSpace) "
            SQL &= "VALUES ("
            SQL &= ComputerID & ", "
            SQL &= "'" & Replace(Drive(Index), "'", "''") & "', "
            SQL &= "'" & DriveType(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & DriveSpace(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & FreeSpace(Index).Trim.Replace("'", "''") & "'"
            SQL &= ")"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' The parameter shadows the Drive array field, so the delete uses the stored drive name passed
    ''' in by the removal pass.
    ''' </summary>
    Private Sub ProcessDrives_DeleteDrives(ByVal Drive As String)
        Dim SQL As String
        Try
            SQL = "DELETE FROM Drives WHERE "
            SQL &= "(ComputerID = " & ComputerID & ") AND "
            SQL &= "(Drive = '" & Replace(Drive, "'", "''") & "')"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Reads this computer's stored volumes ordered by drive name, including the AvailableSpace
    ''' that the removal message shows.
    ''' </summary>
    Private Function ProcessDrives_GetDrives() As DataSet
        Dim SQL As String
        Try
            SQL = "SELECT * FROM Drives WHERE ComputerID = " & ComputerID & " "
            SQL &= "ORDER BY Drive"
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function

    ''' <summary>
    ''' Rewrites type, total size and free space of one stored volume, found by computer and drive
    ''' name, from posted index Index.
    ''' </summary>
    Private Sub ProcessDrives_UpdDrive(ByVal Index As Integer)
        Dim SQL As String
        Try
            SQL = "UPDATE Drives SET "
            SQL &= "DriveType = '" & DriveType(Index).Trim.Replace("'", "''") & "', "
            SQL &= "TotalSpace = '" & DriveSpace(Index).Trim.Replace("'", "''") & "', "
            SQL &= "AvailableSpace = '" & FreeSpace(Index).Trim.Replace("'", "''") & "'"
            SQL &= "WHERE ComputerID = " & ComputerID & " AND "
            SQL &= "Drive = '" & Replace(Drive(Index), "'", "''") & "'"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing unless the NIC table exists. Cards are matched by MAC when the MAC column
    ''' exists and MAC values were posted, and otherwise by name, ignoring case. Each posted card
    ''' either gets the matched NICID recorded and its MAC rewritten, or is logged, optionally
    ''' alerted and inserted. Stored cards that match no posted card are logged and deleted. An
    ''' exception stops the rest of the pass and is written to the response.
    ''' </summary>
    Private Sub ProcessNIC()
        Dim dr As DataRow
        Dim ds As DataSet
        Dim blnFound As Boolean
        Dim blnMacAvailable As Boolean
        Dim i As Integer

        Dim oldNIC As String
        Dim newNIC As String
        Dim CrLf As String = Chr(13) & Chr(10)
        Dim SendNoti As Boolean

        Try
            If Not ProcessNICs_NICTableExist() Then Exit Sub
            ' NIC alerts follow the general configuration-change switch rather than a
            ' card-specific one.
            SendNoti = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfComputerConfigurationChanged))
            blnMacAvailable = objHelp.NicMacColumnExist()
            ds = ProcessNICs_GetNICs()

            For i = NICName.GetLowerBound(0) To NICName.GetUpperBound(0)
                blnFound = False
                For Each dr In ds.Tables(0).Rows
                    ' The matching key is chosen per row, but the condition is the same throughout
                    ' the call, so every comparison uses the same key.
                    If (blnMacAvailable And Not MAC Is Nothing) Then
                        If Convert.ToString(dr("MAC")).ToUpper = MAC(i).ToUpper Then
                            NICID(i) = dr("NICID")
                            blnFound = True
                            Exit For
                        End If
                    Else
                        If Convert.ToString(dr("NICName")).ToUpper = NICName(i).ToUpper Then
                            NICID(i) = dr("NICID")
                            blnFound = True
                            Exit For
                        End If
                    End If
                Next
                ' An unmatched card is described by its name plus the posted MAC in parentheses
                ' when MAC values exist, e.g. LAN (00-11).
                If blnFound = False Then
                    oldNIC = ""
                    newNIC = NICName(i)

                    If Not MAC Is Nothing Then

                        newNIC &= " (" & MAC(i) & ")"

                    End If

                    '**********************
                    ScanLog.AddItem("新增网络卡", oldNIC, newNIC)

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>新增网络卡</td>")
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(newNIC) & "</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************

                    ProcessNIC_AddNIC(i)
                Else
                    ' dr still refers to the row where the inner loop exited, so the update
                    ' targets the matched card. Without MAC matching, the MAC column is set to an
                    ' empty string.
                    If blnMacAvailable And Not MAC Is Nothing Then
                        ProcessNIC_UpdateNIC(dr("NICID"), MAC(i))
                    Else
                        ProcessNIC_UpdateNIC(dr("NICID"), "")
                    End If
                End If
            Next

            '-- Check for removed NICs
            For Each dr In ds.Tables(0).Rows
                ' The removal pass uses the same key choice as the matching pass, so a card that
                ' matched above is never deleted here.
                blnFound = False
                For i = NICName.GetLowerBound(0) To NICName.GetUpperBound(0)
                    If blnMacAvailable And Not MAC Is Nothing Then
                        If Convert.ToString(dr("MAC")).ToUpper = MAC(i).ToUpper Then
                            blnFound = True
                            Exit For
                        End If
                    Else
                        If Convert.ToString(dr("NICName")).ToUpper = NICName(i).ToUpper Then
                            blnFound = True
                            Exit For
                        End If
                    End If
                Next
                If blnFound = False Then
                    oldNIC = dr("NICName")
                    ' The stored MAC is shown only when the column exists.
                    If blnMacAvailable Then
                        oldNIC &= " (" & dr("MAC") & ") "
                    End If
                    newNIC = ""

                    '**********************
                    ScanLog.AddItem("网络卡移除", oldNIC, newNIC)

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>网络卡移除</td>")
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(oldNIC) & "</td>" & CrLf)
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************

                    ProcessNIC_DeleteNIC(dr("NICID"))
                End If
            Next
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13) & Chr(10), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Takes the next NICID, then inserts the name and, when the MAC column exists and MAC values
    ''' were posted, the MAC as well. NICID(Index) is recorded only when the insert succeeds.
    ''' </summary>
    Private Sub ProcessNIC_AddNIC(ByVal Index As Integer)
        Try
            Dim id As Integer
            Dim SQL As String

            id = CType(objHelp.GetNextID("NIC", "NICID", 1, 1), Integer)

            Dim blnMacAvailable As Boolean = objHelp.NicMacColumnExist()

            If blnMacAvailable And Not MAC Is Nothing Then
                SQL = "INSERT INTO NIC (NICID, ComputerID, NICName, MAC) "
            Else
                SQL = "INSERT INTO NIC (NICID, ComputerID, NICName) "
            End If

            SQL &= "VALUES ("
            SQL &= id & ", "
            SQL &= ComputerID & ", "
            SQL &= "'" & Replace(NICName(Index), "'", "''") & "'"
            If blnMacAvailable And Not MAC Is Nothing Then
                SQL &= ", '" & Replace(MAC(Index), "'", "''") & "'"
            End If
            SQL &= ")"
            If objHelp.Execute(SQL) Then
                NICID(Index) = id
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13) & Chr(10), "<br>"))
        End Try
    End Sub
    ''' <summary>
    ''' Deletes one stored card by its key. The parameter shadows the NICID array field.
    ''' </summary>
    Private Sub ProcessNIC_DeleteNIC(ByVal NICID As Integer)
        Dim SQL As String
        Try
            SQL = "DELETE FROM NIC WHERE NICID = " & NICID
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Reads ID, name and MAC of this computer's stored cards. On an exception the function returns
    ''' Nothing, and ProcessNIC's handler then catches the failure when it reads the tables.
    ''' </summary>
    Private Function ProcessNICs_GetNICs() As DataSet
        Dim SQL As String
        Try
            SQL = "SELECT NICID, NICName, MAC FROM NIC "
            SQL &= "WHERE ComputerID = " & ComputerID
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13) & Chr(10), "<br>"))
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Runs sp_tables for NIC and treats any returned row as proof that the table exists. An
    ''' exception leaves the default False, so NIC processing is skipped.
    ''' </summary>
    Private Function ProcessNICs_NICTableExist() As Boolean
        Dim SQL As String
        Try
            Dim ds As DataSet
            SQL = "exec sp_tables NIC"
            ds = objHelp.GetDataSet(SQL)
            Return ds.Tables(0).Rows.Count > 0
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13) & Chr(10), "<br>"))
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the MAC of one stored card. ProcessNIC calls it for every matched card on each
    ''' scan.
    ''' </summary>
    Private Sub ProcessNIC_UpdateNIC(ByVal NICID As Integer, ByVal MAC As String)
        Dim SQL As String
        Try
            SQL = "UPDATE NIC SET MAC = '" & Replace(MAC, "'", "''") & "' "
            SQL &= "WHERE NICID = " & NICID
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same three-step reconciliation as disks, keyed on the partition device ID. A match
    ''' is rewritten when the file system or drive letter differs (trimmed, ignoring case) or
    ''' Capacity differs from the posted size. Stored partitions come from a join through Disks, so
    ''' only partitions on this computer's disks are considered.
    ''' </summary>
    Private Sub ProcessPartitions()
        Dim dr As DataRow
        Dim ds As DataSet
        Dim blnFound As Boolean
        Dim i As Integer

        Dim newPartition As String
        Dim oldPartition As String
        Dim CrLf As String = Chr(13) & Chr(10)
        Dim SendNoti As Boolean = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfPartitionChanged))


        ds = ProcessPartitions_GetPartitions()
        If Not PartitionDeviceID Is Nothing Then
            For i = PartitionDeviceID.GetLowerBound(0) To PartitionDeviceID.GetUpperBound(0)
                blnFound = False
                For Each dr In ds.Tables(0).Rows
                    If Convert.ToString(dr("DeviceID")).ToUpper = PartitionDeviceID(i).ToUpper Then
                        ' Capacity is compared as it stands, like disk capacity, while file system
                        ' and drive are normalised first.
                        If Convert.ToString(dr("FileSystem")).Trim.ToLower.Equals(FileSystem(i).Trim.ToLower) = False Or Convert.ToString(dr("Drive")).Trim.ToLower.Equals(PartitionDrive(i).Trim.ToLower) = False Or dr("Capacity") <> PartitionSize(i) Then
                            oldPartition = dr("DeviceID") & vbCrLf & dr("FileSystem") & vbCrLf
                            oldPartition &= dr("Drive") & vbCrLf & dr("Capacity")

                            newPartition = PartitionDeviceID(i) & vbCrLf & FileSystem(i) & vbCrLf
                            newPartition &= PartitionDrive(i) & vbCrLf & PartitionSize(i)

                            '**********************
                            ScanLog.AddItem("Partition changed", oldPartition, newPartition)

                            If SendNoti Then
                                EmailAgent.AddText("<tr>" & CrLf)
                                EmailAgent.AddText("<td>Partition changed</td>")
                                EmailAgent.AddText("<td>" & Server.HtmlEncode(oldPartition) & "</td>" & CrLf)
                                EmailAgent.AddText("<td>" & Server.HtmlEncode(newPartition) & "</td>" & CrLf)
                                EmailAgent.AddText("</tr>" & CrLf)
                                HasEmailContent = True
                            End If
                            '**********************

                            ProcessPartitions_UpdPartition(i)
                        End If
                        blnFound = True
                        Exit For
                    End If
                Next
                ' A posted partition with no stored match is inserted under the DiskID its
                ' DiskDeviceID resolves to.
                If blnFound = False Then
                    oldPartition = ""
                    newPartition = PartitionDeviceID(i) & vbCrLf & FileSystem(i) & vbCrLf
                    newPartition &= PartitionDrive(i) & vbCrLf & PartitionSize(i)

                    '**********************
                    ScanLog.AddItem("Partition added", oldPartition, newPartition)

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>New Partition</td>")
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(newPartition) & "</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************

                    ProcessPartitions_AddPartition(i)
                End If
            Next

            '-- Check for removed partitions
            For Each dr In ds.Tables(0).Rows
                blnFound = False
                For i = PartitionDeviceID.GetLowerBound(0) To PartitionDeviceID.GetUpperBound(0)
                    If Convert.ToString(dr("DeviceID")).ToUpper = PartitionDeviceID(i).ToUpper Then
                        blnFound = True
                        Exit For
                    End If
                Next
                ' Deletion uses the stored PartitionID, so it does not depend on the DiskID
                ' lookup.
                If blnFound = False Then
                    oldPartition = dr("DeviceID") & vbCrLf & dr("FileSystem") & vbCrLf
                    oldPartition &= dr("Drive") & vbCrLf & dr("Capacity")

                    newPartition = ""
                    '**********************
                    ScanLog.AddItem("Partition removed", oldPartition, newPartition)

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>Partition removed</td>")
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(oldPartition) & "</td>" & CrLf)
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************

                    ProcessPartitions_DeletePartition(dr("PartitionID"))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Resolves the owning disk through GetDiskID. When no disk with that device ID is stored for
    ''' this computer, DiskID is 0 and the row is inserted with that value.
    ''' </summary>
    Private Sub ProcessPartitions_AddPartition(ByVal Index As Integer)
        Try
            Dim ID As Integer
            Dim SQL As String

            ID = CType(objHelp.GetNextID("Partitions", "PartitionID", 1, 1), Integer)

            Dim DiskID As Integer
            DiskID = GetDiskID(DiskDeviceID(Index))

            SQL = "INSERT INTO Partitions "
            SQL &= "(PartitionID, DiskID, DeviceID, FileSystem, Drive, Capacity) "
            SQL &= "VALUES ("
            SQL &= ID & ", "
            SQL &= DiskID & ", "
            SQL &= "'" & PartitionDeviceID(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & FileSystem(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & PartitionDrive(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & Replace(PartitionSize(Index), "'", "''") & "'"
            SQL &= ")"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes one partition row by its own key.
    ''' </summary>
    Private Sub ProcessPartitions_DeletePartition(ByVal PartitionID As Integer)
        Try
            Dim SQL As String
            SQL = "DELETE FROM Partitions WHERE PartitionID = " & PartitionID
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' The Partitions rows written by this class carry no ComputerID, so the join through Disks
    ''' restricts them to this computer.
    ''' </summary>
    Private Function ProcessPartitions_GetPartitions() As DataSet
        Try
            Dim SQL As String
            SQL = "SELECT Partitions.* "
            SQL &= "FROM Partitions INNER JOIN "
            SQL &= "Disks ON Partitions.DiskID = Disks.DiskID "
            SQL &= "WHERE ComputerID = " & ComputerID
            SQL &= " ORDER BY Partitions.DeviceID"
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Finds the row by the current DiskID of its disk together with the device ID, and rewrites it
    ''' with the same device ID plus the new file system, drive and capacity. If the disk lookup
    ''' returns 0, no row matches.
    ''' </summary>
    Private Sub ProcessPartitions_UpdPartition(ByVal Index As Integer)
        Try
            Dim SQL As String
            Dim DiskID As Integer

            DiskID = GetDiskID(DiskDeviceID(Index))
            SQL = "UPDATE Partitions SET "
            SQL &= "DeviceID = '" & PartitionDeviceID(Index).Trim.Replace("'", "''") & "', "
            SQL &= "FileSystem = '" & FileSystem(Index).Trim.Replace("'", "''") & "', "
            SQL &= "Drive = '" & PartitionDrive(Index).Trim.Replace("'", "''") & "', "
            SQL &= "Capacity = '" & Replace(PartitionSize(Index), "'", "''") & "'"
            SQL &= " WHERE DiskID = " & DiskID & " AND "
            SQL &= "DeviceID = '" & PartitionDeviceID(Index).Trim.Replace("'", "''") & "'"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try
    End Sub

    ''' <summary>
    ''' Links posted titles to catalog entries and to this computer. Each title is looked up in the
    ''' catalog by description, and an unknown title is added unapproved with its AppApproved left
    ''' False. A title already linked to the computer is logged again on every scan while it is
    ''' unapproved. An unlinked title is logged as new or as disallowed, depending on its approval,
    ''' and is then linked. Stored links with no posted title are removed, with a log entry and
    ''' optional alert only for unapproved ones, and the OS may finally be linked as an entry too.
    ''' </summary>
    Private Sub ProcessSoftwares()
        Dim dr As DataRow
        Dim ds As DataSet
        Dim blnFound As Boolean
        Dim drSW As DataRow
        Dim i As Integer

        Dim CrLf As String = Chr(13) & Chr(10)
        Dim SendNoti As Boolean = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfNonAuthorizedSoftwareDetected))

        ds = ProcessSoftwares_GetSoftwares()

        For i = App.GetLowerBound(0) To App.GetUpperBound(0)
            blnFound = False

            dr = GetSoftware(App(i))
            If dr Is Nothing Then
                ' New catalog entries are unapproved, so AppApproved(i) stays False and the title
                ' is reported below as disallowed.
                AppID(i) = ProcessSoftwares_AddSoftware(i)
            Else
                AppID(i) = dr("SoftwareID")
                AppApproved(i) = dr("Approved")
                For Each drSW In ds.Tables(0).Rows
                    ' The comparison is against the links read at the start of this pass, not
                    ' against links inserted during the loop.
                    If drSW("SoftwareID") = AppID(i) Then
                        If AppApproved(i) = False Then
                            '**********************
                            ScanLog.AddItem("发现不允许软件", "", App(i))

                            If SendNoti Then
                                EmailAgent.AddText("<tr>" & CrLf)
                                EmailAgent.AddText("<td>发现不允许软件</td>")
                                EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                                EmailAgent.AddText("<td>" & Server.HtmlEncode(App(i)) & "</td>" & CrLf)
                                EmailAgent.AddText("</tr>" & CrLf)
                                HasEmailContent = True
                            End If
                            '**********************
                        End If
                        blnFound = True
                        Exit For
                    End If
                Next
            End If
            ' Only titles not yet linked to this computer reach this step, and each of them is
            ' logged and linked exactly once here.
            If blnFound = False Then
                If AppApproved(i) = True Then
                    '**********************
                    ScanLog.AddItem("发现新软件", "", App(i))
                    '**********************
                Else
                    '**********************
                    ScanLog.AddItem("发现不允许软件", "", App(i))

                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>发现不允许软件</td>")
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(App(i)) & "</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                    '**********************
                End If
                ProcessSoftwares_Add2Computer(AppID(i))
            End If
        Next

        '-- Check for removed softwares
        For Each dr In ds.Tables(0).Rows
            blnFound = False
            ' After the first loop AppID holds the SoftwareID of every posted title, so a stored
            ' link survives only when its ID is among them.
            For i = AppID.GetLowerBound(0) To AppID.GetUpperBound(0)
                If dr("SoftwareID") = AppID(i) Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                ' Removing an approved title is silent. Only unapproved removals are logged and
                ' optionally alerted, and the link is deleted in both cases.
                If Not dr("Approved") Then
                    ScanLog.AddItem("不允许软件已经移除", dr("Description"), "")
                    If SendNoti Then
                        EmailAgent.AddText("<tr>" & CrLf)
                        EmailAgent.AddText("<td>不允许软件已经移除</td>")
                        EmailAgent.AddText("<td>" & Server.HtmlEncode(Convert.ToString(dr("Description"))) & "</td>" & CrLf)
                        EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                        EmailAgent.AddText("</tr>" & CrLf)
                        HasEmailContent = True
                    End If
                End If
                ProcessSoftwares_DeleteFromComputer(dr("SoftwareID"))
            End If
        Next

        '-- Add OS as software
        Dim blnIncludeOS2AppList As String
        ' An unset setting counts as false, so the OS is added only when the setting is explicitly
        ' enabled.
        blnIncludeOS2AppList = objHelp.GetDefaultValue(Config.IncludeOS2Software)
        If blnIncludeOS2AppList = "" Then
            blnIncludeOS2AppList = "false"
        End If
        If Convert.ToBoolean(blnIncludeOS2AppList) = True Then
            ' Lookup and insert use the posted OS and Version fields, not the derived label, so
            ' the catalog entry carries the posted OS text.
            dr = GetSoftware(OS)
            Dim SoftwareID As Integer
            If dr Is Nothing Then
                SoftwareID = ProcessSoftwares_AddSoftware(OS, Version)
                ProcessSoftwares_Add2Computer(SoftwareID)
            Else
                SoftwareID = dr("SoftwareID")
                ' The OS is not in AppID, so any stored link for it was removed by the pass above.
                ' This check then finds no link and re-creates it.
                If ComputerSoftwareExist(SoftwareID) = False Then
                    ProcessSoftwares_Add2Computer(SoftwareID)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts one link row between this computer and a catalog entry. Duplicates are not checked
    ''' here.
    ''' </summary>
    Private Sub ProcessSoftwares_Add2Computer(ByVal SoftwareID As Integer)
        Try
            Dim SQL As String

            SQL = "INSERT INTO ComputerSoftware (ComputerID, SoftwareID) "
            SQL &= "VALUES (" & ComputerID & ", " & SoftwareID & ")"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Overload for posted title Index. It adds an unapproved catalog entry with CAL 0 and returns
    ''' the new ID, or 0 when the insert reports failure or throws. An exception from GetNextID
    ''' happens outside the Try and reaches the caller.
    ''' </summary>
    Private Function ProcessSoftwares_AddSoftware(ByVal Index As Integer) As Integer
        Dim ID As Integer
        ID = CType(objHelp.GetNextID("Software", "SoftwareID", 1, 1), Integer)

        Try
            Dim SQL As String
            SQL = "INSERT INTO Software "
            SQL &= "(SoftwareID, Description, Version, Approved, CAL) "
            SQL &= "VALUES ("
            SQL &= ID & ", "
            SQL &= "N'" & App(Index).Trim.Replace("'", "''") & "', "
            SQL &= "'" & AppVersion(Index).Trim.Replace("'", "''") & "', "
            SQL &= "0, "
            SQL &= "0"
            SQL &= ")"
            If objHelp.Execute(SQL) Then
                Return ID
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Performs the same insert for any description and version. ProcessSoftwares uses it for the
    ''' OS entry.
    ''' </summary>
    Private Function ProcessSoftwares_AddSoftware(ByVal Description As String, ByVal Version As String) As Integer
        Dim ID As Integer
        ID = CType(objHelp.GetNextID("Software", "SoftwareID", 1, 1), Integer)

        Try
            Dim SQL As String
            SQL = "INSERT INTO Software "
            SQL &= "(SoftwareID, Description, Version, Approved, CAL) "
            SQL &= "VALUES ("
            SQL &= ID & ", "
            SQL &= "N'" & Description.Trim.Replace("'", "''") & "', "
            SQL &= "'" & Version.Trim.Replace("'", "''") & "', "
            SQL &= "0, "
            SQL &= "0"
            SQL &= ")"
            If objHelp.Execute(SQL) Then
                Return ID
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Removes the link between this computer and one SoftwareID. The catalog entry itself stays.
    ''' </summary>
    Private Sub ProcessSoftwares_DeleteFromComputer(ByVal SoftwareID As Integer)
        Try
            Dim SQL As String

            SQL = "DELETE FROM ComputerSoftware WHERE "
            SQL &= "(ComputerID = " & ComputerID & ") AND "
            SQL &= "(SoftwareID = " & SoftwareID & ")"
            objHelp.Execute(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Reads each software linked to this computer with its own Approved flag and, through a left
    ''' join, its group name and group approval, which are null for ungrouped titles. Only
    ''' SoftwareID, Description and Approved are used here.
    ''' </summary>
    Private Function ProcessSoftwares_GetSoftwares() As DataSet
        Try
            Dim SQL As String
            SQL = "SELECT cs.SoftwareID, s.Description, s.Approved, GroupName, sg.Approved as GroupApproval "
            SQL &= "FROM ComputerSoftware cs INNER JOIN "
            SQL &= "Software s ON cs.SoftwareID = s.SoftwareID LEFT OUTER JOIN "
            SQL &= "SoftwareGroups sg ON s.GroupID = sg.GroupID "
            SQL &= "WHERE ComputerID = " & ComputerID
            Return objHelp.GetDataSet(SQL)
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Function

    ''' <summary>
    ''' Takes a key from GetNextID only for a new computer and otherwise reuses ComputerID.
    ''' ComputerID is set from the new key only after Execute reports success.
    ''' </summary>
    Private Sub SaveComputer()
        Dim SQL As String
        Dim ID As Integer

        Try
            If ComputerID = 0 Then
                ID = CType(objHelp.GetNextID("Computers", "ComputerID", 1, 1), Integer)
            Else
                ID = ComputerID
            End If
            SQL = SaveComputer_GetSQL(ID)

            If objHelp.Execute(SQL) Then
                If ComputerID = 0 Then
                    ComputerID = ID
                End If
            End If
        Catch ex As Exception
            Response.Write("Save Computer " & ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Builds an INSERT when ComputerID is 0 and otherwise an UPDATE of row myID. Both read the
    ''' site from GetSiteID and most values from the labels, and quotes are doubled in every
    ''' literal.
    ''' </summary>
    Private Function SaveComputer_GetSQL(ByVal myID As Integer) As String
        Dim SQL As String
        Dim SiteID As Integer

        SiteID = GetSiteID()
        If ComputerID = 0 Then
            SQL = "INSERT INTO Computers ("
            SQL &= "ComputerID, ComputerName, TypeID, SiteID, UserName, Make, Model, SerialNo, "
            SQL &= "Memory, IP, OS, Version, Build, ServicePack, Language, StatusID, BIOSDate, BIOSVersion"
            SQL &= ") VALUES ("
            SQL &= myID & ", "
            SQL &= "N'" & lblComputerName.Text.Trim.Replace("'", "''") & "', "
            ' TypeID receives the enum's numeric value, e.g. 2 for Server.
            SQL &= CType(MachineType, String) & ", "
            ' A site of 0, meaning no range matched, is inserted as NULL.
            If SiteID > 0 Then
                SQL &= SiteID & ", "
            Else
                SQL &= "NULL, "
            End If
            ' Blank labels are inserted as NULL rather than as empty strings, and this pattern
            ' repeats for each optional column.
            If lblUserName.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblUserName.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblMake.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblMake.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblModel.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblModel.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblSerialNo.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblSerialNo.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblMemory.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblMemory.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblIP.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblIP.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblOS.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblOS.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblVersion.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblVersion.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblBuild.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblBuild.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblServicePack.Text.Trim = "" Then
                SQL &= "NULL, "
            Else
                SQL &= "N'" & lblServicePack.Text.Trim.Replace("'", "''") & "', "
            End If
            If lblLanguage.Text.Trim = "" Then
                SQL &= "NULL,"
            Else
                SQL &= "N'" & lblLanguage.Text.Trim.Replace("'", "''") & "',"
            End If
            ' StatusID is always inserted as 1 for a new computer.
            SQL &= 1 & ", "
            ' BIOSDate is written only together with a non-blank BIOSVersion, and a blank version
            ' stores NULL in both columns.
            If BIOSVersion.Trim = "" Then
                SQL &= "NULL, "
                SQL &= "NULL "
            Else
                SQL &= "'" & BIOSDate.ToString("yyyy-MM-dd") & "', "
                SQL &= "'" & BIOSVersion.Trim.Replace("'", "''") & "'"
            End If
            SQL &= ")"
        Else
            SQL = "UPDATE Computers SET "
            ' The name column changes only for a computer matched by serial. Otherwise the row was
            ' found by this name already.
            If ComputerNameChanged = True Then
                SQL &= "ComputerName = '" & lblComputerName.Text.Trim.Replace("'", "''") & "', "
            End If

            ' A blank user name keeps the stored one, and a site of 0 keeps the stored SiteID.
            If lblUserName.Text.Trim <> "" Then
                SQL &= "UserName = N'" & lblUserName.Text.Trim.Replace("'", "''") & "', "
            End If
            If SiteID > 0 Then
                SQL &= "SiteID = " & SiteID & ", "
            End If
            ' Unlike the INSERT, blank values here are written as empty strings instead of NULL.
            SQL &= "Make = N'" & lblMake.Text.Trim.Replace("'", "''") & "', "
            SQL &= "Model = N'" & lblModel.Text.Trim.Replace("'", "''") & "', "

            ' With OverwriteSerialNo true the posted serial always replaces the stored one. When
            ' it is false or unset, the CASE only fills a NULL or blank stored serial, so a stored
            ' ABC with a posted XYZ stays ABC.
            If objHelp.GetDefaultValue(Config.OverwriteSerialNo) <> "" Then
                If Convert.ToBoolean(objHelp.GetDefaultValue(Config.OverwriteSerialNo)) = True Then
                    SQL &= "SerialNo = N'" & lblSerialNo.Text.Trim.Replace("'", "''") & "', "
                Else
                    SQL &= "SerialNo = CASE WHEN SerialNo IS NULL THEN "
                    SQL &= "N'" & lblSerialNo.Text.Trim.Replace("'", "''") & "' "
                    SQL &= "WHEN RTRIM(SerialNo) = '' THEN "
                    SQL &= "N'" & lblSerialNo.Text.Trim.Replace("'", "''") & "' "
                    SQL &= "ELSE SerialNo "
                    SQL &= "END, "
                End If
            Else
                '-- we should not process blank serial no when person scan a valid computer 
                SQL &= "SerialNo = CASE WHEN SerialNo IS NULL THEN "
                SQL &= "N'" & lblSerialNo.Text.Trim.Replace("'", "''") & "' "
                SQL &= "WHEN RTRIM(SerialNo) = '' THEN "
                SQL &= "N'" & lblSerialNo.Text.Trim.Replace("'", "''") & "' "
                SQL &= "ELSE SerialNo "
                SQL &= "END, "
            End If

            SQL &= "Memory = N'" & lblMemory.Text.Trim.Replace("'", "''") & "', "
            SQL &= "IP = N'" & lblIP.Text.Trim.Replace("'", "''") & "', "
            SQL &= "OS = N'" & lblOS.Text.Trim.Replace("'", "''") & "', "
            SQL &= "Version = N'" & lblVersion.Text.Trim.Replace("'", "''") & "', "
            SQL &= "Build = N'" & lblBuild.Text.Trim.Replace("'", "''") & "', "
            SQL &= "ServicePack = N'" & lblServicePack.Text.Trim.Replace("'", "''") & "', "
            SQL &= "Language = N'" & lblLanguage.Text.Trim.Replace("'", "''") & "', "
            ' Uses the same BIOS rule as the INSERT: a blank version clears both BIOS columns.
            If BIOSVersion.Trim = "" Then
                SQL &= "BIOSDate = NULL, BIOSVersion = NULL "
            Else
                SQL &= "BIOSDate = '" & BIOSDate.ToString("yyyy-MM-dd") & "', "
                SQL &= "BIOSVersion = '" & BIOSVersion.Trim.Replace("'", "''") & "' "
            End If
            SQL &= "WHERE ComputerID = " & (myID)
        End If
        Return SQL
    End Function
    ''' <summary>
    ''' Records property differences between the stored row and the new labels, before SaveComputer
    ''' overwrites the row. When row is Nothing, each property is logged as a new value, with one
    ''' optional alert for the new computer.
    ''' </summary>
    Private Sub SaveScanLogItem4Computer(ByVal row As DataRow)
        Dim strInfo As String
        Dim SendNoti As Boolean = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfComputerConfigurationChanged))
        Dim CrLf As String = Chr(13) & Chr(10)

        ' This branch covers both a brand-new computer and one renamed through serial matching,
        ' since Page_Load passes Nothing in both cases.
        If row Is Nothing Then
            '**********************
            ScanLog.AddItem("找到新计算机", "", lblComputerName.Text)
            ScanLog.AddItem("最后登入者", "", lblUserName.Text)
            ScanLog.AddItem("计算机类型", "", lblMachineType.Text)
            ScanLog.AddItem("制造商", "", lblMake.Text)
            ScanLog.AddItem("型号", "", lblModel.Text)
            ScanLog.AddItem("序号", "", lblSerialNo.Text)
            ScanLog.AddItem("操作系统", "", lblOS.Text & " " & lblVersion.Text & " " & lblBuild.Text & " " & lblServicePack.Text)
            ScanLog.AddItem("内存", "", lblMemory.Text)
            ScanLog.AddItem("IP地址", "", lblIP.Text)
            ScanLog.AddItem("语言", "", lblLanguage.Text)

            '-- email notification for new computers found
            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>找到新计算机</td>")
                EmailAgent.AddText("<td>&nbsp;</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblComputerName.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
            Exit Sub
        End If

        '-- Last User
        strInfo = IIf(row.IsNull("UserName") = True, "", row("UserName"))
        ' A null stored value compares as empty text, and comparisons ignore case. User name
        ' changes are only logged and never alerted.
        If (strInfo.ToLower.Equals(lblUserName.Text.Trim.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("最后登入者变更", strInfo, lblUserName.Text)
            '**********************
        End If

        '-- Make
        strInfo = IIf(row.IsNull("Make") = True, "", row("Make"))
        ' Make is compared without trimming the label, unlike user name and serial number.
        If (strInfo.ToLower.Equals(lblMake.Text.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("制造商变更", strInfo, lblMake.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>制造商变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblMake.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If

        '-- Model
        strInfo = IIf(row.IsNull("Model") = True, "", row("Model"))
        If (strInfo.ToLower.Equals(lblModel.Text.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("型号变更", strInfo, lblModel.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>型号变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblModel.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If

        '-- Serial No
        strInfo = IIf(row.IsNull("SerialNo") = True, "", row("SerialNo"))
        ' The posted serial is trimmed for the comparison, but the untrimmed label text is what
        ' gets logged.
        If (strInfo.ToLower.Equals(lblSerialNo.Text.Trim.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("序号变更", strInfo, lblSerialNo.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>序号变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblSerialNo.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If

        '-- OS
        strInfo = IIf(row.IsNull("OS") = True, "", row("OS"))
        ' strInfo joins the stored parts with spaces and skips null ones for display. For example,
        ' stored Windows XP, 5.1, 2600 and a null service pack give Windows XP 5.1 2600.
        strInfo &= IIf(row.IsNull("Version") = True, "", " " & row("Version"))
        strInfo &= IIf(row.IsNull("Build") = True, "", " " & row("Build"))
        strInfo &= IIf(row.IsNull("ServicePack") = True, "", " " & row("ServicePack"))
        ' A difference in any one of OS, version, build or service pack counts as an OS change. A
        ' null stored part matches only an empty label.
        If IIf(row.IsNull("OS") = True, "", row("OS")).ToLower.Equals(lblOS.Text.ToLower) = False _
           Or IIf(row.IsNull("Version") = True, "", row("Version")).ToLower.Equals(lblVersion.Text.ToLower) = False _
           Or IIf(row.IsNull("Build") = True, "", row("Build")).ToLower.Equals(lblBuild.Text.ToLower) = False _
           Or IIf(row.IsNull("ServicePack") = True, "", row("ServicePack")).ToLower.Equals(lblServicePack.Text.ToLower) = False Then
            '**********************
            ScanLog.AddItem("操作系统变更", strInfo, lblOS.Text & " " & lblVersion.Text & " " & lblBuild.Text & " " & lblServicePack.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>操作系统变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblOS.Text & " " & lblVersion.Text & " " & lblBuild.Text & " " & lblServicePack.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If

        '-- Memory
        strInfo = IIf(row.IsNull("Memory") = True, "", row("Memory"))
        ' Memory is compared as text, so any change in formatting of the same amount also counts
        ' as a change.
        If (strInfo.ToLower.Equals(lblMemory.Text.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("内存变更", strInfo, lblMemory.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>内存变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblMemory.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If

        '-- IP
        strInfo = IIf(row.IsNull("IP") = True, "", row("IP"))
        ' An IP change is logged and optionally alerted like the other properties, and the new
        ' value is stored by the UPDATE.
        If (strInfo.ToLower.Equals(lblIP.Text.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("IP地址变更", strInfo, lblIP.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>IP地址变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblIP.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If

        '-- Language
        strInfo = IIf(row.IsNull("Language") = True, "", row("Language"))
        ' Language is the last property compared, and the method returns after it.
        If (strInfo.ToLower.Equals(lblLanguage.Text.ToLower) = False) Then
            '**********************
            ScanLog.AddItem("语言变更", strInfo, lblLanguage.Text)

            If SendNoti Then
                EmailAgent.AddText("<tr>" & CrLf)
                EmailAgent.AddText("<td>语言变更</td>")
                EmailAgent.AddText("<td>" & Server.HtmlEncode(strInfo) & "</td>" & CrLf)
                EmailAgent.AddText("<td>" & Server.HtmlEncode(lblLanguage.Text) & "</td>" & CrLf)
                EmailAgent.AddText("</tr>" & CrLf)
                HasEmailContent = True
            End If
            '**********************
        End If
    End Sub
    ''' <summary>
    ''' Logs each accepted or rejected submission with the user label, computer label and
    ''' UserHostAddress. A rejection also records REMOTE_ADDR, the address that failed the range
    ''' check.
    ''' </summary>
    Private Sub SaveSysLog(ByVal Rejected As Boolean)
        Try
            SysLog.Category = SysLogCategory.Scan
            SysLog.UserName = lblUserName.Text
            SysLog.Details = "用戶计算机 " & lblComputerName.Text
            SysLog.Details &= " 在 " & Request.UserHostAddress
            SysLog.Details &= " 提交计算机扫瞄数据。"
            If Rejected Then
                SysLog.Details &= "系统拒绝提交由於"
                SysLog.Details &= "用戶IP地址 (" & Request.ServerVariables("REMOTE_ADDR") & ") "
                SysLog.Details &= "不在IP过滤范围之內。"
            Else
                SysLog.Details &= "系统接受提交。"
                SysLog.Details &= "详情請参阅计算机日志。"
            End If
            SysLog.Append()
        Catch ex As Exception
            Response.Write(ex.Message & "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Copies the parsed fields into labels, derives display names for the OS and machine type, and
    ''' binds the CPU, disk, partition, drive and NIC lists. These labels later feed change
    ''' detection and SaveComputer_GetSQL, so the derived names are what get stored.
    ''' </summary>
    Private Sub SetControlValues()
        lblComputerName.Text = ComputerName
        lblUserName.Text = UserName
        lblIP.Text = IP
        lblMake.Text = Make
        lblModel.Text = Model
        lblMemory.Text = Memory
        lblOS.Text = OS
        lblVersion.Text = Version
        lblBuild.Text = Build
        lblServicePack.Text = ServicePack
        lblLanguage.Text = Language
        lblSerialNo.Text = SerialNo
        ' The label shows the Date default when the posted BIOS date did not parse.
        lblBIOSDate.Text = BIOSDate.ToString("d-MMM-yyyy")
        lblBIOSVersion.Text = BIOSVersion

        ' For PlatformID 1 only Major 4 is mapped, e.g. Minor 10 gives Windows 98. For PlatformID
        ' 2, Major 5 with Minor 0, 1 or 2 gives 2000, XP or 2003. Combinations not listed keep the
        ' posted OS text.
        Select Case PlatformID
            Case Platform.Win9x
                If Major = 4 Then
                    Select Case Minor
                        Case 0
                            lblOS.Text = "Windows 95 "
                        Case 10
                            lblOS.Text = "Windows 98 "
                        Case 90
                            lblOS.Text = "Windows Me "
                    End Select
                End If
            Case Platform.WinNT
                Select Case Major
                    Case 3
                        lblOS.Text = "Windows NT 3.51 "
                    Case 4
                        lblOS.Text = "Windows NT 4.0 "
                    Case 5
                        Select Case Minor
                            Case 0
                                lblOS.Text = "Windows 2000 "
                            Case 1
                                lblOS.Text = "Windows XP "
                            Case 2
                                lblOS.Text = "Windows 2003 "
                        End Select
                End Select
                ' NT names get the cleaned suite appended and are then trimmed, e.g. Windows XP
                ' plus Professional gives Windows XP Professional. An unmapped NT version still
                ' gets the suite appended to the posted OS text.
                lblOS.Text &= ProductSuite
                lblOS.Text = lblOS.Text.Trim
        End Select
        ' Any value outside the three known types falls to the Case Else and is labelled
        ' Workstation.
        Select Case MachineType
            Case MachineTypeNumber.Workstation
                lblMachineType.Text = "Workstation"
            Case MachineTypeNumber.Server
                lblMachineType.Text = "Server"
            Case MachineTypeNumber.DomainController
                lblMachineType.Text = "Domain Controller"
            Case Else
                lblMachineType.Text = "Workstation"
        End Select

        ' The CPU list binds to the table's default view, while the grids bind to the sorted views
        ' returned by their builders.
        dlCPUs.DataSource = BuildCPUTable.DefaultView
        dlCPUs.DataBind()

        dgDisks.DataSource = BuildDiskTable()
        dgDisks.DataBind()

        dgPartitions.DataSource = BuildPartitionTable()
        dgPartitions.DataBind()

        dgDrives.DataSource = BuildDriveTable()
        dgDrives.DataBind()
        ' Bound only when NIC was posted, because BuildNICTable loops over NICName without a
        ' Nothing check.
        If Not NICName Is Nothing Then
            dlNIC.DataSource = BuildNICTable()
            dlNIC.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when REMOTE_ADDR falls inside one of the stored IP filter ranges. An
    ''' address that does not split into four byte-sized octets raises, and an IPv6 address does so
    ''' because Split yields a single part. The exception is written out and the function returns
    ''' the default False, which Page_Load treats as a rejection.
    ''' </summary>
    Private Function ValidateClientIP() As Boolean
        Try
            Dim objIPComparer As New IPComparer
            Dim dsIPFilter As DataSet
            Dim objClientIP As NetAddress
            Dim strClientIP As String
            Dim IPOctet() As String
            Dim SQL As String

            objClientIP = New NetAddress
            strClientIP = Request.ServerVariables("REMOTE_ADDR")
            SQL = "SELECT * FROM IPRanges"
            dsIPFilter = objHelp.GetDataSet(SQL)
            ' The ReDim is replaced by the Split result on the next line, so the octet count comes
            ' from the address text.
            ReDim IPOctet(3)
            IPOctet = strClientIP.Split(".")
            objClientIP.Octet1 = CByte(IPOctet(0))
            objClientIP.Octet2 = CByte(IPOctet(1))
            objClientIP.Octet3 = CByte(IPOctet(2))
            objClientIP.Octet4 = CByte(IPOctet(3))

            '-- Check if ip address is within IP address filter ranges
            If objIPComparer.Compare(objClientIP, dsIPFilter, 0) = True Then
                ' Returns True only on a match. Falling out of the Try without a match leaves the
                ' default False.
                Return True
            End If
        Catch ex As Exception
            Response.Write(ex.Message & "<br>" & ex.StackTrace.Replace(Chr(13), "<br>") & "<br>")
        End Try

    End Function
End Class
