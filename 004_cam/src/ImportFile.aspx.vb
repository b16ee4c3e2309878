Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


''' <summary>
''' Reads an uploaded scan text file into in-memory tables and arrays, matches it against the
''' Computers table by name or serial number, and writes the computer plus its software, CPU, NIC,
''' drive and peripheral rows through Helper. All state lives in instance fields, and a page object
''' serves only one request. So cmdImport_Click parses and saves within one request, while
''' cmdProcess_Click, on a later postback, rebuilds everything it needs from the database using the
''' IDs left in the labels.
''' </summary>
Public Class ImportFile
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Receives success, conflict and error text. Success messages are written only when it is
    ''' still empty, so an error or conflict text set earlier in the same request is not replaced by
    ''' them.
    ''' </summary>
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents cmdImport As System.Web.UI.WebControls.Button
    Protected WithEvents txtFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' divDecision and divImport are shown alternately. Save shows the decision panel when the
    ''' imported name and serial clash with an existing record, and cmdProcess_Click switches back
    ''' to the import panel once the choice has been processed.
    ''' </summary>
    Protected WithEvents divDecision As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divImport As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rdoChoice As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents cmdProcess As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' The Org labels hold the record found by name and the New labels hold the imported values.
    ''' lblOrgComputerID is set in Save when a record is found by name, and lblNewComputerID in
    ''' SaveComputerGetSQL when an INSERT is built; ProcessConflict parses both on the following
    ''' postback.
    ''' </summary>
    Protected WithEvents lblOrgComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents lblNewComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents lblOrgSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblNewSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblNewComputerID As System.Web.UI.WebControls.Label
    Protected WithEvents lblOrgComputerID As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    '   gl
    Private objHelp As Helper
    ''' <summary>
    ''' Both writers are created in Page_Load. Every catch block in the class writes an Error entry
    ''' through SysLog and copies the message and stack trace, with line breaks turned into
    ''' &lt;br&gt;, into lblErrorMsg.
    ''' </summary>
    Private ScanLog As ScanLogWriter
    Private SysLog As SysLogWriter

    ''' <summary>
    ''' Holds exactly one row, added in cmdImport_Click with ComputerID 0. A zero ID means the
    ''' computer is not yet stored; SaveComputerGetSQL turns that into an INSERT, and
    ''' SaveScanLogItem4Computer into the new-computer log entries.
    ''' </summary>
    Private dsComp As DataSet
    ''' <summary>
    ''' The first table of each dataset is the working copy of one file section. During an import,
    ''' dsSoftware and dsDrives take their schema from an empty query, while dsAcc is built by hand
    ''' in GetAccDS.
    ''' </summary>
    Private dsSoftware As DataSet
    Private dsDrives As DataSet
    Private dsAcc As DataSet

    ''' <summary>
    ''' Nothing means the file had no line in that section. Save and ProcessConflict skip the
    ''' matching SaveAndRemove call in that case, so the stored rows stay untouched.
    ''' </summary>
    Private CPU() As String
    Private NIC() As String

    Private UserName As String

    ''' <summary>
    ''' Set only by BuildComputer and only for positive numbers. Assigning the key's text to a Byte
    ''' makes a value above 255 throw, which BuildComputer's handler logs. BuildPlatform reads these
    ''' together with ProductSuite.
    ''' </summary>
    Private PlatformID As Byte
    Private Major As Byte
    Private Minor As Byte
    Private ProductSuite As String

    '   build ds methods
    Private Enum Platform As Integer
        ''' <summary>
        ''' The values match the PlatformID cases 1 and 2 tested in BuildPlatform.
        ''' </summary>
        Win9x = 1
        WinNT = 2
    End Enum
    ''' <summary>
    ''' Handles one key=value line of the [COMPUTER] section and writes it into the single row of
    ''' dsComp. Keys are matched case-insensitively, and unknown keys are ignored.
    ''' </summary>
    Private Sub BuildComputer(ByVal Line As String)
        Try
            ' Splits on every "=", so the value keeps only the text up to a second "=". "RAM=512"
            ' gives {"RAM", "512"}. A known key with no "=" puts strs(1) out of range, and the
            ' handler logs it.
            Dim strs() As String = Line.Split("=")
            Dim dr As DataRow = dsComp.Tables(0).Rows(0)
            Select Case strs(0).ToLower
                Case "computername"
                    dr("ComputerName") = strs(1)
                    ' Kept for the conflict and success messages shown by ProcessConflict and
                    ' cmdProcess_Click.
                    lblNewComputerName.Text = strs(1)
                Case "assetno"
                    dr("AssetNo") = strs(1)
                Case "machinetype"
                    ' The lookup helpers return 0 when no row matches or the query fails. A SiteID
                    ' or DeptID of 0 is written as NULL by SaveComputerGetSQL.
                    dr("TypeID") = GetTypeID(strs(1))
                Case "site"
                    dr("SiteID") = GetSiteID(strs(1))
                Case "department"
                    dr("DeptID") = GetDeptID(strs(1))
                Case "user"
                    dr("UserName") = strs(1)
                Case "model"
                    dr("Model") = strs(1)
                Case "make"
                    dr("Make") = strs(1)
                Case "serialno"
                    dr("SerialNo") = strs(1)
                    lblNewSerialNo.Text = strs(1)
                Case "ram"
                    dr("Memory") = strs(1)
                Case "ip"
                    dr("IP") = strs(1)
                Case "os"
                    ' Trim runs before Replace, so "X Terminal Server" becomes "X " with a
                    ' trailing space. SaveComputerGetSQL trims again when writing the column.
                    dr("OS") = strs(1).Trim.Replace("Terminal Server", "")
                Case "osversion"
                    dr("Version") = strs(1)
                Case "build"
                    dr("Build") = strs(1)
                Case "platformid"
                    ' Zero, negative or non-numeric text leaves the field at its previous value.
                    If IsNumeric(strs(1)) AndAlso Integer.Parse(strs(1)) > 0 Then PlatformID = strs(1)
                Case "major"
                    If IsNumeric(strs(1)) AndAlso Integer.Parse(strs(1)) > 0 Then Major = strs(1)
                Case "minor"
                    If IsNumeric(strs(1)) AndAlso Integer.Parse(strs(1)) > 0 Then Minor = strs(1)
                Case "productsuite"
                    ProductSuite = strs(1).Trim.Replace("Terminal Server", "")
                Case "servicepack"
                    dr("ServicePack") = strs(1)
                Case "language"
                    dr("Language") = strs(1)
                Case "biosversion"
                    dr("BIOSVersion") = strs(1)
                Case "biosdate"
                    ' A value that IsDate rejects leaves BIOSDate as DBNull, which
                    ' SaveComputerGetSQL writes as NULL.
                    If IsDate(strs(1)) Then dr("BIOSDate") = strs(1)
            End Select
        Catch ex As Exception
            ' A failure here does not stop the import: the read loop in cmdImport_Click carries on
            ' with the next line.
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Appends the whole line as one CPU description, keeping file order.
    ''' </summary>
    Private Sub BuildCPU(ByVal Line As String)
        Try
            If CPU Is Nothing Then
                ReDim CPU(0)
                CPU(0) = Line
            Else
                ' Grows the array by one slot. With Length 2, ReDim Preserve CPU(2) gives three
                ' slots, and the line goes to index 2.
                ReDim Preserve CPU(CPU.Length)
                CPU(CPU.Length - 1) = Line
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Parses one drive line of the form "C:","Fixed","100","50" into a new dsDrives row.
    ''' </summary>
    Private Sub BuildDrives(ByVal Line As String)
        Try
            ' Each "," between quotes becomes "|", and cutting the first and last characters (the
            ' outer quotes) then gives C:|Fixed|100|50. A comma inside a value survives, because
            ' only the quote-comma-quote sequence is replaced.
            Line = Line.Replace(""",""", "|")
            Line = Line.Substring(1)
            Line = Line.Substring(0, Line.Length - 1)

            ' Fewer than four fields puts an index out of range. The row is then never added,
            ' because Rows.Add comes after the assignments.
            Dim strs() As String = Line.Split("|")
            Dim dr As DataRow = dsDrives.Tables(0).NewRow
            With dr
                .Item("Drive") = strs(0)
                .Item("DriveType") = strs(1)
                .Item("TotalSpace") = strs(2)
                .Item("AvailableSpace") = strs(3)
            End With
            dsDrives.Tables(0).Rows.Add(dr)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps only the first quoted field, the adapter name: "NIC1","x" becomes NIC1|x, and NIC1 is
    ''' stored.
    ''' </summary>
    Private Sub BuildNIC(ByVal Line As String)
        Try
            Line = Line.Replace(""",""", "|")
            Line = Line.Substring(1)
            Line = Line.Substring(0, Line.Length - 1)

            ' A line with a single field has no "|", so IndexOf returns -1 and Substring throws.
            ' The handler logs it and no name is added.
            Dim NICName As String = Line.Substring(0, Line.IndexOf("|"))
            If NIC Is Nothing Then
                ReDim NIC(0)
                NIC(0) = NICName
            Else
                ReDim Preserve NIC(NIC.Length)
                NIC(NIC.Length - 1) = NICName
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Parses lines of the form Category="Brand","Description","Serial". The text before "="
    ''' becomes Cat, and the quoted list fills the other three columns. For Mouse="B","USB
    ''' mouse","S1" the row holds Cat Mouse, Brand B, Description USB mouse and SerialNo S1.
    ''' </summary>
    Private Sub BuildPeripherals(ByVal Line As String)
        Try
            Dim strs() As String = Line.Split("=")
            Dim dr As DataRow = dsAcc.Tables(0).NewRow
            With dr
                .Item("Cat") = strs(0)
                ' Line is reused to hold the quoted part; the With block only names dr.
                Line = strs(1)
            End With

            Line = Line.Replace(""",""", "|")
            Line = Line.Substring(1)
            Line = Line.Substring(0, Line.Length - 1)
            strs = Line.Split("|")
            With dr
                .Item("Brand") = strs(0)
                .Item("Description") = strs(1)
                .Item("SerialNo") = strs(2)
            End With

            dsAcc.Tables(0).Rows.Add(dr)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Builds a display OS name from PlatformID, Major and Minor and overwrites the OS column with
    ''' it. Combinations not listed keep the OS text that came from the file.
    ''' </summary>
    Private Sub BuildPlatform()
        Select Case PlatformID
            Case 1
                If Major = 4 Then
                    Select Case Minor
                        Case 0
                            dsComp.Tables(0).Rows(0)("OS") = "Windows 95 "
                        Case 10
                            dsComp.Tables(0).Rows(0)("OS") = "Windows 98 "
                        Case 90
                            dsComp.Tables(0).Rows(0)("OS") = "Windows Me "
                    End Select
                End If
            ' For the NT family the product suite is appended and the result trimmed, so 2/5/1
            ' with suite "Professional" gives "Windows XP Professional". The Win9x names keep
            ' their trailing space.
            Case 2
                Select Case Major
                    Case 3
                        dsComp.Tables(0).Rows(0)("OS") = "Windows NT 3.51 "
                    Case 4
                        dsComp.Tables(0).Rows(0)("OS") = "Windows NT 4.0 "
                    Case 5
                        Select Case Minor
                            Case 0
                                dsComp.Tables(0).Rows(0)("OS") = "Windows 2000 "
                            Case 1
                                dsComp.Tables(0).Rows(0)("OS") = "Windows XP "
                            Case 2
                                dsComp.Tables(0).Rows(0)("OS") = "Windows 2003 "
                        End Select
                End Select

                dsComp.Tables(0).Rows(0)("OS") &= ProductSuite

                dsComp.Tables(0).Rows(0)("OS") = _
                    dsComp.Tables(0).Rows(0)("OS").Trim
        End Select
    End Sub
    ''' <summary>
    ''' Parses a "Name","Version" line into dsSoftware. It resolves the name to a SoftwareID and
    ''' adds the name to the Software catalogue when it is not there yet.
    ''' </summary>
    Private Sub BuildSoftware(ByVal Line As String)
        Try
            Line = Line.Replace(""",""", "|")
            Line = Line.Substring(1)
            Line = Line.Substring(0, Line.Length - 1)

            Dim strs() As String = Line.Split("|")

            Dim dr As DataRow = dsSoftware.Tables(0).NewRow
            dr.Item("SoftwareID") = GetSoftwareID(strs(0))
            dr.Item("Description") = strs(0)
            ' A blank version leaves the column DBNull, which SaveSoftware writes as NULL.
            If strs(1).Trim <> "" Then dr.Item("Version") = strs(1)
            dsSoftware.Tables(0).Rows.Add(dr)

            ' The row is already in the table, so the ID that SaveSoftware writes into dr is the
            ' one SaveAndRemoveComputerSoftware later links. GetSoftwareID also returns 0 after a
            ' failed query, which leads to an insert as well.
            If dr.Item("SoftwareID") = 0 Then SaveSoftware(dr)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the License object allows one more computer. SysLog is preset to a Scan
    ''' entry so that both failure paths only append their reason before writing it. Because this
    ''' function sets Category, UserName and Details itself, any Details built before the call are
    ''' replaced.
    ''' </summary>
    Private Function CheckLicense() As Boolean
        With SysLog
            .Category = SysLogCategory.Scan
            .UserName = "系统"
            .Details = "扫瞄计算机失败。"
        End With

        Try
            Dim Lic As New License()
            If Not Lic.Validate() Then
                ' Used + 1 counts the computer being imported: with Used 10 and Authorized 10, the
                ' message reports 11 against 10.
                Dim msg As String = "计算机数量 (" & CStr(Lic.Used + 1) & _
                    ") 超过已购买用戶证 (" & CStr(Lic.Authorized) & ") 数量。"
                lblErrorMsg.Text &= msg
                SysLog.Details &= msg
                SysLog.Append()
                Return False
            End If
            Return True
        Catch ex As Exception
            SysLog.Details &= ex.Message
            SysLog.Append()
        End Try
    End Function
    ''' <summary>
    ''' Returns the ComputerPeripheralID that links PeripheralID to the current computer, or 0 when
    ''' there is none or the query fails. It reads the computer's ID from dsComp, so it can only
    ''' find links after SaveComputer has given the row its ID.
    ''' </summary>
    Private Function ComputerPeripheralExists( _
        ByVal PeripheralID As Integer) As Integer
        Try
            Dim sql As String
            sql = "SELECT ComputerPeripheralID FROM ComputerPeripherals WHERE "
            sql &= "PeripheralID = " & CStr(PeripheralID) & " AND "
            sql &= "ComputerID = " & dsComp.Tables(0).Rows(0)("ComputerID")
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return CInt(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Builds the dsAcc table in memory with string columns. The names Brand, Cat, Description and
    ''' SerialNo must match what BuildPeripherals writes and the column aliases of the peripheral
    ''' query in ProcessConflict.
    ''' </summary>
    Private Sub GetAccDS()
        Dim ds As New DataSet
        Dim dt As New DataTable

        dt.Columns.Add("Brand", Type.GetType("System.String"))
        dt.Columns.Add("Cat", Type.GetType("System.String"))
        dt.Columns.Add("Description", Type.GetType("System.String"))
        dt.Columns.Add("SerialNo", Type.GetType("System.String"))

        ds.Tables.Add(dt)
        dsAcc = ds
    End Sub
    ''' <summary>
    ''' Returns the BrandID for the trimmed name, or 0 when none matches or the query fails;
    ''' SaveAndRemovePeripherals then creates the brand with SaveBrand. GetCatID follows the same
    ''' rule for categories.
    ''' </summary>
    Private Function GetBrandID(ByVal Brand As String) As Integer
        Try
            Dim sql As String = "SELECT BrandID FROM Brands " & _
                "WHERE Brand = '" & Brand.Trim.Replace("'", "''") & "'"
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return CInt(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Function GetCatID(ByVal Cat As String) As Integer
        Try
            Dim sql As String = "SELECT CatID FROM Cats " & _
                "WHERE Category = '" & Cat.Trim.Replace("'", "''") & "'"
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return CInt(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Returns the first Computers row whose name equals the trimmed argument, or Nothing when
    ''' there is none or the query fails. Save uses it both for the plain name and for the
    ''' name-serial form.
    ''' </summary>
    Private Function GetComputer(ByVal ComputerName As String) As DataRow
        Try
            Dim sql As String = "SELECT * FROM Computers "
            sql &= "WHERE ComputerName = '" & _
                ComputerName.Trim.Replace("'", "''") & "'"
            Dim ds As DataSet = objHelp.GetDataSet(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0)
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Function GetComputerBySerialNo(ByVal SerialNo As String) As DataRow
        Try
            ' A blank serial returns Nothing without querying, so an empty SerialNo never matches
            ' a stored blank one.
            If SerialNo.Trim = "" Then Exit Function
            Dim sql As String = "SELECT * FROM Computers "
            sql &= "WHERE SerialNo = '" & _
                SerialNo.Trim.Replace("'", "''") & "'"
            Dim ds As DataSet = objHelp.GetDataSet(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0)
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' The ID -99999 is chosen so that no row is expected to match. The result is an empty table
    ''' with the Computers columns, into which cmdImport_Click adds the working row.
    ''' </summary>
    Private Sub GetComputerDS()
        Try
            Dim sql As String = "SELECT * FROM Computers WHERE ComputerID = -99999"
            dsComp = objHelp.GetDataSet(sql)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the DeptID as a Byte. An ID above 255 makes CByte throw, and after logging the
    ''' function returns 0, as it does when the name is not found. GetSiteID works the same way.
    ''' </summary>
    Private Function GetDeptID(ByVal Dept As String) As Byte
        Try
            Dim sql As String = "SELECT DeptID FROM Depts WHERE DeptName = '" & Dept.Replace("'", "''") & "' "
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return CByte(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Fills the dsDrives field with an empty table shaped like Drives, the same way GetComputerDS
    ''' fills dsComp.
    ''' </summary>
    Private Function GetDrivesDS() As DataSet
        Try
            Dim sql As String = "SELECT * FROM Drives WHERE ComputerID = -9999"
            dsDrives = objHelp.GetDataSet(sql)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' A peripheral is identified by brand, category and trimmed description together. A result of
    ''' 0 means none matched or the query failed, and SavePeripheral then creates the peripheral.
    ''' </summary>
    Private Function GetPeripheral( _
        ByVal BrandID As Integer, ByVal CatID As Integer, ByVal Description As String) As Integer
        Try
            Dim sql As String = "SELECT PeripheralID FROM Peripherals WHERE "
            sql &= "BrandID = " & CStr(BrandID) & " AND "
            sql &= "CatID = " & CStr(CatID) & " AND "
            sql &= "Description = '" & Description.Trim.Replace("'", "''") & "'"
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return Rows(0).Item(0)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Function GetSiteID(ByVal Site As String) As Byte
        Try
            Dim sql As String = "SELECT SiteID FROM Sites WHERE SiteName = '" & Site.Replace("'", "''") & "' "
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return CByte(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Sub GetSoftwareDS()
        Try
            Dim sql As String = "SELECT * FROM Software WHERE SoftwareID = -9999"
            dsSoftware = objHelp.GetDataSet(sql)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' The N prefix matches the Unicode literal that SaveSoftware uses, so names stored there are
    ''' found again here.
    ''' </summary>
    Private Function GetSoftwareID(ByVal Name As String) As Integer
        Try
            Dim sql As String = "SELECT SoftwareID FROM Software " & _
                "WHERE Description = N'" & Name.Trim.Replace("'", "''") & "'"
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count > 0 Then Return CInt(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Maps the machine type text to 1, 2 or 3 (anything else to 1) and confirms that the ID exists
    ''' in MachineTypes. "Server" gives 2 when that row exists and 1 when it does not; a failed
    ''' query returns 0.
    ''' </summary>
    Private Function GetTypeID(ByVal TypeName As String) As Byte
        Try
            Dim sql As String = "SELECT TypeID FROM MachineTypes WHERE TypeID = "
            Select Case TypeName.ToLower
                Case "workstation"
                    sql &= CStr(1)
                Case "server"
                    sql &= CStr(2)
                Case "domain controller"
                    sql &= CStr(3)
                Case Else
                    sql &= CStr(1)
            End Select
            Dim Rows As DataRowCollection = objHelp.GetDataSet(sql).Tables(0).Rows
            If Rows.Count = 0 Then Return 1
            Return CByte(Rows(0).Item(0))
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' True when the current computer already has a NIC row with this name. It queries the table on
    ''' every call, so rows inserted earlier in the same SaveAndRemoveNIC run are seen.
    ''' </summary>
    Private Function NICExists(ByVal Name As String) As Boolean
        Try
            Dim sql As String = "SELECT NICID FROM NIC "
            sql &= "WHERE NICName = '" & Name.Replace("'", "''") & "' AND "
            sql &= "ComputerID = " & dsComp.Tables(0).Rows(0)("ComputerID")
            Return objHelp.GetDataSet(sql).Tables(0).Rows.Count > 0
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Merges the record that Save inserted under the name-serial name back into the record found
    ''' by name. It reloads the inserted record and its child rows by ID, points the computer row at
    ''' the original ID and name, saves everything over the original, and deletes the inserted
    ''' Computers row. It runs on a later postback, so every value comes from the database and the
    ''' labels.
    ''' </summary>
    Private Sub ProcessConflict()
        Try
            ' Parsing first means that an empty or non-numeric label throws before any SQL is
            ' built, and the handler reports it.
            Dim NewComputerID As String = CStr(Integer.Parse(lblNewComputerID.Text))
            Dim OrgComputerID As String = CStr(Integer.Parse(lblOrgComputerID.Text))
            Dim sql As String = "SELECT * FROM Computers WHERE ComputerID = " & _
                NewComputerID
            dsComp = objHelp.GetDataSet(sql)
            sql = "SELECT * FROM Computers WHERE ComputerID = " & _
                OrgComputerID
            Dim OldDs As DataSet = objHelp.GetDataSet(sql)
            With dsComp.Tables(0)
                ' When the inserted record no longer exists, only the import message is shown and
                ' nothing is merged.
                If .Rows.Count = 0 Then
                    lblErrorMsg.Text = "计算机纪录 '" & lblNewComputerName.Text & _
                        "' 导入成功"
                    Exit Sub
                End If

                If OldDs.Tables(0).Rows.Count > 0 Then
                    With dsComp.Tables(0).Rows(0)
                        ' With a nonzero ComputerID, SaveComputer builds an UPDATE on the original
                        ' record. The original therefore keeps its ID and name and takes the other
                        ' imported values.
                        .Item("ComputerID") = OldDs.Tables(0).Rows(0)("ComputerID")
                        .Item("ComputerName") = OldDs.Tables(0).Rows(0)("ComputerName")
                        .AcceptChanges()
                    End With
                    dsComp.AcceptChanges()

                    Dim i As Integer
                    sql = "SELECT * FROM CPUs WHERE ComputerID = " & _
                        NewComputerID
                    ' CPU is Nothing at the start of this request. It is filled only when the
                    ' inserted record has CPU rows; otherwise SaveAndRemoveCPU is skipped and the
                    ' original's CPU rows stay as they are.
                    With objHelp.GetDataSet(sql).Tables(0)
                        If .Rows.Count > 0 Then
                            ReDim CPU(.Rows.Count - 1)
                            For i = 0 To .Rows.Count - 1
                                CPU(i) = .Rows(i)("Description")
                            Next
                        End If
                    End With

                    sql = "SELECT * FROM NIC WHERE ComputerID = " & _
                        NewComputerID
                    With objHelp.GetDataSet(sql).Tables(0)
                        If .Rows.Count > 0 Then
                            ReDim NIC(.Rows.Count - 1)
                            For i = 0 To .Rows.Count - 1
                                NIC(i) = .Rows(i)("NICName")
                            Next
                        End If
                    End With

                    ' Software.* supplies SoftwareID and Description, the columns
                    ' SaveAndRemoveComputerSoftware reads from dsSoftware.
                    sql = "SELECT Software.* "
                    sql &= "FROM ComputerSoftware INNER JOIN "
                    sql &= "Software ON ComputerSoftware.SoftwareID = Software.SoftwareID "
                    sql &= "WHERE ComputerID = " & NewComputerID
                    dsSoftware = objHelp.GetDataSet(sql)

                    ' The first selected column is the original ID as a literal.
                    ' SaveAndRemoveDrives reads dsDrives only through the Drive, DriveType,
                    ' TotalSpace and AvailableSpace names.
                    sql = "SELECT " & OrgComputerID & ", Drive, "
                    sql &= "DriveType, TotalSpace, AvailableSpace "
                    sql &= "FROM Drives "
                    sql &= "WHERE ComputerID = " & NewComputerID
                    dsDrives = objHelp.GetDataSet(sql)

                    ' Category is aliased to Cat so that the rows carry the column names
                    ' SaveAndRemovePeripherals reads from dsAcc.
                    sql = "SELECT Brand, Category AS Cat, Description, SerialNo "
                    sql &= "FROM ComputerPeripherals cp INNER JOIN "
                    sql &= "Peripherals p ON cp.PeripheralID = p.PeripheralID INNER JOIN "
                    sql &= "Brands b ON p.BrandID = b.BrandID INNER JOIN "
                    sql &= "Cats c ON p.CatID = c.CatID "
                    sql &= "WHERE cp.ComputerID = " & NewComputerID
                    dsAcc = objHelp.GetDataSet(sql)

                    With ScanLog
                        .ComputerName = dsComp.Tables(0).Rows(0)("ComputerName")
                        .Status = "导入计算机纪录"
                        .UserName = "系统"
                        .Append()
                    End With

                    SaveScanLogItem4Computer(dsComp.Tables(0).Rows(0))

                    ' Same order as in Save: the computer row first, then the child rows keyed by
                    ' its ID.
                    If SaveComputer() Then
                        If dsSoftware.Tables(0).Rows.Count > 0 Then SaveAndRemoveComputerSoftware()
                        If Not CPU Is Nothing Then SaveAndRemoveCPU()
                        If Not NIC Is Nothing Then SaveAndRemoveNIC()
                        If dsDrives.Tables(0).Rows.Count > 0 Then SaveAndRemoveDrives()
                        If dsAcc.Tables(0).Rows.Count > 0 Then SaveAndRemovePeripherals()
                    End If

                    ' Runs after the child rows have been written for the original ID, whether or
                    ' not SaveComputer succeeded.
                    sql = "DELETE FROM Computers WHERE ComputerID = " & _
                        NewComputerID
                    objHelp.Execute(sql)

                    divDecision.Visible = False
                    divImport.Visible = True
                    ' Uses the original name, because the merged record keeps it.
                    If lblErrorMsg.Text = "" Then lblErrorMsg.Text = _
                        "计算机纪录 '" & lblOrgComputerName.Text & "' 修改成功"
                End If
            End With
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub

    '   save methods
    Private Sub Save()
        ' Decides which stored record the import belongs to, sets dsComp's ComputerID (and, on a
        ' clash, its name), then writes the computer and its child rows. A record found by name is
        ' reused when the imported serial is missing or equals the stored one. Otherwise the
        ' import goes to the record named name-serial, or becomes a new record under that name
        ' with the decision panel shown: stored PC01 with ABC plus imported PC01 with XYZ gives a
        ' new PC01-XYZ. With no name match, a serial match is reused when the configuration allows
        ' it.
        Try
            Dim NewComputerDataRow, OldComputerDataRow As DataRow
            NewComputerDataRow = dsComp.Tables(0).Rows(0)

            '   Retrieve Computer Record
            OldComputerDataRow = GetComputer(NewComputerDataRow("ComputerName"))
            ' Filled before the ScanLog entry so that the decision panel can show the original
            ' name and serial.
            If Not OldComputerDataRow Is Nothing Then
                lblOrgComputerName.Text = OldComputerDataRow("ComputerName")
                If Not OldComputerDataRow.IsNull("SerialNo") Then _
                    lblOrgSerialNo.Text = OldComputerDataRow("SerialNo")
            End If

            ' Written with the imported name, before any rename below.
            With ScanLog
                .ComputerName = NewComputerDataRow("ComputerName")
                .Status = "导入计算机纪录"
                .UserName = "系统"
                .Append()
            End With

            ' The original ID is stored even when the import ends up as a new record, so that
            ' ProcessConflict can later merge into it.
            If Not OldComputerDataRow Is Nothing Then
                '   Computer Record Found By Computer Name
                lblOrgComputerID.Text = OldComputerDataRow("ComputerID")

                ' SysLog is filled across the whole matching logic and written once by the Append
                ' at the end of this block.
                With SysLog
                    .Category = SysLogCategory.Scan
                    .UserName = NewComputerDataRow("UserName")
                    .Details = "用戶计算机 " & NewComputerDataRow("ComputerName")
                    .Details &= "扫瞄纪录由计算机"
                    .Details &= Request.UserHostAddress
                    .Details &= "导入"
                    If OldComputerDataRow.IsNull("SerialNo") Then
                        '   Org Serial No is Null, set New Computer ID to Org Computer ID
                        '   To Update
                        If NewComputerDataRow.IsNull("SerialNo") Then
                            ' Neither side has a serial, so the import updates the record found by
                            ' name.
                            NewComputerDataRow("ComputerID") = OldComputerDataRow("ComputerID")
                        Else
                            ' An existing record named name-serial means this machine was imported
                            ' under that name before.
                            Dim NewComputer As DataRow = GetComputer( _
                                NewComputerDataRow("ComputerName") & _
                                "-" & NewComputerDataRow("SerialNo"))
                            If NewComputer Is Nothing Then
                                ' The import will create a new record and so needs a free licence.
                                ' When CheckLicense fails, nothing is saved.
                                If CheckLicense() Then
                                    NewComputerDataRow("ComputerName") = _
                                        NewComputerDataRow("ComputerName") & _
                                        "-" & NewComputerDataRow("SerialNo")
                                    .Details &= vbCrLf
                                    .Details &= "导入的计算机名称及序号与本来的计算机记录产生冲突。"
                                    .Details &= "导入的计算机名称已重新命名为" & _
                                        NewComputerDataRow("ComputerName")

                                    ' Save carries on after this and inserts the renamed record;
                                    ' the user's choice is handled later by cmdProcess_Click.
                                    lblErrorMsg.Text = "导入的计算机名称及序号与本来的计算机记录产生冲突。"
                                    divDecision.Visible = True
                                    divImport.Visible = False

                                Else
                                    Exit Sub
                                End If
                            Else
                                ' The record named name-serial is the one that gets updated.
                                NewComputerDataRow("ComputerID") = NewComputer("ComputerID")
                            End If
                        End If
                    Else
                        If NewComputerDataRow.IsNull("SerialNo") Then
                            ' A missing imported serial updates the record found by name.
                            NewComputerDataRow("ComputerID") = OldComputerDataRow("ComputerID")
                        Else
                            ' Serials are compared trimmed and upper-cased, so "abc " and "ABC"
                            ' count as equal.
                            If Convert.ToString(NewComputerDataRow("SerialNo")).Trim.ToUpper <> _
                                Convert.ToString(OldComputerDataRow("SerialNo")).Trim.ToUpper Then
                                Dim NewComputer As DataRow = _
                                    GetComputer(NewComputerDataRow("ComputerName") _
                                    & "-" & NewComputerDataRow("SerialNo"))
                                If NewComputer Is Nothing Then
                                    If CheckLicense() Then
                                        NewComputerDataRow("ComputerName") = _
                                            NewComputerDataRow("ComputerName") & _
                                            "-" & NewComputerDataRow("SerialNo")
                                        .Details &= vbCrLf
                                        .Details &= "导入的计算机名称及序号与本来的计算机记录产生冲突。"
                                        .Details &= "导入的计算机名称已重新命名为" & _
                                            NewComputerDataRow("ComputerName")

                                        lblErrorMsg.Text = "导入的计算机名称及序号与本来的计算机记录产生冲突。"
                                        divDecision.Visible = True
                                        divImport.Visible = False
                                    Else
                                        Exit Sub
                                    End If
                                Else
                                    NewComputerDataRow("ComputerID") = NewComputer("ComputerID")
                                    ' The name is copied as well, so the UPDATE keeps the
                                    ' name-serial form of that record.
                                    NewComputerDataRow("ComputerName") = NewComputer("ComputerName")
                                End If
                            Else
                                NewComputerDataRow("ComputerID") = OldComputerDataRow("ComputerID")
                            End If
                        End If
                    End If
                    ' Reached in every path of this branch except a failed licence check.
                    .Append()
                End With

            Else
                '   computer record by name does not exist
                If CheckLicense() Then
                    ' The configured value must be text that Convert.ToBoolean accepts, such as
                    ' True or False; any other text throws into Save's handler.
                    If Convert.ToBoolean(objHelp.GetDefaultValue(Config.FindComputerNameBySerialNo)) Then
                        '   Search for Computer Name by Serial No
                        OldComputerDataRow = GetComputerBySerialNo(dsComp.Tables(0).Rows(0)("SerialNo"))
                        ' A record with the same serial but a different name is updated, which
                        ' renames it to the imported name; the log entry records both names.
                        If Not OldComputerDataRow Is Nothing Then
                            NewComputerDataRow("ComputerID") = OldComputerDataRow("ComputerID")
                            With SysLog
                                .Category = SysLogCategory.Scan
                                .UserName = "系统"
                                .Details = "计算机名称 "
                                .Details &= "(序号'" & dsComp.Tables(0).Rows(0)("SerialNo") & "') "
                                .Details &= "由 '" & OldComputerDataRow("ComputerName") & "' "
                                .Details &= "重新命名为 '" & dsComp.Tables(0).Rows(0)("ComputerName") & "'."
                                .Append()
                            End With
                        End If
                    End If
                Else
                    ' The licence count is exceeded, so nothing is saved; CheckLicense has already
                    ' reported it.
                    Exit Sub
                End If
            End If

            ' Must run before SaveComputer. For a new computer ComputerID is still 0, which
            ' selects the new-computer log branch that ignores the Nothing row. Once SaveComputer
            ' sets the ID, the comparison branch would read the row instead.
            SaveScanLogItem4Computer(OldComputerDataRow)

            ' Child rows are written only after the computer row has been saved and has an ID.
            ' Each section is synced only when the file supplied data for it.
            If SaveComputer() Then
                If dsSoftware.Tables(0).Rows.Count > 0 Then SaveAndRemoveComputerSoftware()
                If Not CPU Is Nothing Then SaveAndRemoveCPU()
                If Not NIC Is Nothing Then SaveAndRemoveNIC()
                If dsDrives.Tables(0).Rows.Count > 0 Then SaveAndRemoveDrives()
                If dsAcc.Tables(0).Rows.Count > 0 Then SaveAndRemovePeripherals()
            End If

            ' A conflict or error message set earlier is kept instead of the success text.
            If lblErrorMsg.Text = "" Then
                lblErrorMsg.Text = "计算机 '" & dsComp.Tables(0).Rows(0)("ComputerName") & "' "
                lblErrorMsg.Text &= "扫瞄纪录导入成功."
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Syncs the current computer's ComputerSoftware links with dsSoftware by SoftwareID, in two
    ''' passes. Imported items without a link are inserted, and stored links absent from the import
    ''' are deleted: with stored {5, 7} and imported {5, 9}, 9 is inserted and 7 deleted. Unapproved
    ''' software is logged both when it is found and when it is removed.
    ''' </summary>
    Private Sub SaveAndRemoveComputerSoftware()
        Try
            Dim sql As String = "SELECT ComputerSoftware.*, Approved, Description "
            sql &= "FROM ComputerSoftware INNER JOIN "
            sql &= "Software ON ComputerSoftware.SoftwareID = Software.SoftwareID "
            sql &= "WHERE ComputerID = " & dsComp.Tables(0).Rows(0)("ComputerID")
            Dim ds As DataSet = objHelp.GetDataSet(sql)
            Dim dr1, dr2 As DataRow
            Dim Found As Boolean
            For Each dr1 In dsSoftware.Tables(0).Rows
                Found = False
                For Each dr2 In ds.Tables(0).Rows
                    ' Both IDs go through CStr and Integer.Parse, so values of different numeric
                    ' types compare by number.
                    If Integer.Parse(CStr(dr1.Item("SoftwareID"))) = _
                        Integer.Parse(CStr(dr2.Item("SoftwareID"))) Then
                        If Not dr2.Item("Approved") Then
                            ScanLog.AddItem("发现不允许软件", "", dr1.Item("Description"))
                        End If
                        Found = True
                        Exit For
                    End If
                Next

                ' The stored rows are read once before the loop, so a software listed twice in the
                ' file without an existing link gets two INSERTs.
                If Not Found Then
                    sql = "INSERT INTO ComputerSoftware (ComputerID, SoftwareID) "
                    sql &= "VALUES ("
                    sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                    sql &= dr1.Item("SoftwareID")
                    sql &= ")"
                    objHelp.Execute(sql)
                End If
            Next

            For Each dr1 In ds.Tables(0).Rows
                Found = False
                For Each dr2 In dsSoftware.Tables(0).Rows
                    If Integer.Parse(CStr(dr2.Item("SoftwareID"))) = _
                        Integer.Parse(CStr(dr1.Item("SoftwareID"))) Then
                        Found = True
                        Exit For
                    End If
                Next

                If Not Found Then
                    If Not dr1.Item("Approved") Then
                        ScanLog.AddItem("不允许软件已经移除", "", dr1.Item("Description"))
                    End If
                    sql = "DELETE FROM ComputerSoftware WHERE "
                    sql &= "ComputerID = " & dr1.Item("ComputerID") & " AND "
                    sql &= "SoftwareID = " & dr1.Item("SoftwareID")
                    objHelp.Execute(sql)
                End If
            Next

        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Syncs the CPUs table with the CPU array. With no stored rows, every CPU line is inserted.
    ''' When the first stored description equals CPU(0), the rows are rewritten only if the counts
    ''' differ; otherwise all stored rows are deleted and reinserted. With two stored "CPU-A" rows,
    ''' importing two "CPU-A" lines changes nothing, while four such lines replace them with four
    ''' rows.
    ''' </summary>
    Private Sub SaveAndRemoveCPU()
        Try
            Dim sql As String = "SELECT * FROM CPUs WHERE ComputerID = " & _
                dsComp.Tables(0).Rows(0)("ComputerID")
            Dim ds As DataSet = objHelp.GetDataSet(sql)

            ' With no CPU lines, every stored row is deleted by its CPUID.
            If CPU Is Nothing Then
                Dim dr As DataRow
                For Each dr In ds.Tables(0).Rows
                    sql = "DELETE FROM CPUs WHERE CPUID = " & dr("CPUID")
                    objHelp.Execute(sql)
                Next
            Else
                Dim i, rid As Integer
                If ds.Tables(0).Rows.Count = 0 Then
                    For i = 0 To CPU.Length - 1
                        ' A fresh ID is taken from GetNextID for each insert, before the row is
                        ' written.
                        rid = objHelp.GetNextID("CPUs", "CPUID", 1, 1)
                        sql = "INSERT INTO CPUs (CPUID, ComputerID, Description) "
                        sql &= "VALUES ("
                        sql &= CStr(rid) & ", "
                        sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                        sql &= "'" & CPU(i).Replace("'", "''") & "'"
                        sql &= ")"
                        objHelp.Execute(sql)
                    Next
                Else
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    ' Only the first stored row and CPU(0) are compared; when the counts are
                    ' equal, the stored rows are kept as they are.
                    If CPU(0) = dr("Description") Then
                        If CPU.Length <> ds.Tables(0).Rows.Count Then
                            sql = "DELETE FROM CPUs WHERE ComputerID = " & _
                                dsComp.Tables(0).Rows(0)("ComputerID")
                            objHelp.Execute(sql)

                            For i = 0 To CPU.Length - 1
                                rid = objHelp.GetNextID("CPUs", "CPUID", 1, 1)
                                sql = "INSERT INTO CPUs (CPUID, ComputerID, Description) "
                                sql &= "VALUES ("
                                sql &= CStr(rid) & ", "
                                sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                                sql &= "'" & CPU(i).Replace("'", "''") & "'"
                                sql &= ")"
                                objHelp.Execute(sql)
                            Next
                        End If
                    Else
                        sql = "DELETE FROM CPUs WHERE ComputerID = " & _
                            dsComp.Tables(0).Rows(0)("ComputerID")
                        objHelp.Execute(sql)

                        For i = 0 To CPU.Length - 1
                            rid = objHelp.GetNextID("CPUs", "CPUID", 1, 1)
                            sql = "INSERT INTO CPUs (CPUID, ComputerID, Description) "
                            sql &= "VALUES ("
                            sql &= CStr(rid) & ", "
                            sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                            sql &= "'" & CPU(i).Replace("'", "''") & "'"
                            sql &= ")"
                            objHelp.Execute(sql)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Syncs the Drives rows, keyed by drive name: matching drives are updated, new ones inserted,
    ''' and stored drives absent from the import deleted. Stored C: and D: with imported C: and E:
    ''' updates C:, inserts E: and deletes D:. Sizes are written as quoted text, exactly as they
    ''' came from the file.
    ''' </summary>
    Private Sub SaveAndRemoveDrives()
        Try
            Dim sql As String = "SELECT * FROM Drives WHERE ComputerID = " & _
                dsComp.Tables(0).Rows(0)("ComputerID")
            Dim ds As DataSet = objHelp.GetDataSet(sql)
            Dim dr1, dr2 As DataRow
            Dim Found As Boolean
            For Each dr1 In dsDrives.Tables(0).Rows
                Found = False
                For Each dr2 In ds.Tables(0).Rows
                    If dr1.Item("Drive") = dr2.Item("Drive") Then
                        sql = "Update Drives SET "
                        sql &= "DriveType = '" & Convert.ToString(dr1("DriveType")).Replace("'", "''") & "', "
                        sql &= "TotalSpace = '" & Convert.ToString(dr1("TotalSpace")).Replace("'", "''") & "', "
                        sql &= "AvailableSpace = '" & Convert.ToString(dr1("AvailableSpace")).Replace("'", "''") & "' "
                        sql &= "WHERE Drive = '" & Convert.ToString(dr1("Drive")).Replace("'", "''") & "' AND "
                        sql &= "ComputerID = " & dsComp.Tables(0).Rows(0)("ComputerID")
                        objHelp.Execute(sql)
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    sql = "INSERT INTO Drives (Drive, ComputerID, DriveType, TotalSpace, AvailableSpace) "
                    sql &= "VALUES ("
                    sql &= "'" & Convert.ToString(dr1("Drive")).Replace("'", "''") & "', "
                    sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                    sql &= "'" & Convert.ToString(dr1("DriveType")).Replace("'", "''") & "', "
                    sql &= "'" & Convert.ToString(dr1("TotalSpace")).Replace("'", "''") & "', "
                    sql &= "'" & Convert.ToString(dr1("AvailableSpace")).Replace("'", "''") & "'"
                    sql &= ")"
                    objHelp.Execute(sql)
                End If
            Next

            ' This pass runs over the rows read before the first pass, so drives inserted just now
            ' are never candidates for deletion.
            For Each dr1 In ds.Tables(0).Rows
                Found = False
                For Each dr2 In dsDrives.Tables(0).Rows
                    If dr2.Item("Drive") = dr1.Item("Drive") Then
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    sql = "DELETE FROM Drives WHERE "
                    sql &= "ComputerID = " & CStr(CInt(dr1.Item("ComputerID"))) & " AND "
                    sql &= "Drive = '" & Convert.ToString(dr1.Item("Drive")).Replace("'", "''") & "' "
                    objHelp.Execute(sql)
                End If
            Next
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Syncs the NIC rows by adapter name only. Names not yet stored are inserted, and stored names
    ''' missing from the import are deleted; nothing is updated, because the name is the only value
    ''' kept.
    ''' </summary>
    Private Sub SaveAndRemoveNIC()
        Try
            Dim i, rid As Integer
            Dim sql As String = "SELECT * FROM NIC WHERE ComputerID = " & _
                dsComp.Tables(0).Rows(0)("ComputerID")
            Dim ds As DataSet = objHelp.GetDataSet(sql)

            If NIC Is Nothing Then
                Dim dr As DataRow
                For Each dr In ds.Tables(0).Rows
                    sql = "DELETE FROM NIC WHERE NICID = " & dr("NICID")
                    objHelp.Execute(sql)
                Next
            Else
                Dim Found As Boolean
                If ds.Tables(0).Rows.Count = 0 Then
                    For i = 0 To NIC.Length - 1
                        ' NICExists queries the table live, so a name listed twice in the file is
                        ' inserted only once.
                        If Not NICExists(NIC(i)) Then
                            rid = objHelp.GetNextID("NIC", "NICID", 1, 1)
                            sql = "INSERT INTO NIC (NICID, ComputerID, NICName) "
                            sql &= "VALUES ("
                            sql &= CStr(rid) & ", "
                            sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                            sql &= "'" & NIC(i).Replace("'", "''") & "'"
                            sql &= ")"
                            objHelp.Execute(sql)
                        End If
                    Next
                Else
                    '   Change or insert
                    For i = 0 To NIC.Length - 1
                        Found = False
                        For Each dr As DataRow In ds.Tables(0).Rows
                            If NIC(i) = dr("NICName") Then
                                Found = True
                                Exit For
                            End If
                        Next

                        If Not Found Then
                            If Not NICExists(NIC(i)) Then
                                rid = objHelp.GetNextID("NIC", "NICID", 1, 1)
                                sql = "INSERT INTO NIC (NICID, ComputerID, NICName) "
                                sql &= "VALUES ("
                                sql &= CStr(rid) & ", "
                                sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
                                sql &= "'" & NIC(i).Replace("'", "''") & "'"
                                sql &= ")"
                                objHelp.Execute(sql)
                            End If
                        End If
                    Next

                    '   remove
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Found = False
                        For i = 0 To NIC.Length - 1
                            If NIC(i) = dr("NICName") Then
                                Found = True
                                Exit For
                            End If
                        Next

                        If Not Found Then
                            sql = "DELETE FROM NIC WHERE "
                            sql &= "NICID = " & dr("NICID")
                            objHelp.Execute(sql)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' For each imported peripheral, finds or creates the brand, category and peripheral rows. It
    ''' then updates the serial of an existing link to this computer, or creates a new link. There
    ''' is no removal pass, so links no longer listed in the file stay stored.
    ''' </summary>
    Private Sub SaveAndRemovePeripherals()
        Try
            Dim BrandID, CatID, PerID, CPerID As Integer
            Dim sql As String = "SELECT * FROM ComputerPeripherals "
            sql &= "WHERE ComputerID = " & dsComp.Tables(0).Rows(0)("ComputerID")
            Dim ds As DataSet = objHelp.GetDataSet(sql)
            Dim drImport, dr As DataRow
            Dim Found As Boolean
            For Each drImport In dsAcc.Tables(0).Rows
                Found = False
                BrandID = GetBrandID(drImport("Brand"))
                ' When SaveBrand fails it returns 0, and that 0 is then used as BrandID for the
                ' peripheral lookup and insert.
                If BrandID = 0 Then BrandID = SaveBrand(drImport("Brand"))

                CatID = GetCatID(drImport("Cat"))
                If CatID = 0 Then CatID = SaveCat(drImport("Cat"))

                PerID = GetPeripheral(BrandID, CatID, drImport("Description"))
                If PerID = 0 Then PerID = SavePeripheral(BrandID, CatID, drImport("Description"))

                ' The loop runs only when the computer already had links; with none stored, every
                ' imported peripheral goes straight to SaveComputerPeripheral. The database lookup
                ' inside the loop decides the match, not the loop's row.
                For Each dr In ds.Tables(0).Rows
                    CPerID = ComputerPeripheralExists(PerID)
                    If CPerID <> 0 Then
                        Dim drStored As DataRow = dr
                        ' The stored row with that link ID is preferred for the serial comparison.
                        ' The current loop row is the fallback when the link was created after ds
                        ' was read, earlier in this same loop.
                        Dim Matches() As DataRow = ds.Tables(0).Select("ComputerPeripheralID = " & CStr(CPerID))
                        If Matches.Length > 0 Then drStored = Matches(0)
                        ' Both sides are compared lowercased through Convert.ToString, so a NULL
                        ' stored serial equals an empty imported one, and "ab" equals "AB".
                        If Convert.ToString(drImport("SerialNo")).ToLower <> _
                            Convert.ToString(drStored("SerialNo")).ToLower Then
                            sql = "UPDATE ComputerPeripherals SET "
                            sql &= "SerialNo = '" & Convert.ToString(drImport("SerialNo")).Replace("'", "''") & "' "
                            sql &= "WHERE ComputerPeripheralID = " & CStr(CPerID)
                            objHelp.Execute(sql)
                        End If
                        Found = True
                        Exit For
                    End If
                Next

                If Not Found Then SaveComputerPeripheral(PerID, drImport("SerialNo"))
            Next

        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a brand under the next BrandID and returns that ID, or 0 when Execute reports
    ''' failure or an exception is caught. SaveCat, SavePeripheral and SaveComputerPeripheral follow
    ''' the same pattern for their tables.
    ''' </summary>
    Private Function SaveBrand(ByVal Brand As String) As Integer
        Try
            Dim rid As Integer = objHelp.GetNextID("Brands", "BrandID", 1, 1)
            Dim sql As String = "INSERT INTO Brands (BrandID, Brand) VALUES ("
            sql &= CStr(rid) & ", "
            sql &= "'" & Brand.Trim.Replace("'", "''") & "'"
            sql &= ")"
            If objHelp.Execute(sql) Then Return rid
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Function SaveCat(ByVal Cat As String) As Integer
        Try
            Dim rid As Integer = objHelp.GetNextID("Cats", "CatID", 1, 1)
            Dim sql As String = "INSERT INTO Cats (CatID, Category) VALUES ("
            sql &= CStr(rid) & ", "
            sql &= "'" & Cat.Trim.Replace("'", "''") & "'"
            sql &= ")"
            If objHelp.Execute(sql) Then Return rid
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Function SaveComputerPeripheral( _
        ByVal PerID As Integer, ByVal SerialNo As String) As Integer
        Try
            Dim rid As Integer = _
                objHelp.GetNextID("ComputerPeripherals", "ComputerPeripheralID", 1, 1)
            Dim sql As String = "INSERT INTO ComputerPeripherals " & _
                "(ComputerPeripheralID, ComputerID, PeripheralID, SerialNo) VALUES ("
            sql &= CStr(rid) & ", "
            sql &= dsComp.Tables(0).Rows(0)("ComputerID") & ", "
            sql &= CStr(PerID) & ", "
            ' A blank serial is stored as NULL rather than as text.
            If SerialNo.Trim = "" Then
                sql &= "NULL"
            Else
                sql &= "'" & SerialNo.Trim.Replace("'", "''") & "'"
            End If
            sql &= ")"
            If objHelp.Execute(sql) Then Return rid
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    Private Function SavePeripheral( _
        ByVal BrandID As Integer, ByVal CatID As Integer, _
        ByVal Description As String) As Integer
        Try
            Dim rid As Integer = objHelp.GetNextID("Peripherals", "PeripheralID", 1, 1)
            Dim sql As String = "INSERT INTO Peripherals (PeripheralID, BrandID, CatID, Description) VALUES ("
            sql &= CStr(rid) & ", "
            sql &= CStr(BrandID) & ", "
            sql &= CStr(CatID) & ", "
            sql &= "'" & Description.Trim.Replace("'", "''") & "'"
            sql &= ")"
            If objHelp.Execute(sql) Then Return rid
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Executes the INSERT or UPDATE from SaveComputerGetSQL and returns True on success. The new
    ''' ID comes back through the ByRef argument and is written into the row only when the row's ID
    ''' was 0, so later child writes use it. The SQL is built outside the Try, so errors while
    ''' building it reach the caller's handler.
    ''' </summary>
    Private Function SaveComputer() As Boolean
        Dim ComputerID As Integer
        Dim sql As String = SaveComputerGetSQL(ComputerID)
        Try
            If objHelp.Execute(sql) Then
                With dsComp.Tables(0).Rows(0)
                    If .Item("ComputerID") = 0 Then .Item("ComputerID") = ComputerID
                End With
                Return True
            End If
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Function
    ''' <summary>
    ''' Builds an INSERT when the row's ComputerID is 0, and an UPDATE of that ID otherwise. The
    ''' INSERT takes a new ID from GetNextID, reports it through ComputerID and lblNewComputerID,
    ''' and turns blank text into NULL. The UPDATE leaves TypeID and DeptID alone and changes
    ''' AssetNo and UserName only when they have a value. It writes the remaining columns every
    ''' time, with SerialNo governed by the OverwriteSerialNo setting.
    ''' </summary>
    Private Function SaveComputerGetSQL(ByRef ComputerID As Integer) As String
        Dim rid As Integer
        Dim SerialNo As String

        With dsComp.Tables(0).Rows(0)
            If .Item("ComputerID") = 0 Then
                rid = objHelp.GetNextID("Computers", "ComputerID", 1, 1)
                ' ProcessConflict reads this label on the next postback to find the record created
                ' here.
                lblNewComputerID.Text = CStr(rid)

                Dim sql As String = "INSERT INTO Computers ("
                sql &= "ComputerID, ComputerName, TypeID, AssetNo, SiteID, DeptID, UserName, Make, Model, SerialNo, "
                sql &= "Memory, IP, OS, Version, Build, ServicePack, Language, StatusID, BIOSVersion, BIOSDate"
                sql &= ") VALUES ("
                sql &= CStr(rid) & ", "
                ' Text goes in as N'' Unicode literals with single quotes doubled, so a'b is
                ' written as N'a''b'.
                sql &= "N'" & Convert.ToString(.Item("ComputerName")).Trim.Replace("'", "''") & "', "
                sql &= .Item("TypeID") & ", "
                If .IsNull("AssetNo") Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("AssetNo")).Trim.Replace("'", "''") & "', "
                End If

                '   SiteID
                If .IsNull("SiteID") Then
                    sql &= "NULL, "
                Else
                    ' A lookup that returned 0 is written as NULL, the same as a null column.
                    If .Item("SiteID") > 0 Then
                        sql &= .Item("SiteID") & ", "
                    Else
                        sql &= "NULL, "
                    End If
                End If

                '   DeptID
                If .IsNull("DeptID") Then
                    sql &= "NULL, "
                Else
                    If .Item("DeptID") > 0 Then
                        sql &= .Item("DeptID") & ", "
                    Else
                        sql &= "NULL, "
                    End If
                End If

                If Convert.ToString(.Item("UserName")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("UserName")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("Make")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("Make")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("Model")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("Model")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("SerialNo")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("SerialNo")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("Memory")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("Memory")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("IP")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("IP")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("OS")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("OS")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("Version")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("Version")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("Build")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("Build")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("ServicePack")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("ServicePack")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("Language")).Trim = "" Then
                    sql &= "NULL,"
                Else
                    sql &= "N'" & Convert.ToString(.Item("Language")).Trim.Replace("'", "''") & "',"
                End If

                ' StatusID is 1 for every new record.
                sql &= CStr(1) & ", "

                If Convert.ToString(.Item("BIOSVersion")).Trim = "" Then
                    sql &= "NULL, "
                Else
                    sql &= "N'" & Convert.ToString(.Item("BIOSVersion")).Trim.Replace("'", "''") & "', "
                End If

                If IsDate(.Item("BIOSDate")) Then
                    ' The date is written as fixed yyyy-MM-dd text, independent of the web
                    ' server's culture settings.
                    sql &= "'" & Convert.ToDateTime(.Item("BIOSDate")).ToString("yyyy-MM-dd") & "'"
                Else
                    sql &= "NULL"
                End If

                sql &= ")"
                ComputerID = rid
                Return sql
            Else
                Dim sql As String = "UPDATE Computers SET "
                sql &= "ComputerName = N'" & Convert.ToString(.Item("ComputerName")).Trim.Replace("'", "''") & "', "

                If Not .IsNull("AssetNo") Then
                    sql &= "AssetNo = N'" & Convert.ToString(.Item("AssetNo")).Trim.Replace("'", "''") & "', "
                End If

                If Convert.ToString(.Item("UserName")).Trim <> "" Then
                    sql &= "UserName = N'" & Convert.ToString(.Item("UserName")).Trim.Replace("'", "''") & "', "
                End If

                '   SiteID
                If .IsNull("SiteID") Then
                    sql &= "SiteID = NULL, "
                Else
                    If .Item("SiteID") > 0 Then
                        sql &= "SiteID = " & .Item("SiteID") & ", "
                    Else
                        sql &= "SiteID = NULL, "
                    End If
                End If

                If .IsNull("Make") Then
                    sql &= "Make = NULL, "
                Else
                    sql &= "Make = N'" & .Item("Make").Trim.Replace("'", "''") & "', "
                End If

                If .IsNull("Model") Then
                    sql &= "Model = NULL, "
                Else
                    sql &= "Model = N'" & .Item("Model").Trim.Replace("'", "''") & "', "
                End If

                ' A null imported serial leaves SerialNo as Nothing, which adds no text when
                ' concatenated.
                If Not .IsNull("SerialNo") Then SerialNo = CStr(.Item("SerialNo")).Replace("'", "''")

                ' With OverwriteSerialNo true, the imported serial always replaces the stored one.
                ' When it is false or empty, the CASE fills the serial only when the stored value
                ' is NULL or blank: stored NULL with imported XYZ gives XYZ, while a stored ABC
                ' stays ABC.
                If objHelp.GetDefaultValue(Config.OverwriteSerialNo) <> "" Then
                    If Convert.ToBoolean(objHelp.GetDefaultValue(Config.OverwriteSerialNo)) Then
                        sql &= "SerialNo = N'" & SerialNo & "', "
                    Else
                        sql &= "SerialNo = CASE "
                        sql &= "WHEN SerialNo IS NULL THEN N'" & SerialNo & "' "
                        sql &= "WHEN RTRIM(SerialNo) = '' THEN N'" & SerialNo & "' "
                        sql &= "ELSE SerialNo "
                        sql &= "END, "
                    End If
                Else
                    sql &= "SerialNo = CASE "
                    sql &= "WHEN SerialNo IS NULL THEN N'" & SerialNo & "' "
                    sql &= "WHEN RTRIM(SerialNo) = '' THEN N'" & SerialNo & "' "
                    sql &= "ELSE SerialNo "
                    sql &= "END, "
                End If

                ' These columns are always overwritten; a blank import writes N'' rather than
                ' NULL.
                sql &= "Memory = N'" & Convert.ToString(.Item("Memory")).Trim.Replace("'", "''") & "', "
                sql &= "IP = N'" & Convert.ToString(.Item("IP")).Trim.Replace("'", "''") & "', "
                sql &= "OS = N'" & Convert.ToString(.Item("OS")).Trim.Replace("'", "''") & "', "
                sql &= "Version = N'" & Convert.ToString(.Item("Version")).Trim.Replace("'", "''") & "', "
                sql &= "Build = N'" & Convert.ToString(.Item("Build")).Trim.Replace("'", "''") & "', "
                sql &= "ServicePack = N'" & Convert.ToString(.Item("ServicePack")).Trim.Replace("'", "''") & "', "
                sql &= "Language = N'" & Convert.ToString(.Item("Language")).Trim.Replace("'", "''") & "', "

                If Convert.ToString(.Item("BIOSVersion")).Trim = "" Then
                    sql &= "BIOSVersion = NULL, "
                Else
                    sql &= "BIOSVersion = N'" & Convert.ToString(.Item("BIOSVersion")).Trim.Replace("'", "''") & "', "
                End If

                If IsDate(.Item("BIOSDate")) Then
                    sql &= "BIOSDate = '" & Convert.ToDateTime(.Item("BIOSDate")).ToString("yyyy-MM-dd") & "' "
                Else
                    sql &= "BIOSDate = NULL "
                End If

                sql &= "WHERE ComputerID = " & .Item("ComputerID")
                Return sql
            End If
        End With
    End Function

    '   ScanLogWriter
    Private Sub SaveScanLogItem4Computer(ByVal row As DataRow)
        ' Adds ScanLog items describing the import. A new computer (ID still 0) gets one item per
        ' main field. An existing one gets a change item, with old and new value, for each field
        ' that differs case-insensitively between row (the stored record) and dsComp's row. For
        ' example, memory stored as 512 and imported as 1024 adds a memory change item with both
        ' values. Nulls count as empty text on both sides.
        Try
            Dim enter As String = vbCrLf
            With dsComp.Tables(0).Rows(0)
                If .Item("ComputerID") = 0 Then
                    ScanLog.AddItem("发现新计算机", "", .Item("ComputerName"))
                    ScanLog.AddItem("最后登入者", "", .Item("UserName"))
                    ScanLog.AddItem("计算机类型", "", .Item("TypeID"))
                    ScanLog.AddItem("制造商", "", .Item("Make"))
                    ScanLog.AddItem("型号", "", .Item("Model"))
                    ScanLog.AddItem("序号", "", .Item("SerialNo"))

                    ScanLog.AddItem("操作系统", "", .Item("OS") & " " & .Item("Version") & " " & _
                        .Item("Build") & " " & .Item("ServicePack"))
                    ScanLog.AddItem("内存", "", .Item("Memory"))
                    ScanLog.AddItem("IP地址", "", .Item("IP"))
                    ScanLog.AddItem("语言", "", .Item("Language"))
                Else
                    Dim dr1, dr2 As String
                    dr1 = ""
                    dr2 = ""

                    '   user name
                    dr1 = IIf(row.IsNull("UserName"), "", row("UserName"))
                    ' The stored name is compared as it is, while the imported one is trimmed
                    ' first.
                    dr2 = IIf(.IsNull("UserName"), "", .Item("UserName"))
                    If Not dr1.ToLower.Equals(dr2.Trim.ToLower) Then
                        ScanLog.AddItem("最后登入者变更", dr1, dr2)
                    End If

                    ' make
                    dr1 = IIf(row.IsNull("Make"), "", row("Make"))
                    dr2 = IIf(.IsNull("Make"), "", .Item("Make"))
                    If dr1.ToLower.Equals(dr2.ToLower) = False Then
                        ScanLog.AddItem("制造商变更", dr1, dr2)
                    End If

                    ' model
                    dr1 = IIf(row.IsNull("Model"), "", row("Model"))
                    dr2 = IIf(.IsNull("Model"), "", .Item("Model"))
                    If dr1.ToLower.Equals(dr2.ToLower) = False Then
                        ScanLog.AddItem("型号变更", dr1, dr2)
                    End If

                    ' serial no.
                    dr1 = IIf(row.IsNull("SerialNo"), "", row("SerialNo"))
                    dr2 = IIf(.IsNull("SerialNo"), "", .Item("SerialNo"))

                    '   record serial number change even if over write serial no. is set to false
                    If dr1.ToLower.Equals(dr2.ToLower) = False Then
                        ScanLog.AddItem("序号变更", dr1, dr2)
                    End If

                    '   os
                    dr1 = IIf(row.IsNull("OS"), "", row("OS"))
                    ' OS, version, build and service pack are joined with spaces, skipping null
                    ' parts, so a change in any of them produces one combined item.
                    dr1 = dr1 & IIf(row.IsNull("Version"), "", " " & row("Version"))
                    dr1 = dr1 & IIf(row.IsNull("Build"), "", " " & row("Build"))
                    dr1 = dr1 & IIf(row.IsNull("ServicePack"), "", " " & row("ServicePack"))

                    dr2 = IIf(.IsNull("OS"), "", .Item("OS"))
                    dr2 = dr2 & IIf(.IsNull("Version"), "", " " & .Item("Version"))
                    dr2 = dr2 & IIf(.IsNull("Build"), "", " " & .Item("Build"))
                    dr2 = dr2 & IIf(.IsNull("ServicePack"), "", " " & .Item("ServicePack"))
                    If Not dr1.ToLower.Equals(dr2.ToLower) Then
                        ScanLog.AddItem("操作系统变更", dr1, dr2)
                    End If

                    ' memory
                    dr1 = IIf(row.IsNull("Memory"), "", row("Memory"))
                    dr2 = IIf(.IsNull("Memory"), "", .Item("Memory"))
                    If dr1.ToLower.Equals(dr2.ToLower) = False Then
                        ScanLog.AddItem("内存变更", dr1, dr2)
                    End If

                    ' ip
                    dr1 = IIf(row.IsNull("IP"), "", row("IP"))
                    dr2 = IIf(.IsNull("IP"), "", .Item("IP"))
                    If dr1.ToLower.Equals(dr2.ToLower) = False Then
                        ScanLog.AddItem("IP地址变更", dr1, dr2)
                    End If

                    ' language
                    dr1 = IIf(row.IsNull("Language"), "", row("Language"))
                    dr2 = IIf(.IsNull("Language"), "", .Item("Language"))
                    If dr1.ToLower.Equals(dr2.ToLower) = False Then
                        ScanLog.AddItem("语言变更", dr1, dr2)
                    End If
                End If
            End With
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a Software catalogue row for a name that GetSoftwareID did not find. The new ID is
    ''' written into dr before the INSERT runs, so the caller's row carries it whatever Execute
    ''' returns.
    ''' </summary>
    Private Sub SaveSoftware(ByVal dr As DataRow)
        Try
            Dim rid As Integer = objHelp.GetNextID("Software", "SoftwareID", 1, 1)
            Dim sql As String = "INSERT INTO Software (SoftwareID, Description, Version) "
            sql &= "VALUES ("
            sql &= CStr(rid) & ", "
            sql &= "N'" & Convert.ToString(dr("Description")).Replace("'", "''") & "', "
            If dr.IsNull("Version") Then
                sql &= "NULL"
            Else
                sql &= "'" & Convert.ToString(dr("Version")).Replace("'", "''") & "'"
            End If
            sql &= ")"
            dr.Item("SoftwareID") = rid
            objHelp.Execute(sql)
        Catch ex As Exception
            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub

#Region " Page Methods "

    ''' <summary>
    ''' Parses the uploaded file section by section and then calls Save. A line in square brackets
    ''' sets the current section; every other non-blank line goes to that section's Build method,
    ''' and lines under unknown sections are ignored. An empty file name ends the handler without
    ''' doing anything.
    ''' </summary>
    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click
        Dim postedFile As HttpPostedFile = txtFile.PostedFile()
        If postedFile.FileName.Equals("") Then Exit Sub

        Dim sr As StreamReader = New StreamReader(postedFile.InputStream)

        Try
            Dim Line As String = sr.ReadLine
            Dim CurrentHeader As String, row As DataRow

            ' The working tables must exist before parsing, because every Build method writes into
            ' them. The single row with ComputerID 0 is the one BuildComputer fills.
            GetComputerDS()
            row = dsComp.Tables(0).NewRow
            row("ComputerID") = 0
            dsComp.Tables(0).Rows.Add(row)

            GetSoftwareDS()
            GetDrivesDS()
            GetAccDS()

            While Not Line Is Nothing
                Line = Line.Trim
                If Line.Length > 0 Then
                    ' "[CPU]" and "[cpu]" both select the CPU section, because the header is
                    ' upper-cased when it is compared.
                    If Line.Substring(0, 1) = "[" And Line.Substring(Line.Length - 1, 1) = "]" Then
                        CurrentHeader = Line
                    Else
                        ' A data line before the first header leaves CurrentHeader as Nothing, so
                        ' ToUpper throws and the handler below stops the import before Save.
                        Select Case CurrentHeader.ToUpper
                            Case "[COMPUTER]"
                                BuildComputer(Line)
                            Case "[CPU]"
                                BuildCPU(Line)
                            Case "[NIC]"
                                BuildNIC(Line)
                            Case "[DRIVES]"
                                BuildDrives(Line)
                            Case "[PERIPHERALS]"
                                BuildPeripherals(Line)
                            Case "[SOFTWARE]"
                                BuildSoftware(Line)
                        End Select
                    End If
                End If
                Line = sr.ReadLine
            End While
            ' The reader is closed before saving; the catch closes it when parsing fails.
            sr.Close()

            Save()
        Catch ex As Exception
            sr.Close()

            SysLog.Category = SysLogCategory.Error
            SysLog.UserName = "系统"
            SysLog.Details = ex.Message & vbCrLf & ex.StackTrace
            SysLog.Append()

            lblErrorMsg.Text = ex.Message & "<br>" & _
                ex.StackTrace.Replace(vbCrLf, "<br>")
        End Try
    End Sub
    ''' <summary>
    ''' The second radio item merges the renamed record into the original through ProcessConflict.
    ''' Any other choice keeps the renamed record and only reports success. Both paths return to the
    ''' import panel.
    ''' </summary>
    Private Sub cmdProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProcess.Click
        If rdoChoice.Items(1).Selected Then
            ProcessConflict()

            divImport.Visible = True
            divDecision.Visible = False
        Else
            lblErrorMsg.Text = "计算机'" & lblNewComputerName.Text & "'导入成功"

            divImport.Visible = True
            divDecision.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' On a postback, Load runs before the button handlers, so the helper and both log writers
    ''' exist before cmdImport_Click or cmdProcess_Click use them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper()
        UserName = Request.ServerVariables("REMOTE_USER")
        SysLog = New SysLogWriter()
        ScanLog = New ScanLogWriter()

        ' Clearing the label on postback stops a previous request's message from blocking the
        ' success checks, which test for an empty label.
        If Me.Page.IsPostBack Then lblErrorMsg.Text = ""
    End Sub

#End Region

End Class
