Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32

Namespace [Shared]
    ''' <summary>
    ''' Gathers this computer's inventory and posts it as a form to the scanner page of the server
    ''' kept under HKLM\Software\IT Walker (the URL frmSchedule.BuildTargetUrl shows). Lists are
    ''' joined as the scanner page splits them: "," for most, " ," for drive sizes and software.
    ''' </summary>
    Public Class Agent
        Private mErrorMessage As String = ""
        Private mForm As StringBuilder
        ' Mount point to the drive letter it is sent as, for the partitions.
        Private mLetters As New Hashtable

        ''' <summary>
        ''' "" after a good post; otherwise what failed.
        ''' </summary>
        Public ReadOnly Property ErrorMessage() As String
            Get
                Return mErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' ConfigPath is the caller's init.config, which it has already imported into the registry
        ''' (InitReg); the scan reads the registry only, so the file need not exist.
        ''' </summary>
        Public Sub ScanNow(ByVal ConfigPath As String)
            mErrorMessage = ""
            Try
                Dim sUrl As String = TargetUrl()
                If sUrl = "" Then
                    mErrorMessage = "No server is set for the scan."
                    Exit Sub
                End If
                mForm = New StringBuilder
                CollectComputer()
                CollectProcessors()
                CollectNetwork()
                CollectDrives()
                CollectDisks()
                CollectSoftware()
                Post(sUrl, mForm.ToString())
            Catch ex As WebException
                If TypeOf ex.Response Is HttpWebResponse Then
                    Dim resp As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                    mErrorMessage = "HTTP error " & CInt(resp.StatusCode) & " " & resp.StatusDescription & " from the server."
                Else
                    mErrorMessage = "Cannot reach the server: " & ex.Message
                End If
            Catch ex As Exception
                mErrorMessage = ex.Message
            End Try
        End Sub

        Private Function TargetUrl() As String
            Dim sServer As String = Util.GetRegValue(Config.Server).Trim
            Dim sPort As String = Util.GetRegValue(Config.ServerPort).Trim
            Dim sApp As String = Util.GetRegValue(Config.AppName).Trim
            Dim sType As String = Util.GetRegValue(Config.ServerType).Trim

            If sServer = "" Then Return ""

            Dim sUrl As String = "http://" & sServer
            If Util.String2Int(sPort) <> 80 AndAlso Util.String2Int(sPort) > 0 Then
                sUrl &= ":" & Util.String2Int(sPort)
            End If
            sUrl &= "/" & sApp
            If Util.String2Int(sType) = Config.JavaWeb Then
                Return sUrl & "/ScanUpload"
            End If
            Return sUrl & "/scanner/process.aspx"
        End Function

        Private Sub Post(ByVal Url As String, ByVal Body As String)
            Dim data() As Byte = Encoding.UTF8.GetBytes(Body)
            Dim req As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded; charset=utf-8"
            req.ContentLength = data.Length
            req.Timeout = 120000
            Using s As Stream = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                If CInt(resp.StatusCode) >= 300 Then
                    mErrorMessage = "HTTP error " & CInt(resp.StatusCode) & " " & resp.StatusDescription & " from the server."
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Adds one form field. A value never holds its list separator or markup that request
        ''' validation refuses.
        ''' </summary>
        Private Sub AddField(ByVal Name As String, ByVal Value As String)
            If mForm.Length > 0 Then mForm.Append("&")
            mForm.Append(Name).Append("=").Append(WebUtility.UrlEncode(Value))
        End Sub

        Private Function Clean(ByVal Value As String) As String
            If Value Is Nothing Then Return ""
            Return Value.Replace("<", "(").Replace(">", ")").Replace("&#", "&").Replace(",", " ").Trim
        End Function

        Private Sub AddList(ByVal Name As String, ByVal Values As ArrayList, ByVal Separator As String)
            Dim items(Values.Count - 1) As String
            For i As Integer = 0 To Values.Count - 1
                items(i) = Clean(CStr(Values(i)))
            Next
            AddField(Name, String.Join(Separator, items))
        End Sub

        Private Function RegValue(ByVal KeyPath As String, ByVal Name As String) As String
            Try
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath)
                If key Is Nothing Then Return ""
                Dim value As Object = key.GetValue(Name, "")
                key.Close()
                If TypeOf value Is String() Then Return String.Join(" ", CType(value, String()))
                Return CStr(value).Trim
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function ReadText(ByVal Path As String) As String
            Try
                If File.Exists(Path) Then Return File.ReadAllText(Path).Trim
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Private Function FirstOf(ByVal ParamArray Values() As String) As String
            For Each value As String In Values
                If value <> "" Then Return value
            Next
            Return ""
        End Function

        Private Sub CollectComputer()
            Const BIOS As String = "HARDWARE\DESCRIPTION\System\BIOS"
            Const NT As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"
            Const OPTIONS As String = "SYSTEM\CurrentControlSet\Control\ProductOptions"
            Dim os As OperatingSystem = Environment.OSVersion
            Dim osName As String = RegValue(NT, "ProductName")
            If osName = "" Then
                For Each line As String In ReadText("/etc/os-release").Split(ControlChars.Lf)
                    If line.StartsWith("PRETTY_NAME=") Then osName = line.Substring(12).Trim(""""c)
                Next
            End If

            AddField("ComputerName", Clean(Environment.MachineName))
            AddField("UserName", Clean(Environment.UserDomainName & "\" & Environment.UserName))

            Dim ips As New ArrayList
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    For Each addr As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                        If addr.Address.AddressFamily = AddressFamily.InterNetwork Then ips.Add(addr.Address.ToString())
                    Next
                End If
            Next
            AddField("IP", String.Join(" ", CType(ips.ToArray(GetType(String)), String())))

            AddField("Make", Clean(FirstOf(RegValue(BIOS, "SystemManufacturer"), ReadText("/sys/class/dmi/id/sys_vendor"))))
            AddField("Model", Clean(FirstOf(RegValue(BIOS, "SystemProductName"), ReadText("/sys/class/dmi/id/product_name"))))
            AddField("SerialNo", Clean(ReadText("/sys/class/dmi/id/product_serial")))
            AddField("Memory", CStr(CLng(New Devices.ComputerInfo().TotalPhysicalMemory \ 1048576)) & " MB")
            AddField("OS", Clean(FirstOf(osName, os.Platform.ToString())))
            AddField("Version", os.Version.ToString())
            AddField("Build", CStr(os.Version.Build))
            AddField("ServicePack", Clean(os.ServicePack))
            AddField("Major", CStr(os.Version.Major))
            AddField("Minor", CStr(os.Version.Minor))
            AddField("PlatformID", CStr(CInt(os.Platform)))
            AddField("ProductSuite", Clean(RegValue(OPTIONS, "ProductSuite")))
            AddField("Language", CultureInfo.CurrentCulture.Name)
            AddField("BIOSVersion", Clean(FirstOf(RegValue(BIOS, "BIOSVersion"), ReadText("/sys/class/dmi/id/bios_version"))))
            Dim biosDate As Date
            If Date.TryParseExact(FirstOf(RegValue(BIOS, "BIOSReleaseDate"), ReadText("/sys/class/dmi/id/bios_date")), "MM/dd/yyyy", _
                                  CultureInfo.InvariantCulture, DateTimeStyles.None, biosDate) Then
                AddField("BIOSDate", biosDate.ToString("yyyy-MM-dd"))
            End If
            ' 1 Workstation, 2 Server, 3 Domain Controller, as the Computers.TypeID rows.
            Select Case RegValue(OPTIONS, "ProductType")
                Case "ServerNT" : AddField("MachineType", "2")
                Case "LanmanNT" : AddField("MachineType", "3")
                Case Else : AddField("MachineType", "1")
            End Select
        End Sub

        Private Sub CollectProcessors()
            Dim cpus As New ArrayList
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor")
            If Not key Is Nothing Then
                For Each name As String In key.GetSubKeyNames()
                    cpus.Add(RegValue("HARDWARE\DESCRIPTION\System\CentralProcessor\" & name, "ProcessorNameString"))
                Next
                key.Close()
            End If
            If cpus.Count = 0 Then
                For Each line As String In ReadText("/proc/cpuinfo").Split(ControlChars.Lf)
                    If line.StartsWith("model name") Then cpus.Add(line.Substring(line.IndexOf(":"c) + 1))
                Next
            End If
            If cpus.Count = 0 Then
                For i As Integer = 1 To Environment.ProcessorCount
                    cpus.Add(FirstOf(Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER"), "Processor"))
                Next
            End If
            AddList("Processor", cpus, ",")
        End Sub

        Private Sub CollectNetwork()
            Dim names As New ArrayList, macs As New ArrayList
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim bytes() As Byte = nic.GetPhysicalAddress().GetAddressBytes()
                If nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso bytes.Length = 6 Then
                    names.Add(FirstOf(nic.Description, nic.Name))
                    macs.Add(BitConverter.ToString(bytes))
                End If
            Next
            If names.Count > 0 Then
                AddList("NIC", names, ",")
                AddList("MAC", macs, ",")
            End If
        End Sub

        ''' <summary>
        ''' Fixed drives by letter. Off Windows a mount point has no letter, so the fixed mounts
        ''' take C, D, E ... in turn.
        ''' </summary>
        Private Sub CollectDrives()
            Dim letters As New ArrayList, types As New ArrayList, sizes As New ArrayList, free As New ArrayList
            Dim nextLetter As Char = "C"c
            For Each d As DriveInfo In DriveInfo.GetDrives()
                Try
                    If d.DriveType = IO.DriveType.Fixed AndAlso d.IsReady AndAlso d.TotalSize > 0 Then
                        Dim letter As String
                        If d.Name.Length >= 2 AndAlso d.Name.Chars(1) = ":"c Then
                            letter = d.Name.Substring(0, 1).ToUpper
                        Else
                            letter = nextLetter
                            nextLetter = Chr(Asc(nextLetter) + 1)
                        End If
                        mLetters(d.Name.TrimEnd("\"c)) = letter
                        letters.Add(letter)
                        types.Add(d.DriveType.ToString())
                        sizes.Add(CStr(d.TotalSize \ 1048576) & " MB")
                        free.Add(CStr(d.AvailableFreeSpace \ 1048576) & " MB")
                    End If
                Catch ex As IOException
                End Try
            Next
            AddList("Drive", letters, ",")
            AddList("DriveType", types, ",")
            AddList("DriveSpace", sizes, " ,")
            AddList("EmptySpace", free, " ,")
        End Sub

        ''' <summary>
        ''' Physical disks and their partitions from /sys/block; where it is missing no disk fields
        ''' are sent, which the scanner page allows.
        ''' </summary>
        Private Sub CollectDisks()
            If Not Directory.Exists("/sys/block") Then Exit Sub
            Dim mounts As New Hashtable
            For Each line As String In ReadText("/proc/mounts").Split(ControlChars.Lf)
                Dim parts() As String = line.Split(" "c)
                If parts.Length > 2 AndAlso Not mounts.ContainsKey(parts(0)) Then mounts(parts(0)) = parts
            Next

            Dim ids As New ArrayList, models As New ArrayList, interfaces As New ArrayList, sizes As New ArrayList
            Dim partIds As New ArrayList, partDisks As New ArrayList, fileSystems As New ArrayList, partSizes As New ArrayList, partDrives As New ArrayList
            For Each dir As String In Directory.GetDirectories("/sys/block")
                Dim name As String = Path.GetFileName(dir)
                Dim sectors As Long
                If name.StartsWith("loop") OrElse name.StartsWith("ram") OrElse name.StartsWith("zram") OrElse _
                   Not Long.TryParse(ReadText(dir & "/size"), sectors) OrElse sectors = 0 Then Continue For
                ids.Add(name)
                models.Add(FirstOf(ReadText(dir & "/device/model"), name))
                If name.StartsWith("nvme") Then
                    interfaces.Add("NVMe")
                ElseIf name.StartsWith("vd") Then
                    interfaces.Add("VirtIO")
                ElseIf name.StartsWith("hd") Then
                    interfaces.Add("IDE")
                Else
                    interfaces.Add("SCSI")
                End If
                sizes.Add(CStr(sectors * 512))
                For Each part As String In Directory.GetDirectories(dir, name & "*")
                    Dim partName As String = Path.GetFileName(part)
                    Dim partSectors As Long
                    Long.TryParse(ReadText(part & "/size"), partSectors)
                    Dim mount() As String = CType(mounts("/dev/" & partName), String())
                    partIds.Add(partName)
                    partDisks.Add(name)
                    partSizes.Add(CStr(partSectors * 512))
                    If mount Is Nothing Then
                        fileSystems.Add("")
                        partDrives.Add("")
                    Else
                        fileSystems.Add(Left(mount(2), 10))
                        partDrives.Add(FirstOf(CStr(mLetters(mount(1))), ""))
                    End If
                Next
            Next
            If ids.Count = 0 Then Exit Sub
            AddList("DeviceID", ids, ",")
            AddList("DiskModel", models, ",")
            AddList("Interface", interfaces, ",")
            AddList("DiskSize", sizes, ",")
            If partIds.Count = 0 Then Exit Sub
            AddList("PartitionDeviceID", partIds, ",")
            AddList("DiskDeviceID", partDisks, ",")
            AddList("FileSystem", fileSystems, ",")
            AddList("PartitionSize", partSizes, ",")
            AddList("PartitionDrive", partDrives, ",")
        End Sub

        ''' <summary>
        ''' Installed software: the DisplayName of each Uninstall key, once per name (the scanner
        ''' page keeps names unique), leaving out system components.
        ''' </summary>
        Private Sub CollectSoftware()
            Dim names As New ArrayList, versions As New ArrayList, seen As New Hashtable
            For Each root As String In New String() {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", _
                                                     "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(root)
                If key Is Nothing Then Continue For
                For Each sub1 As String In key.GetSubKeyNames()
                    Dim name As String = Left(Clean(RegValue(root & "\" & sub1, "DisplayName")), 100).Trim
                    If name <> "" AndAlso RegValue(root & "\" & sub1, "SystemComponent") <> "1" AndAlso Not seen.ContainsKey(name.ToLower) Then
                        seen(name.ToLower) = True
                        names.Add(name)
                        versions.Add(RegValue(root & "\" & sub1, "DisplayVersion"))
                    End If
                Next
                key.Close()
            Next
            AddList("App", names, " ,")
            AddList("AppVersion", versions, " ,")
        End Sub
    End Class
End Namespace
