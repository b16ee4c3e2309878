''' <summary>
''' Builds Transact-SQL DDL text for SQL Server. Each Init function returns one CREATE TABLE
''' statement, BuildDefaultValues returns ALTER TABLE statements that attach named default
''' constraints, and BuildIndex returns a batch of CREATE INDEX statements. Nothing here connects to
''' a database or runs the text; the functions only concatenate literals, so every call returns the
''' same string. Many tables declare foreign keys, so whoever runs these strings must create
''' referenced tables before the tables that point at them, and must run BuildDefaultValues and
''' BuildIndex only after every table they name exists. No statement checks for existing objects, so
''' running any of them twice against the same database fails on the duplicate name.
''' </summary>
Module modGlobal
    ''' <summary>
    ''' Appended after most fragments so the generated script reads one clause per line. SQL Server
    ''' treats the break as whitespace, so fragments that omit it still parse: each such fragment
    ''' ends in a space, comma, bracket or parenthesis, and no two words run together.
    ''' </summary>
    Const cr As String = vbCrLf
    ''' <summary>
    ''' Adds defaults after the tables exist, so it must run after InitComputers, InitSoftware and
    ''' InitSoftwareGroups. Until it runs, inserts into those tables must supply TypeID, Approved
    ''' and CAL, because those columns are NOT NULL with no inline default. One ALTER TABLE can add
    ''' several constraints separated by commas. That is why the Software and SoftwareGroups clauses
    ''' each add two constraints and the Computers clause adds one.
    ''' </summary>
    Friend Function BuildDefaultValues() As String
        Dim s As String = "ALTER TABLE [dbo].[Computers] ADD " & cr
        ' The default TypeID of 1 must also satisfy FK_Computers_MachineTypes, so an insert that
        ' omits TypeID succeeds only if MachineTypes already holds a row with TypeID 1.
        s &= "CONSTRAINT [DF_Computers_TypeID] DEFAULT (1) FOR [TypeID] " & cr
        s &= "ALTER TABLE [dbo].[Software] ADD " & cr
        ' Approved is a bit, so a default of 0 stores false. CAL is a smallint and also starts at
        ' 0. The same pair is repeated for SoftwareGroups below.
        s &= "CONSTRAINT [DF_Software_Approved] DEFAULT (0) FOR [Approved], " & cr
        s &= "CONSTRAINT [DF_Software_CAL] DEFAULT (0) FOR [CAL] " & cr
        s &= "ALTER TABLE [dbo].[SoftwareGroups] ADD " & cr
        s &= "CONSTRAINT [DF_SoftwareGroups_Approved] DEFAULT (0) FOR [Approved], " & cr
        s &= "CONSTRAINT [DF_SoftwareGroups_CAL] DEFAULT (0) FOR [CAL] " & cr
        Return s
    End Function
    ''' <summary>
    ''' Returns the secondary indexes as one string, one statement per line, with no separator after
    ''' the last. None says CLUSTERED or UNIQUE, so each is a nonclustered, non-unique index that
    ''' accepts duplicate keys. It names columns of Computers, ComputerSoftware,
    ''' ComputerPeripherals, CPUs, Drives, Peripherals, NIC, ScanLog, ScanLogItems, SysLog and Jobs,
    ''' so all of those tables must exist first. Index names must be unique per table, so a repeat
    ''' run hits existing names.
    ''' </summary>
    Friend Function BuildIndex() As String
        Dim s As String = "CREATE INDEX [IX_Computers_TypeID] ON [dbo].[Computers]([TypeID]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_SiteID] ON [dbo].[Computers]([SiteID]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_DeptID] ON [dbo].[Computers]([DeptID]) ON [PRIMARY]" & cr
        ' The composite key orders rows by Make and then Model. It serves filters on Make alone or
        ' on Make plus Model, but not filters on Model alone.
        s &= "CREATE INDEX [IX_Computers_Model] ON [dbo].[Computers]([Make], [Model]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_OS] ON [dbo].[Computers]([OS]) ON [PRIMARY]" & cr
        ' IP is nvarchar(255), two bytes per character, so a full key is 510 bytes, which fits
        ' within SQL Server's index key size limit.
        s &= "CREATE INDEX [IX_Computers_IP] ON [dbo].[Computers]([IP]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_UserName] ON [dbo].[Computers]([UserName]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_Vendor] ON [dbo].[Computers]([Vendor]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_PurchaseDate] ON [dbo].[Computers]([PurchaseDate]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_PONo] ON [dbo].[Computers]([PONo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_InvoiceNo] ON [dbo].[Computers]([InvoiceNo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_MAVendor] ON [dbo].[Computers]([MAVendor]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_MAStartDate] ON [dbo].[Computers]([MAStartDate]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_MAExpiryDate] ON [dbo].[Computers]([MAExpiryDate]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_MANo] ON [dbo].[Computers]([MANo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_Owner] ON [dbo].[Computers]([Owner]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Computers_AssetNo] ON [dbo].[Computers]([AssetNo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerSoftware_LicSoftwareID] ON [dbo].[ComputerSoftware]([LicSoftwareID]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_Vendor] ON [dbo].[ComputerPeripherals]([Vendor]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_PurchaseDate] ON [dbo].[ComputerPeripherals]([PurchaseDate]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_PONo] ON [dbo].[ComputerPeripherals]([PONo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_InvoiceNo] ON [dbo].[ComputerPeripherals]([InvoiceNo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_MAVendor] ON [dbo].[ComputerPeripherals]([MAVendor]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_MAStartDate] ON [dbo].[ComputerPeripherals]([MAStartDate]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_MAExpiryDate] ON [dbo].[ComputerPeripherals]([MAExpiryDate]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_MANo] ON [dbo].[ComputerPeripherals]([MANo]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_ComputerPeripherals_AssetNo] ON [dbo].[ComputerPeripherals]([AssetNo]) ON [PRIMARY]" & cr
        ' FILLFACTOR = 90 fills leaf pages to 90% when the index is built and leaves 10% free. New
        ' rows for existing ComputerID values then cause fewer page splits. Indexes without the
        ' option use the server's default fill factor.
        s &= "CREATE INDEX [IX_CPUs] ON [dbo].[CPUs]([ComputerID]) WITH  FILLFACTOR = 90 ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_Drives] ON [dbo].[Drives]([ComputerID]) WITH  FILLFACTOR = 90 ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_Peripherals_BrandID] ON [dbo].[Peripherals]([BrandID]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_Peripherals_CatID] ON [dbo].[Peripherals]([CatID]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_NIC_ComputerID] ON [dbo].[NIC]([ComputerID]) ON [PRIMARY]" & cr
        s &= "CREATE INDEX [IX_NIC_MAC] ON [dbo].[NIC]([MAC]) ON [PRIMARY]" & cr
        ' ScanLog keeps ComputerName as text rather than a key to Computers, so lookups of scans
        ' by machine go through this index.
        s &= "CREATE INDEX [IX_ScanLog_ComputerName] ON [dbo].[ScanLog]([ComputerName]) ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_ScanLog_LogTime] ON [dbo].[ScanLog] ([LogTime]) ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_ScanLogItems_LogID] ON [dbo].[ScanLogItems]([LogID]) ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_ScanLogItems_Description] ON [dbo].[ScanLogItems]([Description]) ON [PRIMARY] " & cr
        ' OldValue and NewValue are nvarchar(255), so each key can reach 510 bytes. Long values
        ' make these indexes larger than the integer-keyed ones above.
        s &= "CREATE INDEX [IX_ScanLogItems_OldValue] ON [dbo].[ScanLogItems]([OldValue]) ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_ScanLogItems_NewValue] ON [dbo].[ScanLogItems]([NewValue]) ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_SysLog_LogDate] ON [dbo].[SysLog]([LogDate]) ON [PRIMARY] " & cr
        s &= "CREATE INDEX [IX_SysLog_CatID] ON [dbo].[SysLog]([CatID]) ON [PRIMARY] " & cr
        ' Jobs stores the computer's name, site, department, type and model as text, with no
        ' foreign keys. These indexes are therefore what support searches and filters on those
        ' values.
        s &= "CREATE  INDEX [IX_Jobs_ComputerName] ON [dbo].[Jobs]([ComputerName]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_Site] ON [dbo].[Jobs]([Site]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_Department] ON [dbo].[Jobs]([Department]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_MachineType] ON [dbo].[Jobs]([MachineType]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_Model] ON [dbo].[Jobs]([Model]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_OS] ON [dbo].[Jobs]([OS]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_BIOSVersion] ON [dbo].[Jobs]([BIOSVersion]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_Memory] ON [dbo].[Jobs]([Memory]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_ProblemSubCatID] ON [dbo].[Jobs]([ProblemSubCatID]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_UserName] ON [dbo].[Jobs]([UserName]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_SID] ON [dbo].[Jobs]([SID]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_CreateOn] ON [dbo].[Jobs]([CreateOn]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_Severity] ON [dbo].[Jobs]([Severity]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_Priority] ON [dbo].[Jobs]([Priority]) ON [PRIMARY] " & cr
        s &= "CREATE  INDEX [IX_Jobs_StatusID] ON [dbo].[Jobs]([StatusID]) ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Brand lookup referenced by Peripherals.BrandID. BrandID is a tinyint without IDENTITY, so
    ''' callers assign keys themselves, and at most 256 brands (0 to 255) fit. It must exist before
    ''' InitPeripherals runs.
    ''' </summary>
    Friend Function InitBrands() As String
        Dim s As String = "CREATE TABLE [dbo].[Brands] (" & cr
        s &= "[BrandID] [tinyint] NOT NULL , " & cr
        s &= "[Brand] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_Brands] PRIMARY KEY CLUSTERED ([BrandID]) WITH  FILLFACTOR = 90, " & cr
        ' Uniqueness is judged under the case-insensitive, accent-sensitive collation: 'abc' and
        ' 'ABC' collide, while 'cafe' and 'café' do not.
        s &= "CONSTRAINT [IX_Brands] UNIQUE NONCLUSTERED ([Brand]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY] " & cr
        Return s
    End Function
    ''' <summary>
    ''' Category lookup for Peripherals.CatID, built the same way as Brands: a tinyint key from 0 to
    ''' 255 supplied by the caller and a unique, case-insensitive name.
    ''' </summary>
    Friend Function InitCats() As String
        Dim s As String = "CREATE TABLE [dbo].[Cats] (" & cr
        s &= "[CatID] [tinyint] NOT NULL , " & cr
        s &= "[Category] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_Cats] PRIMARY KEY  CLUSTERED ([CatID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_Cats] UNIQUE NONCLUSTERED ([Category]) WITH  FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Links a computer to a Peripherals row and carries purchase and maintenance data for that
    ''' installation. Computers, SI and Peripherals must exist first. The unique (PeripheralID,
    ''' ComputerID) pair lets a given Peripherals row be attached to a given computer only once,
    ''' even though each row also has its own ComputerPeripheralID.
    ''' </summary>
    Friend Function InitComputerPeripherals() As String
        Dim s As String = "CREATE TABLE [dbo].[ComputerPeripherals] (" & cr
        s &= "[ComputerPeripheralID] [int] NOT NULL , " & cr
        s &= "[ComputerID] [int] NOT NULL , " & cr
        s &= "[PeripheralID] [int] NOT NULL , " & cr
        ' This column is varchar(20), narrower and non-Unicode compared with the nvarchar(50)
        ' SerialNo in Computers. A value copied between the two must fit in 20 single-byte
        ' characters.
        s &= "[SerialNo] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " & cr
        s &= "[Vendor] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " & cr
        s &= "[PONo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " & cr
        s &= "[InvoiceNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " & cr
        s &= "[PurchaseDate] [datetime] NULL, " & cr
        s &= "[AssetNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " & cr
        ' smallint to match SI.SID, which FK_ComputerPeripherals_SI requires. That key has no
        ' cascade, so deleting an SI row still named here is rejected.
        s &= "[MAVendor] [smallint] NULL , " & cr
        s &= "[MAStartDate] [datetime] NULL ," & cr
        s &= "[MAExpiryDate] [datetime] NULL ," & cr
        s &= "[MANo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " & cr
        s &= "CONSTRAINT [PK_ComputerPeripherals] PRIMARY KEY CLUSTERED ([ComputerPeripheralID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_ComputerPeripherals] UNIQUE NONCLUSTERED ([PeripheralID], [ComputerID]) WITH  FILLFACTOR = 90, " & cr
        ' Deleting a computer removes its peripheral links. Deleting a Peripherals row has no
        ' cascade here, so it fails while any computer still uses that row. The same rule stops a
        ' delete from Brands or Cats from cascading into Peripherals that are attached.
        s &= "CONSTRAINT [FK_ComputerPeripherals_Computers] FOREIGN KEY ([ComputerID]) REFERENCES [dbo].[Computers] ([ComputerID]) ON DELETE CASCADE  ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_ComputerPeripherals_SI] FOREIGN KEY ([MAVendor]) REFERENCES [dbo].[SI] ([SID]) , " & cr
        s &= "CONSTRAINT [FK_ComputerPeripherals_Peripherals] FOREIGN KEY ([PeripheralID]) REFERENCES [dbo].[Peripherals] ([PeripheralID]) ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' The table most others hang off. It references ComputerStatuses, Depts, MachineTypes, SI and
    ''' Sites, so those must be created first. CPUs, Drives, NIC, Disks, ComputerSoftware and
    ''' ComputerPeripherals reference it, so they come after. ComputerID has no IDENTITY, so each
    ''' insert supplies it.
    ''' </summary>
    Friend Function InitComputers() As String
        Dim s As String = "CREATE TABLE [dbo].[Computers] (" & cr
        s &= "[ComputerID] [int] NOT NULL , " & cr
        ' tinyint to match MachineTypes.TypeID. SiteID and DeptID below are nullable, so a
        ' computer may have no site or department; a NULL foreign key is not checked.
        s &= "[TypeID] [tinyint] NOT NULL , " & cr
        s &= "[SiteID] [smallint] NULL ," & cr
        s &= "[DeptID] [smallint] NULL ," & cr
        s &= "[ComputerName] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Make] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Model] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[SerialNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Memory] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[IP] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[OS] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Version] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Build] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Language] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[ServicePack] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[UserName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[MailTo] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Cc] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[PurchaseDate] [datetime] NULL ," & cr
        s &= "[PONo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " & cr
        s &= "[Vendor] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[InvoiceNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        ' NOT NULL with no default in this module, so every insert must name a status that exists
        ' in ComputerStatuses.
        s &= "[StatusID] [tinyint] NOT NULL, " & cr
        s &= "[BIOSDate] [datetime] NULL, "
        ' No COLLATE clause, so this column takes the database's default collation, unlike the
        ' columns around it. These fragments have no line break, but each ends in ", ", so the
        ' columns stay separated.
        s &= "[BIOSVersion] [varchar] (255) NULL, "
        s &= "[AssetNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[MAVendor] [smallint] NULL , " & cr
        s &= "[MAStartDate] [datetime] NULL ," & cr
        s &= "[MAExpiryDate] [datetime] NULL ," & cr
        s &= "[MANo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " & cr
        s &= "[Owner] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " & cr
        ' 4000 is the largest explicit length nvarchar accepts, which is 8000 bytes of text.
        s &= "[Remarks] [nvarchar] (4000) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , " & cr
        s &= "CONSTRAINT [PK_Machines] PRIMARY KEY CLUSTERED ([ComputerID]) WITH FILLFACTOR = 90, " & cr
        ' ComputerName is unique under the case-insensitive collation, so 'PC01' and 'pc01' count
        ' as the same computer.
        s &= "CONSTRAINT [IX_Computers] UNIQUE  NONCLUSTERED ([ComputerName]) WITH FILLFACTOR = 90, " & cr
        ' These lookups cascade key changes into Computers but have no delete action. Deleting a
        ' status, department, type or site that a computer still uses is rejected.
        s &= "CONSTRAINT [FK_Computers_ComputerStatuses] FOREIGN KEY ([StatusID]) REFERENCES [dbo].[ComputerStatuses] ([StatusID]) ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_Computers_Depts] FOREIGN KEY ([DeptID]) REFERENCES [dbo].[Depts] ([DeptID]) ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_Computers_MachineTypes] FOREIGN KEY ([TypeID]) REFERENCES [dbo].[MachineTypes] ([TypeID]) ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_Computers_SI] FOREIGN KEY ([MAVendor]) REFERENCES [dbo].[SI] ([SID]) , " & cr
        s &= "CONSTRAINT [FK_Computers_Sites] FOREIGN KEY ([SiteID]) REFERENCES [dbo].[Sites] ([SiteID]) ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Many-to-many link between Computers and Software. The key (ComputerID, SoftwareID) lists a
    ''' product once per computer. The reversed unique pair gives an index led by SoftwareID for
    ''' finding every computer that has a product. Computers and Software must exist first.
    ''' </summary>
    Friend Function InitComputerSoftware() As String
        Dim s As String = "CREATE TABLE [dbo].[ComputerSoftware] (" & cr
        s &= "[ComputerID] [int] NOT NULL , " & cr
        s &= "[SoftwareID] [int] NOT NULL, " & cr
        ' Nullable second reference to Software. FK_ComputerSoftware_Software1 has no cascade, so
        ' deleting a Software row still named as some row's LicSoftwareID fails. This holds even
        ' though rows that point at it through SoftwareID would be removed by cascade.
        s &= "[LicSoftwareID] [int] NULL, " & cr
        s &= "CONSTRAINT [PK_ComputerSoftware] PRIMARY KEY CLUSTERED ([ComputerID], [SoftwareID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_ComputerSoftware] UNIQUE NONCLUSTERED ([SoftwareID], [ComputerID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [FK_ComputerSoftware_Computers] FOREIGN KEY ([ComputerID]) REFERENCES [dbo].[Computers] ([ComputerID]) ON DELETE CASCADE  ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_ComputerSoftware_Software] FOREIGN KEY ([SoftwareID]) REFERENCES [dbo].[Software] ([SoftwareID]) ON DELETE CASCADE  ON UPDATE CASCADE, " & cr
        s &= "CONSTRAINT [FK_ComputerSoftware_Software1] FOREIGN KEY ([LicSoftwareID]) REFERENCES [Software] ([SoftwareID]) "
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Status lookup referenced by Computers.StatusID. The tinyint key gives values 0 to 255, and
    ''' Status names are unique case-insensitively.
    ''' </summary>
    Friend Function InitComputerStatuses() As String
        Dim s As String = "CREATE TABLE [dbo].[ComputerStatuses] (" & cr
        s &= "[StatusID] [tinyint] NOT NULL , " & cr
        s &= "[Status] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_ComputerStatuses] PRIMARY KEY CLUSTERED ([StatusID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_ComputerStatuses] UNIQUE NONCLUSTERED ([Status]) WITH FILLFACTOR = 90 "
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' One row per processor per computer. The primary key is NONCLUSTERED, so the table has no
    ''' clustered index. BuildIndex adds IX_CPUs on ComputerID for per-computer reads. CPUID has no
    ''' IDENTITY, and deleting a computer removes its CPUs.
    ''' </summary>
    Friend Function InitCPUs() As String
        Dim s As String = "CREATE TABLE [dbo].[CPUs] (" & cr
        s &= "[CPUID] [int] NOT NULL , " & cr
        s &= "[ComputerID] [int] NOT NULL , " & cr
        s &= "[Description] [varchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_CPUs] PRIMARY KEY NONCLUSTERED ([CPUID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [FK_CPUs_Computers] FOREIGN KEY ([ComputerID]) REFERENCES [dbo].[Computers] ([ComputerID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Settings keyed by a tinyint ID, so at most 256 entries. DefaultValue is varchar(2000) and
    ''' NOT NULL, so every row must carry a value.
    ''' </summary>
    Friend Function InitDefaults() As String
        Dim s As String = "CREATE TABLE [dbo].[Defaults] (" & cr
        s &= "[ID] [tinyint] NOT NULL ," & cr
        s &= "[Description] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[DefaultValue] [varchar] (2000) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_Defaults] PRIMARY KEY CLUSTERED ([ID]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Per-department CAL count for each Software row, one row per (DeptID, SoftwareID). Both
    ''' foreign keys cascade deletes and updates, so removing a department or product removes its
    ''' counts. Depts and Software must exist first. No fragment here adds a line break; each ends
    ''' in a space or comma.
    ''' </summary>
    Friend Function InitDeptCal() As String
        Dim s As String
        s = "CREATE TABLE [dbo].[DeptCal] ("
        s &= "[DeptID] [smallint] NOT NULL , "
        s &= "[SoftwareID] [int] NOT NULL , "
        s &= "[CAL] [smallint] NOT NULL, "
        s &= "CONSTRAINT [PK_DeptCal] PRIMARY KEY  CLUSTERED ([DeptID], [SoftwareID]), "
        s &= "CONSTRAINT [FK_DeptCal_Depts] FOREIGN KEY ([DeptID]) REFERENCES [dbo].[Depts] ([DeptID]) ON DELETE CASCADE ON UPDATE CASCADE , "
        s &= "CONSTRAINT [FK_DeptCal_Software] FOREIGN KEY ([SoftwareID]) REFERENCES [dbo].[Software] ([SoftwareID]) ON DELETE CASCADE ON UPDATE CASCADE "
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    Friend Function InitDepts() As String
        Dim s As String = "CREATE TABLE [dbo].[Depts] (" & cr
        s &= "[DeptID] [smallint] NOT NULL ," & cr
        s &= "[DeptName] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_Depts] PRIMARY KEY CLUSTERED ([DeptID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_Depts] UNIQUE NONCLUSTERED ([DeptName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Same shape as DeptCal but keyed on software groups, so Depts and SoftwareGroups must exist
    ''' first. The table and its references carry no schema prefix, so they resolve under the
    ''' executing user's default schema. Deleting a department or group removes its rows.
    ''' </summary>
    Friend Function InitDeptSoftwareGroupCAL() As String
        Dim s As String = "CREATE TABLE [DeptSoftwareGroupCal] (" & cr
        s &= "[DeptID] [smallint] NOT NULL, " & cr
        s &= "[GroupID] [int] NOT NULL, " & cr
        s &= "[CAL] [smallint] NOT NULL, " & cr
        s &= "CONSTRAINT [PK_DeptSoftwareGroupCal] PRIMARY KEY  CLUSTERED ([DeptID],[GroupID]) WITH  FILLFACTOR = 90  ON [PRIMARY] , " & cr
        s &= "CONSTRAINT [FK_DeptSoftwareGroupCal_Depts] FOREIGN KEY ([DeptID]) REFERENCES [Depts] ([DeptID]) ON DELETE CASCADE  ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_DeptSoftwareGroupCal_SoftwareGroup] FOREIGN KEY ([GroupID]) REFERENCES [SoftwareGroups] ([GroupID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Physical disks per computer. The unique (ComputerID, DeviceID) pair allows one row per
    ''' device identifier per computer. Capacity is a float with an inline default of 0, unlike the
    ''' defaults added later by BuildDefaultValues. Deleting a computer cascades to its disks and,
    ''' through FK_Partitions_Disks, to their partitions.
    ''' </summary>
    Friend Function InitDisks() As String
        Dim s As String = "CREATE TABLE [Disks] (" & cr
        s &= "[DiskID] [int] NOT NULL ," & cr
        s &= "[ComputerID] [int] NOT NULL ," & cr
        s &= "[DeviceID] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Model] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Interface] [nvarchar] (10) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Capacity] [float] NOT NULL CONSTRAINT [DF_Disks_Capacity] DEFAULT (0)," & cr
        s &= "CONSTRAINT [PK_Disks] PRIMARY KEY  CLUSTERED ([DiskID]) ON [PRIMARY] ," & cr
        s &= "CONSTRAINT [IX_Disks] UNIQUE  NONCLUSTERED ([ComputerID], [DeviceID]) ON [PRIMARY] ," & cr
        s &= "CONSTRAINT [FK_Disks_Computers] FOREIGN KEY ([ComputerID]) REFERENCES [Computers] ([ComputerID]) ON DELETE CASCADE  ON UPDATE CASCADE ) ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Keyed by (ComputerID, Drive) with Drive a single character, so a computer has at most one
    ''' row per letter, and 'c' and 'C' collide under the case-insensitive collation. The space
    ''' columns are varchar(20) text and sort as strings, so '100' sorts before '20'.
    ''' </summary>
    Friend Function InitDrives() As String
        Dim s As String = "CREATE TABLE [dbo].[Drives] (" & cr
        s &= "[ComputerID] [int] NOT NULL ," & cr
        s &= "[Drive] [char] (1) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[DriveType] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[TotalSpace] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[AvailableSpace] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " & cr
        s &= "CONSTRAINT [PK_Drives] PRIMARY KEY CLUSTERED ([ComputerID], [Drive]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [FK_Drives_Computers] FOREIGN KEY ([ComputerID]) REFERENCES [dbo].[Computers] ([ComputerID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    Friend Function InitIPRanges() As String
        Dim s As String = "CREATE TABLE [dbo].[IPRanges] (" & cr
        s &= "[IP1] [tinyint] NOT NULL , " & cr
        s &= "[IP2] [tinyint] NOT NULL ," & cr
        s &= "[IP3] [tinyint] NOT NULL ," & cr
        s &= "[IP4] [tinyint] NOT NULL ," & cr
        s &= "[Mask1] [tinyint] NOT NULL ," & cr
        s &= "[Mask2] [tinyint] NOT NULL ," & cr
        s &= "[Mask3] [tinyint] NOT NULL ," & cr
        s &= "[Mask4] [tinyint] NOT NULL, " & cr
        s &= "CONSTRAINT [PK_IPRanges] PRIMARY KEY CLUSTERED ([IP1], [IP2], [IP3], [IP4]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Per-job history rows. StatusID is smallint to match JobStatuses, and JobStatuses and Jobs
    ''' must exist first. Deleting a job removes its log rows, while deleting a status still used
    ''' here is rejected.
    ''' </summary>
    Friend Function InitJobLog() As String
        Dim s As String = "CREATE TABLE [JobLog] ("
        s &= "[LogID] [int] NOT NULL , "
        s &= "[JobID] [int] NOT NULL , "
        s &= "[JobDate] [datetime] NOT NULL , "
        s &= "[Description] [nvarchar] (1000) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[StatusID] [smallint] NOT NULL , "
        s &= "[StartTime] [datetime] NULL , "
        s &= "[EndTime] [datetime] NULL , "
        s &= "CONSTRAINT [PK_JobSvc] PRIMARY KEY  CLUSTERED ([LogID])  ON [PRIMARY] , "
        s &= "CONSTRAINT [FK_JobLog_JobStatuses] FOREIGN KEY ([StatusID]) REFERENCES [JobStatuses] ([StatusID]), "
        s &= "CONSTRAINT [FK_JobSvc_Jobs] FOREIGN KEY ([JobID]) REFERENCES [Jobs] ([JobID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Keeps the computer's details as text copies instead of a key to Computers, so a job keeps
    ''' these values when the computer row changes or is deleted. JobStatuses, ProblemSubCats and SI
    ''' must exist first. JobID has no IDENTITY, so each insert supplies it.
    ''' </summary>
    Friend Function InitJobs() As String
        Dim s As String = "CREATE TABLE [Jobs] ("
        s &= "[JobID] [int] NOT NULL , "
        s &= "[ComputerName] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[Site] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[Department] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[MachineType] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[Model] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[SerialNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[OS] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[BIOSDate] [datetime] NULL , "
        s &= "[BIOSVersion] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[Memory] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[ProblemSubCatID] [smallint] NOT NULL , "
        s &= "[Symptom] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[Contact] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[ContactPhone] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[UserName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        s &= "[UserPhone] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL , "
        ' NOT NULL with a foreign key to SI, so every job must name an existing SI row. No cascade
        ' is declared, so that SI row cannot be deleted while jobs point at it.
        s &= "[SID] [smallint] NOT NULL , "
        s &= "[CreateOn] [datetime] NOT NULL , "
        ' Severity and Priority are tinyint with no default or check constraint here, so any value
        ' from 0 to 255 is accepted.
        s &= "[Severity] [tinyint] NOT NULL , "
        s &= "[Priority] [tinyint] NOT NULL , "
        s &= "[StatusID] [smallint] NOT NULL , "
        ' Address, RefNo and Responsible state neither NULL nor NOT NULL. Their nullability
        ' therefore follows the session's ANSI null default setting when the statement runs.
        s &= "[Address] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS, " & cr
        s &= "[RefNo] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS, " & cr
        s &= "[Responsible] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS, " & cr
        s &= "CONSTRAINT [PK_Jobs] PRIMARY KEY  CLUSTERED ([JobID])  ON [PRIMARY] , "
        s &= "CONSTRAINT [FK_Jobs_JobStatuses] FOREIGN KEY ([StatusID]) REFERENCES [JobStatuses] ([StatusID]), "
        s &= "CONSTRAINT [FK_Jobs_ProblemSubCats] FOREIGN KEY ([ProblemSubCatID]) REFERENCES [ProblemSubCats] ([SubCatID]), "
        s &= "CONSTRAINT [FK_Jobs_SI] FOREIGN KEY ([SID]) REFERENCES [SI] ([SID]) "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' One row per (job, solution subcategory) pair. Deleting a job removes its rows. The key to
    ''' SolutionSubCats has no cascade, so deleting a subcategory still in use fails, which also
    ''' blocks a delete that cascades down from SolutionCats.
    ''' </summary>
    Friend Function InitJobSolutions() As String
        Dim s As String = "CREATE TABLE [JobSolutions] ("
        s &= "[JobID] [int] NOT NULL , "
        s &= "[SubCatID] [smallint] NOT NULL , "
        s &= "CONSTRAINT [PK_JobSolutions] PRIMARY KEY  CLUSTERED ([JobID], [SubCatID])  ON [PRIMARY] , "
        s &= "CONSTRAINT [FK_JobSolutions_Jobs] FOREIGN KEY ([JobID]) REFERENCES [Jobs] ([JobID]) ON DELETE CASCADE  ON UPDATE CASCADE , "
        s &= "CONSTRAINT [FK_JobSolutions_SolutionSubCats] FOREIGN KEY ([SubCatID]) REFERENCES [SolutionSubCats] ([SubCatID]) "
        s &= ") ON [PRIMARY]"
        Return s
    End Function

    ''' <summary>
    ''' Unlike ComputerStatuses, there is no unique constraint on Status, so duplicate status names
    ''' are accepted. Jobs and JobLog both reference this table, so it must be created before them.
    ''' </summary>
    Friend Function InitJobStatuses() As String
        Dim s As String = "CREATE TABLE [JobStatuses] ("
        s &= "[StatusID] [smallint] NOT NULL , "
        s &= "[Status] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "CONSTRAINT [PK_JobStatuses] PRIMARY KEY  CLUSTERED  ([StatusID])  ON [PRIMARY] "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' License is char(32): shorter values are padded with spaces to 32 characters, and comparison
    ''' ignores trailing spaces. So 'ab' and 'ab ' would be the same key.
    ''' </summary>
    Friend Function InitLicenses() As String
        Dim s As String = "CREATE TABLE [dbo].[Lic] (" & cr
        s &= "[License] [char] (32) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_Lic] PRIMARY KEY  CLUSTERED ([License]) " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Type lookup referenced by Computers.TypeID. BuildDefaultValues defaults that column to 1, so
    ''' a row with TypeID 1 is needed before relying on the default.
    ''' </summary>
    Friend Function InitMachineTypes() As String
        Dim s As String = "CREATE TABLE [dbo].[MachineTypes] (" & cr
        s &= "[TypeID] [tinyint] NOT NULL ," & cr
        s &= "[TypeName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_MachineTypes] PRIMARY KEY CLUSTERED ([TypeID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_MachineTypes] UNIQUE NONCLUSTERED ([TypeName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' MAC is varchar(17), enough for six two-character hex pairs with five separators, as in
    ''' '00-1A-2B-3C-4D-5E'. It is nullable. BuildIndex adds indexes on ComputerID and MAC, and
    ''' deleting a computer removes its NIC rows.
    ''' </summary>
    Friend Function InitNIC() As String
        Dim s As String = "CREATE TABLE [dbo].[NIC] ("
        s &= "[NICID] [int] NOT NULL ,"
        s &= "[ComputerID] [int] NOT NULL ,"
        s &= "[NICName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,"
        s &= "[MAC] [varchar] (17) COLLATE SQL_Latin1_General_CP1_CI_AS NULL,"
        s &= "CONSTRAINT [PK_NIC] PRIMARY KEY  CLUSTERED ([NICID]) ON [PRIMARY],"
        s &= "CONSTRAINT [FK_NIC_Computers] FOREIGN KEY ([ComputerID]) REFERENCES [dbo].[Computers] ([ComputerID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Partitions belong to a Disks row, so InitDisks must run first. Drive is nullable because a
    ''' partition need not have a letter. Capacity defaults inline to 0, and deleting a disk removes
    ''' its partitions.
    ''' </summary>
    Friend Function InitPartitions() As String
        Dim s As String = "CREATE TABLE [Partitions] (" & cr
        s &= "[PartitionID] [int] NOT NULL ," & cr
        s &= "[DiskID] [int] NOT NULL ," & cr
        s &= "[DeviceID] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[FileSystem] [varchar] (10) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Drive] [char] (1) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Capacity] [float] NOT NULL CONSTRAINT [DF_Partitions_Capacity] DEFAULT (0)," & cr
        s &= "CONSTRAINT [PK_Partitions] PRIMARY KEY  CLUSTERED ([PartitionID]) ON [PRIMARY] ," & cr
        s &= "CONSTRAINT [FK_Partitions_Disks] FOREIGN KEY ([DiskID]) REFERENCES [Disks] ([DiskID]) ON DELETE CASCADE  ON UPDATE CASCADE ) ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Brands and Cats must exist first. Deleting a brand or category cascades to its Peripherals
    ''' rows, but that whole delete is rejected if ComputerPeripherals still references any of them.
    ''' </summary>
    Friend Function InitPeripherals() As String
        Dim s As String = "CREATE TABLE [dbo].[Peripherals] (" & cr
        s &= "[PeripheralID] [int] NOT NULL ," & cr
        s &= "[BrandID] [tinyint] NOT NULL ," & cr
        s &= "[CatID] [tinyint] NOT NULL ," & cr
        s &= "[Description] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_Peripherals] PRIMARY KEY CLUSTERED ([PeripheralID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [FK_Peripherals_Brands] FOREIGN KEY ([BrandID]) REFERENCES [dbo].[Brands] ([BrandID]) ON DELETE CASCADE  ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_Peripherals_Cats] FOREIGN KEY ([CatID]) REFERENCES [dbo].[Cats] ([CatID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Role-to-task grants, one row per pair. The reversed unique pair gives an index led by TaskID
    ''' for finding which roles hold a task. Roles and Tasks must exist first, and deleting either
    ''' side removes its grants.
    ''' </summary>
    Friend Function InitPermissions() As String
        Dim s As String = "CREATE TABLE [dbo].[Permissions] (" & cr
        s &= "[RoleID] [smallint] NOT NULL ," & cr
        s &= "[TaskID] [smallint] NOT NULL, " & cr
        s &= "CONSTRAINT [PK_permissions] PRIMARY KEY CLUSTERED ([RoleID], [TaskID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_Permissions] UNIQUE  NONCLUSTERED ([TaskID], [RoleID]) WITH FILLFACTOR = 90, "
        s &= "CONSTRAINT [FK_Permissions_Roles] FOREIGN KEY ([RoleID]) REFERENCES [dbo].[Roles] ([RoleID]) ON DELETE CASCADE  ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [FK_Permissions_Tasks] FOREIGN KEY ([TaskID]) REFERENCES [dbo].[Tasks] ([TaskID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Top level of the problem hierarchy. The key is smallint to match ProblemSubCats.CatID.
    ''' </summary>
    Friend Function InitProblemCats() As String
        Dim s As String = "CREATE TABLE [ProblemCats] ("
        s &= "[CatID] [smallint] NOT NULL , "
        s &= "[CatName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "CONSTRAINT [PK_ProblemCats] PRIMARY KEY  CLUSTERED ([CatID])  ON [PRIMARY]"
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Deleting a category cascades to its subcategories. That delete fails if any job still
    ''' references one of them through Jobs.ProblemSubCatID, which has no cascade.
    ''' </summary>
    Friend Function InitProblemSubCats() As String
        Dim s As String = "CREATE TABLE [ProblemSubCats] ("
        s &= "[SubCatID] [smallint] NOT NULL , "
        s &= "[SubCatName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[CatID] [smallint] NOT NULL , "
        s &= "CONSTRAINT [PK_ProblemSubCats] PRIMARY KEY  CLUSTERED ([SubCatID])  ON [PRIMARY] , "
        s &= "CONSTRAINT [FK_ProblemSubCats_ProblemCats] FOREIGN KEY([CatID]) REFERENCES [ProblemCats] ([CatID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Membership rows linking Roles to Users, with MemberID holding a Users.UserID. Roles and
    ''' Users must exist first, and deleting a role or a user removes its memberships.
    ''' </summary>
    Friend Function InitRoleMembers() As String
        Dim s As String = "CREATE TABLE [dbo].[RoleMembers] (" & cr
        s &= "[RoleID] [smallint] NOT NULL ," & cr
        s &= "[MemberID] [smallint] NOT NULL, " & cr
        s &= "CONSTRAINT [PK_rolemembers] PRIMARY KEY CLUSTERED ([RoleID], [MemberID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_RoleMembers] UNIQUE  NONCLUSTERED ([MemberID], [RoleID]) WITH FILLFACTOR = 90, "
        s &= "CONSTRAINT [fk_rolemembers] FOREIGN KEY ([RoleID]) REFERENCES [dbo].[Roles] ([RoleID]) ON DELETE CASCADE  ON UPDATE CASCADE , " & cr
        s &= "CONSTRAINT [fk_rolemembers_users] FOREIGN KEY ([MemberID]) REFERENCES [dbo].[Users] ([UserID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' RoleName is unique under the case-insensitive collation, so 'Admin' and 'ADMIN' cannot both
    ''' exist.
    ''' </summary>
    Friend Function InitRoles() As String
        Dim s As String = "CREATE TABLE [dbo].[Roles] (" & cr
        s &= "[RoleID] [smallint] NOT NULL ," & cr
        s &= "[RoleName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [pk_roles] PRIMARY KEY CLUSTERED ([RoleID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_Roles] UNIQUE NONCLUSTERED ([RoleName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Header row per scan. ComputerName is text with no key to Computers, so scan history outlives
    ''' computer rows. Status is nchar(50), so stored values are padded with spaces to 50
    ''' characters.
    ''' </summary>
    Friend Function InitScanLog() As String
        Dim s As String = "CREATE TABLE [dbo].[ScanLog] (" & cr
        s &= "[LogID] [int] NOT NULL ," & cr
        s &= "[LogTime] [datetime] NOT NULL ," & cr
        s &= "[LogBy] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[ComputerName] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Status] [nchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_ScanLog] PRIMARY KEY CLUSTERED ([LogID]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Detail rows for a ScanLog entry. Deleting the header removes its items. OldValue and
    ''' NewValue are NOT NULL, so each change must record both sides.
    ''' </summary>
    Friend Function InitScanLogItems() As String
        Dim s As String = "CREATE TABLE [dbo].[ScanLogItems] (" & cr
        s &= "[ItemID] [int] NOT NULL ," & cr
        s &= "[LogID] [int] NOT NULL ," & cr
        s &= "[Description] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[OldValue] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[NewValue] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_ScanLogItems] PRIMARY KEY CLUSTERED ([ItemID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [FK_ScanLogItems_ScanLog] FOREIGN KEY ([LogID]) REFERENCES [dbo].[ScanLog] ([LogID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Every contact column is NOT NULL. Computers, ComputerPeripherals and Jobs all reference SID
    ''' without a delete cascade, so this table must be created before them, and an SI row in use
    ''' cannot be deleted.
    ''' </summary>
    Friend Function InitSI() As String
        Dim s As String = "CREATE TABLE [SI] ("
        s &= "[SID] [smallint] NOT NULL , "
        s &= "[SIName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[Contact] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[Phone] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[Email] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "CONSTRAINT [PK_SI] PRIMARY KEY  CLUSTERED ([SID])  ON [PRIMARY] "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Same address and mask layout as IPRanges, plus the owning site. The key on the four address
    ''' parts means a given address belongs to at most one site. Deleting a site removes its ranges,
    ''' and Sites must exist first.
    ''' </summary>
    Friend Function InitSiteIPRanges() As String
        Dim s As String = "CREATE TABLE [dbo].[SiteIPRanges] (" & cr
        s &= "[IP1] [tinyint] NOT NULL ," & cr
        s &= "[IP2] [tinyint] NOT NULL ," & cr
        s &= "[IP3] [tinyint] NOT NULL ," & cr
        s &= "[IP4] [tinyint] NOT NULL ," & cr
        s &= "[Mask1] [tinyint] NOT NULL ," & cr
        s &= "[Mask2] [tinyint] NOT NULL ," & cr
        s &= "[Mask3] [tinyint] NOT NULL ," & cr
        s &= "[Mask4] [tinyint] NOT NULL ," & cr
        s &= "[SiteID] [smallint] NOT NULL, " & cr
        s &= "CONSTRAINT [PK_SiteIPRanges] PRIMARY KEY CLUSTERED ([IP1], [IP2], [IP3], [IP4]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [FK_SiteIPRanges_Sites] FOREIGN KEY ([SiteID]) REFERENCES [dbo].[Sites] ([SiteID]) ON DELETE CASCADE  ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' SiteName is unique case-insensitively. Address states no nullability, so it follows the
    ''' session's ANSI null default setting.
    ''' </summary>
    Friend Function InitSites() As String
        Dim s As String = "CREATE TABLE [dbo].[Sites] (" & cr
        s &= "[SiteID] [smallint] NOT NULL ," & cr
        s &= "[SiteName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "[Address] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS, " & cr
        s &= "CONSTRAINT [PK_Sites] PRIMARY KEY CLUSTERED ([SiteID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_Sites] UNIQUE NONCLUSTERED ([SiteName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Description alone is unique and Version is not part of that key. Two rows with the same
    ''' description but different versions, such as ('X', '1.0') and ('X', '2.0'), collide.
    ''' ShowOnComputer defaults inline to 1, while Approved and CAL get defaults only from
    ''' BuildDefaultValues. SoftwareGroups must exist first; GroupID is nullable, and deleting a
    ''' group still referenced fails.
    ''' </summary>
    Friend Function InitSoftware() As String
        Dim s As String = "CREATE TABLE [dbo].[Software] (" & cr
        s &= "[SoftwareID] [int] NOT NULL ," & cr
        s &= "[Description] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Version] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Approved] [bit] NOT NULL ," & cr
        s &= "[CAL] [smallint] NOT NULL ," & cr
        s &= "[GroupID] [int] NULL, " & cr
        s &= "[ShowOnComputer] [bit] NOT NULL DEFAULT 1, " & cr
        s &= "CONSTRAINT [PK_Software] PRIMARY KEY CLUSTERED ([SoftwareID]) WITH  FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [IX_Software] UNIQUE  NONCLUSTERED ([Description]) WITH FILLFACTOR = 90, "
        s &= "CONSTRAINT [FK_Software_SoftwareGroups] FOREIGN KEY ([GroupID]) REFERENCES [dbo].[SoftwareGroups] ([GroupID]) ON UPDATE CASCADE " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' The primary key is NONCLUSTERED, so the table has no clustered index. GroupName carries no
    ''' unique constraint, so duplicate names are accepted.
    ''' </summary>
    Friend Function InitSoftwareGroups() As String
        Dim s As String = "CREATE TABLE [dbo].[SoftwareGroups] (" & cr
        s &= "[GroupID] [int] NOT NULL ," & cr
        s &= "[GroupName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Approved] [bit] NOT NULL ," & cr
        s &= "[CAL] [smallint] NOT NULL, " & cr
        s &= "CONSTRAINT [PK_SoftwareGroups] PRIMARY KEY NONCLUSTERED ([GroupID]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Top level of the solution hierarchy. The key is smallint to match SolutionSubCats.CatID.
    ''' </summary>
    Friend Function InitSolutionCats() As String
        Dim s As String = "CREATE TABLE [SolutionCats] ("
        s &= "[CatID] [smallint] NOT NULL , "
        s &= "[CatName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "CONSTRAINT [PK_SolutionCats] PRIMARY KEY  CLUSTERED ([CatID])  ON [PRIMARY] "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Deleting a category cascades to its subcategories, and fails if JobSolutions still
    ''' references any of them.
    ''' </summary>
    Friend Function InitSolutionSubCats() As String
        Dim s As String = "CREATE TABLE [SolutionSubCats] ("
        s &= "[SubCatID] [smallint] NOT NULL , "
        s &= "[SubCatName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , "
        s &= "[CatID] [smallint] NOT NULL , "
        s &= "CONSTRAINT [PK_SolutionSubCats] PRIMARY KEY  CLUSTERED ([SubCatID])  ON [PRIMARY] , "
        s &= "CONSTRAINT [FK_SolutionSubCats_SolutionCats] FOREIGN KEY ([CatID]) REFERENCES [SolutionCats] ([CatID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        s &= ") ON [PRIMARY]"
        Return s
    End Function
    ''' <summary>
    ''' Date and time are kept in two NOT NULL datetime columns. The nonclustered primary key leaves
    ''' the table without a clustered index, and BuildIndex adds indexes on LogDate and CatID.
    ''' SysLogCats must exist first, and a category still in use cannot be deleted.
    ''' </summary>
    Friend Function InitSysLog() As String
        Dim s As String = "CREATE TABLE [dbo].[SysLog] (" & cr
        s &= "[LogID] [int] NOT NULL ," & cr
        s &= "[LogDate] [datetime] NOT NULL ," & cr
        s &= "[LogTime] [datetime] NOT NULL ," & cr
        s &= "[UserName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[CatID] [int] NOT NULL ," & cr
        s &= "[Details] [nvarchar] (2000) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [pk_SysLog] PRIMARY KEY NONCLUSTERED ([LogID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [fk_SysLog_SysLogCats] FOREIGN KEY ([CatID]) REFERENCES [dbo].[SysLogCats] ([CatID]) " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' CatID is int to match SysLog.CatID. Names are unique under the case-insensitive collation.
    ''' </summary>
    Friend Function InitSysLogCats() As String
        Dim s As String = "CREATE TABLE [dbo].[SysLogCats] (" & cr
        s &= "[CatID] [int] NOT NULL ," & cr
        s &= "[CatName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [PK_SysLogCats] PRIMARY KEY CLUSTERED ([CatID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [UNQ_SysLogCats] UNIQUE NONCLUSTERED ([CatName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' Tasks reference GroupID without a cascade, so a group that still has tasks cannot be
    ''' deleted.
    ''' </summary>
    Friend Function InitTaskGroups() As String
        Dim s As String = "CREATE TABLE [dbo].[TaskGroups] (" & cr
        s &= "[GroupID] [smallint] NOT NULL ," & cr
        s &= "[GroupName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " & cr
        s &= "CONSTRAINT [pk_taskgroups] PRIMARY KEY CLUSTERED ([GroupID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [unq_taskgroups] UNIQUE NONCLUSTERED ([GroupName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' GroupID is NOT NULL, so every task belongs to an existing TaskGroups row, which must be
    ''' created first. Permissions references TaskID with a cascade.
    ''' </summary>
    Friend Function InitTasks() As String
        Dim s As String = "CREATE TABLE [dbo].[Tasks] (" & cr
        s &= "[TaskID] [smallint] NOT NULL ," & cr
        s &= "[TaskName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[GroupID] [smallint] NOT NULL, " & cr
        s &= "CONSTRAINT [pk_tasks] PRIMARY KEY CLUSTERED ([TaskID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [fk_tasks_taskgroups] FOREIGN KEY ([GroupID]) REFERENCES [dbo].[TaskGroups] ([GroupID]) " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
    ''' <summary>
    ''' UserName is unique case-insensitively. Expired is a NOT NULL bit with no default, so inserts
    ''' must supply it. RoleMembers references UserID with a delete cascade, so removing a user
    ''' removes their memberships.
    ''' </summary>
    Friend Function InitUsers() As String
        Dim s As String = "CREATE TABLE [dbo].[Users] (" & cr
        s &= "[UserID] [smallint] NOT NULL ," & cr
        s &= "[UserName] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[DisplayName] [nvarchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Phone] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Email] [varchar] (255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & cr
        s &= "[Pwd] [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & cr
        s &= "[Expired] [bit] NOT NULL, " & cr
        s &= "CONSTRAINT [pk_users] PRIMARY KEY CLUSTERED ([UserID]) WITH FILLFACTOR = 90, " & cr
        s &= "CONSTRAINT [unq_users] UNIQUE NONCLUSTERED ([UserName]) WITH FILLFACTOR = 90 " & cr
        s &= ") ON [PRIMARY]" & cr
        Return s
    End Function
End Module
