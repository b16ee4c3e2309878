''' <summary>
''' Builds the seed data for a new database as batches of SQL INSERT statements, one String per
''' lookup or security table, and runs none of them itself. Every function starts from an empty
''' string, appends fixed statements and returns the batch, joined by a line break, a space or
''' nothing. Rows are written with explicit IDs, so other rows can point at them by number. Some
''' batches depend on others: InitUserRole copies every TaskID already in Tasks into the Permissions
''' table, so it has to run after InitTasks. InitSiteIPRanges assigns all its ranges to SiteID 1,
''' which InitSites creates.
''' </summary>
Friend Module modInit
    ''' <summary>
    ''' Short alias for vbCrLf, used by most of the later builders. InitCats, InitTasks,
    ''' InitSiteIPRanges and InitDefaults write vbCrLf directly, which gives the same two
    ''' characters.
    ''' </summary>
    Private Const cr As String = vbCrLf
    ''' <summary>
    ''' Returns nine Cats rows with CatIDs 1 to 9, each ending in a line break. The N prefix on each
    ''' name makes it a national (Unicode) literal, so the Chinese text keeps its characters when
    ''' stored.
    ''' </summary>
    Public Function InitCats() As String
        Dim s As String
        s = "INSERT INTO Cats (CatID, Category) VALUES (1, N'液晶显示器') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (2, N'显示器') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (3, N'激光打印机') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (4, N'喷墨打印机') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (5, N'彩色激光打印机') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (6, N'针式打印机') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (7, N'扫描仪') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (8, N'投影机') " & vbCrLf
        s += "INSERT INTO Cats (CatID, Category) VALUES (9, N'磁带机') " & vbCrLf
        Return s
    End Function

    ''' <summary>
    ''' Builds the permission catalogue: eleven TaskGroups rows, each followed by the Tasks rows
    ''' that carry its GroupID. InitUserRole later reads this catalogue to grant every task to role
    ''' 0.
    ''' </summary>
    Public Function InitTasks() As String
        Dim s As String

        ' Each group's INSERT comes before the tasks that name its GroupID. That way a Tasks row
        ' never refers to a group that is not there yet.
        s = "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (1, N'计算机')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (11, N'新增计算机', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (12, N'修改计算机', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (13, N'删除计算机', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (14, N'新增计算机外设', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (15, N'修改计算机外设', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (16, N'删除计算机外设', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (17, N'删除计算机软件', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (18, N'删除计算机硬盘驱动器', 1)" & vbCrLf
        ' Most TaskIDs are the GroupID times ten plus a counter; for example, group 3 holds 31 to
        ' 33. Group 1 also holds 44, 45 and 71 to 73, so a TaskID's first digits do not reliably
        ' give its group.
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (44, N'新增地点IP范围', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (45, N'删除地点IP范围', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (71, N'新增计算机状态', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (72, N'修改计算机状态', 1)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (73, N'删除计算机状态', 1)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (2, N'软件')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (21, N'新增软件', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (22, N'修改软件', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (23, N'删除软件', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (24, N'新增软件群组', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (25, N'修改软件群组', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (26, N'删除软件群组', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (27, N'修改软件授权', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (28, N'修改软件许可证', 2)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (29, N'修改软件於计算机纪录显示设定', 2)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (3, N'部门')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (31, N'新增部门', 3)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (32, N'修改部门', 3)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (33, N'删除部门', 3)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (4, N'地点')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (41, N'新增地点', 4)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (42, N'修改地点', 4)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (43, N'删除地点', 4)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (5, N'计算机类型')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (51, N'新增计算机类型', 5)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (52, N'修改计算机类型', 5)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (53, N'删除计算机类型', 5)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (6, N'外设')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (61, N'新增外设', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (62, N'修改外设', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (63, N'删除外设', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (64, N'新增品牌', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (65, N'修改品牌', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (66, N'删除品牌', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (67, N'新增外设种类', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (68, N'修改外设种类', 6)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (69, N'删除外设种类', 6)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (7, N'服务中心')" & vbCrLf
        ' Service-centre tasks use three-digit IDs from 211 to 253, so they sit beside the 111 to
        ' 121 range of groups 11 and 12 without clashing with it.
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (211, N'新增服务记录', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (212, N'修改服务记录', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (221, N'新增问题种类', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (222, N'修改问题种类', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (223, N'删除问题种类', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (231, N'新增解决方案种类', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (232, N'修改解决方案种类', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (233, N'删除解决方案种类', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (241, N'新增服务记录状态', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (242, N'修改服务记录状态', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (243, N'删除服务记录状态', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (251, N'新增服务供货商', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (252, N'修改服务供货商', 7)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (253, N'删除服务供货商', 7)" & vbCrLf

        ' GroupIDs go from 7 straight to 9. No group 8 is created, and no task here refers to one.
        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (9, N'IP过滤')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (91, N'新增IP过滤', 9)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (92, N'修改IP过滤', 9)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (93, N'删除IP过滤', 9)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (10, N'日志')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (101, N'清除日志', 10)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (11, N'保安')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (111, N'新增用戶', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (112, N'修改用戶', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (113, N'删除用戶', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (114, N'更改用戶密码', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (115, N'新增职务', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (116, N'删除职务', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (117, N'修改职务权限', 11)" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (118, N'修改职务已授权的用戶', 11)" & vbCrLf

        s += "INSERT INTO TaskGroups (GroupID, GroupName) VALUES (12, N'系统设置')" & vbCrLf
        s += "INSERT INTO Tasks (TaskID, TaskName, GroupID) VALUES (121, N'修改系统设置', 12)" & vbCrLf

        Return s
    End Function

    ''' <summary>
    ''' Creates two roles and one user (UserID 0), puts that user in role 0, and grants role 0 every
    ''' task. The statements run in that order so each RoleMembers and Permissions row refers to IDs
    ''' inserted just before it.
    ''' </summary>
    Public Function InitUserRole() As String
        Dim s As String
        s = "INSERT INTO Roles (RoleID, RoleName) VALUES (0, N'系統管理員')" & cr
        s += "INSERT INTO Roles (RoleID, RoleName) VALUES (1, N'資料處理員')" & cr
        s += "INSERT INTO Users "
        s += "(UserID, UserName, DisplayName, Pwd, Expired) "
        s += "VALUES "
        ' Sets a fixed Pwd value and Expired 0 for user 0. UserName is a plain literal, while
        ' DisplayName uses the N prefix for its Chinese text.
        s += "(0, 'admin', N'管理員', 'D033E22AE348AEB5660FC2140AEC35850C4DA997', 0)" & cr
        s += "INSERT INTO RoleMembers (RoleID, MemberID) VALUES (0, 0)" & cr
        ' INSERT … SELECT copies whatever TaskIDs exist when the batch runs. If Tasks is empty,
        ' role 0 gets no permissions at all. A task added later is not granted unless this
        ' statement is run again.
        s += "INSERT INTO [Permissions] (RoleID, TaskID) "
        s += "SELECT 0, TaskID FROM Tasks ORDER BY TaskID" & cr
        Return s
    End Function

    ''' <summary>
    ''' Returns one IPRanges statement that sets all eight octet columns to 0. It has no trailing
    ''' line break, so anything appended after it needs its own separator.
    ''' </summary>
    Public Function InitIPFilter() As String
        Dim s As String
        s = "INSERT INTO IPRanges "
        s += "(IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4) "
        s += "VALUES "
        s += "(0, 0, 0, 0, 0, 0, 0, 0)"
        Return s
    End Function

    ''' <summary>
    ''' Adds four SysLogCats rows with CatIDs 1 to 4. Each statement ends in a space plus cr.
    ''' </summary>
    Public Function InitSysLogCats() As String
        Dim s As String
        s = "INSERT INTO SysLogCats (CatID, CatName) VALUES (1, N'保安') " & cr
        s += "INSERT INTO SysLogCats (CatID, CatName) VALUES (2, N'错误') " & cr
        s += "INSERT INTO SysLogCats (CatID, CatName) VALUES (3, N'扫瞄') " & cr
        s += "INSERT INTO SysLogCats (CatID, CatName) VALUES (4, N'修改') " & cr
        Return s
    End Function

    ''' <summary>
    ''' Adds five brands. Only the Chinese names carry the N prefix; IBM and HP are plain literals
    ''' because they are ASCII.
    ''' </summary>
    Public Function InitBrands() As String
        Dim s As String
        s = "INSERT INTO Brands (BrandID, Brand) VALUES (1, N'联想') " & cr
        s += "INSERT INTO Brands (BrandID, Brand) VALUES (2, 'IBM') " & cr
        s += "INSERT INTO Brands (BrandID, Brand) VALUES (3, 'HP') " & cr
        s += "INSERT INTO Brands (BrandID, Brand) VALUES (4, N'戴尔') " & cr
        s += "INSERT INTO Brands (BrandID, Brand) VALUES (5, N'爱普生') " & cr
        Return s
    End Function

    ''' <summary>
    ''' Adds three MachineTypes rows, TypeIDs 1 to 3.
    ''' </summary>
    Public Function InitMachineTypes() As String
        Dim s As String
        s = "INSERT INTO MachineTypes (TypeID, TypeName) VALUES (1, N'工作站') " & cr
        s += "INSERT INTO MachineTypes (TypeID, TypeName) VALUES (2, N'服务器') " & cr
        s += "INSERT INTO MachineTypes (TypeID, TypeName) VALUES (3, N'域控制器') " & cr
        Return s
    End Function

    ''' <summary>
    ''' Creates the single site with SiteID 1. InitSiteIPRanges links every one of its ranges to
    ''' this ID.
    ''' </summary>
    Public Function InitSites() As String
        Dim s As String
        s = "INSERT INTO Sites (SiteID, SiteName) VALUES (1, N'总部')"
        Return s
    End Function

    ''' <summary>
    ''' Adds two problem categories, then eight subcategories whose CatID points back to them.
    ''' SubCatIDs 1 to 5 fall under CatID 1 and 6 to 8 under CatID 2.
    ''' </summary>
    Public Function InitProblems() As String
        Dim s As String
        s = "INSERT INTO ProblemCats (CatID, CatName) VALUES (1, N'硬件') " & cr
        s += "INSERT INTO ProblemCats (CatID, CatName) VALUES (2, N'软件') " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (1, N'主机板故障', 1) " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (2, N'硬盘驱动器故障', 1) " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (3, N'沒有显示', 1) " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (4, N'电源装置故障', 1) " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (5, N'卡纸', 1) " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (6, N'不能啟动', 2) " & cr
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (7, N'系统失灵', 2) " & cr
        ' The last statement has no trailing cr, so the returned batch ends with a space.
        s += "INSERT INTO ProblemSubCats (SubCatID, SubCatName, CatID) VALUES (8, N'未能登录', 2) "
        Return s
    End Function

    ''' <summary>
    ''' Builds the solution categories the same way as InitProblems: CatIDs 1 and 2, then seven
    ''' subcategories, 1 to 5 under CatID 1 and 6 to 7 under CatID 2. Here every statement is joined
    ''' by a single trailing space, so the whole batch is one line.
    ''' </summary>
    Public Function InitSolutions() As String
        Dim s As String
        s = "INSERT INTO SolutionCats (CatID, CatName) VALUES (1, N'更换硬件') "
        s += "INSERT INTO SolutionCats (CatID, CatName) VALUES (2, N'重装软件') "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (1, N'更换主机板', 1) "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (2, N'更换硬盘驱动器', 1) "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (3, N'更换显卡', 1) "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (4, N'更换电源装置', 1) "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (5, N'更换熔凝', 1) "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (6, N'重装操作系统', 2) "
        s += "INSERT INTO SolutionSubCats (SubCatID, SubCatName, CatID) VALUES (7, N'重装微软办公室', 2) "
        Return s
    End Function

    Public Function InitJobStatus()
        Dim s As String
        ' The completed and cancelled statuses get the negative IDs -1 and -2, while the four open
        ' states use 1 to 4, so the two kinds can be told apart by sign.
        s = "INSERT INTO JobStatuses (StatusID, Status) VALUES (-1, N'完成') " & cr
        s += "INSERT INTO JobStatuses (StatusID, Status) VALUES (-2, N'取消') " & cr
        s += "INSERT INTO JobStatuses (StatusID, Status) VALUES (1, N'新记录')"
        s += "INSERT INTO JobStatuses (StatusID, Status) VALUES (2, N'等候零件')"
        s += "INSERT INTO JobStatuses (StatusID, Status) VALUES (3, N'等候收回修理')"
        s += "INSERT INTO JobStatuses (StatusID, Status) VALUES (4, N'进行中')"
        Return s
    End Function

    ''' <summary>
    ''' Adds five ComputerStatuses rows, StatusIDs 1 to 5, each followed by cr.
    ''' </summary>
    Public Function InitComputerStatus() As String
        Dim s As String
        s += "INSERT INTO ComputerStatuses (StatusID, Status) VALUES (1, N'新发现') " & cr
        s += "INSERT INTO ComputerStatuses (StatusID, Status) VALUES (2, N'使用中') " & cr
        s += "INSERT INTO ComputerStatuses (StatusID, Status) VALUES (3, N'备用中') " & cr
        s += "INSERT INTO ComputerStatuses (StatusID, Status) VALUES (4, N'等待更换') " & cr
        s += "INSERT INTO ComputerStatuses (StatusID, Status) VALUES (5, N'等待注销') " & cr
        Return s
    End Function


    ''' <summary>
    ''' Adds one SI row with SID 1. Its Contact value is the only one with the N prefix; the other
    ''' text columns are plain literals.
    ''' </summary>
    Public Function InitSI() As String
        Dim s As String
        s = "INSERT INTO SI (SID, SIName, Contact, Phone, Email) "
        s += "VALUES (1, 'Sample Vendor', N'服务中心', '000 0000 0000', 'support@samplevendor.example')"
        Return s
    End Function

    ''' <summary>
    ''' Returns a single Lic insert holding a fixed 32-character value, with no line break after it.
    ''' </summary>
    Public Function InitLicKey() As String
        Return "INSERT INTO Lic (License) VALUES ('BB97B91FEA51165C5392896C478DAE33')"
    End Function

    ''' <summary>
    ''' Inserts four address/netmask pairs for SiteID 1, each split into four octet columns. The
    ''' first three statements end in a line break, and the last does not.
    ''' </summary>
    Public Function InitSiteIPRanges() As String
        Dim s As String
        s = "INSERT INTO SiteIPRanges(IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4, SiteID) "
        s += "VALUES (10, 0, 0, 0, 255, 0, 0, 0, 1) " & vbCrLf
        s += "INSERT INTO SiteIPRanges(IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4, SiteID) "
        s += "VALUES (192, 168, 0, 0, 255, 255, 255, 0, 1) " & vbCrLf
        s += "INSERT INTO SiteIPRanges(IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4, SiteID) "
        s += "VALUES (172, 16, 0, 0, 255, 240, 0, 0, 1) " & vbCrLf
        s += "INSERT INTO SiteIPRanges(IP1, IP2, IP3, IP4, Mask1, Mask2, Mask3, Mask4, SiteID) "
        s += "VALUES(127, 0, 0, 1, 255, 255, 255, 255, 1)"
        Return s
    End Function

    ''' <summary>
    ''' Adds five departments, DeptIDs 1 to 5. The statements follow one another with no separator
    ''' between them, so the batch is one line.
    ''' </summary>
    Public Function InitDepts() As String
        Dim s As String
        s = "INSERT INTO Depts (DeptID, DeptName) VALUES (1, N'信息科技部')"
        s += "INSERT INTO Depts (DeptID, DeptName) VALUES (2, N'账务部')"
        s += "INSERT INTO Depts (DeptID, DeptName) VALUES (3, N'营业部')"
        s += "INSERT INTO Depts (DeptID, DeptName) VALUES (4, N'门市部')"
        s += "INSERT INTO Depts (DeptID, DeptName) VALUES (5, N'人事部')"
        Return s
    End Function

    ''' <summary>
    ''' Seeds the Defaults table, where each row pairs a description with a setting stored as text.
    ''' IDs 1 to 3 hold mail settings, 11 to 27 are notification switches, and 61 to 68 are scan and
    ''' display options.
    ''' </summary>
    Public Function InitDefaults() As String
        Dim s As String
        s = "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (1, N'SMTP 服务器', '') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (2, N'寄件人电邮', '') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (3, N'预设收件人电邮', '') " & vbCrLf
        ' The switches store the strings 'true' or 'false', not a boolean type, so any reader of
        ' DefaultValue has to compare or parse the text.
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (11, N'啟动电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (12, N'当计算机扫瞄后发出电邮通知', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (13, N'当计算机扫瞄后发现禁止安装的软件，发出电邮通知', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (14, N'当计算机扫瞄后发现计算机配置改变，发出电邮通知', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (15, N'当计算机扫瞄后发现固定式磁盘总容量改变，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (16, N'当计算机扫瞄后发现处理器改变，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (17, N'当软件许可证数量改变，发出电邮通知', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (18, N'软件允许使用权改变，发出电邮通知', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (19, N'IP过滤设定改变，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (20, N'职务成员改变，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (21, N'权限改变，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (22, N'计算机日志被清除，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (23, N'系统日志被清除，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (24, N'发现新计算机，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (25, N'序号沖突，发出电邮通知', 'false') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (26, N'硬磁盘改变，发出电邮通知', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (27, N'硬磁盘分割模式改变，发出电邮通知', 'false') " & vbCrLf

        ' Numbering jumps from 27 to 61, so new notification switches can take IDs 28 to 60
        ' without colliding with the options block.
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (61, N'如扫瞄的计算机名称不存在, 用计算机序号为索引', 'true') " & vbCrLf

        ' Not every option is a flag: ID 62 stores the word 'Classic', and ID 64 holds free text.
        ' A consumer therefore cannot treat every DefaultValue as boolean.
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (62, N'计算机列表的预设观看形式', 'Classic') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (63, N'在列计算机纪录的时候, 显示以下的脚注', 'false')" & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (64, N'计算机纪录脚注', '')" & vbCrLf

        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (65, N'在计算机搜寻的时候, 显示的使用者为所有人', 'false')" & vbCrLf

        ' IDs 66 and 68 have English descriptions among the Chinese ones. They still use the N
        ' prefix, which does no harm for ASCII text.
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (66, N'Include Windows operating system in software list', 'true')" & vbCrLf


        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (67, N'如扫瞄的计算机序号与档案的计算机序号不同，用扫瞄的计算机序号取代档案的计算机序号', 'true') " & vbCrLf
        s += "INSERT INTO Defaults ([ID], [Description], [DefaultValue]) VALUES (68, N'Hide Windows security update and patch from computer', 'false') " & vbCrLf

        Return s
    End Function

End Module
