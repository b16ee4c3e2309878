''' <summary>
''' Gives each administrative operation a fixed integer code, grouped by area. In most groups the
''' final digit marks the action: 1 add, 2 edit, 3 delete. Every value is written out, so moving
''' lines changes no code, and a new member needs its own unused number.
''' </summary>
Public Enum Task
    ComputerAdd = 11
    ComputerEdit = 12
    ComputerDelete = 13
    ComputerPeripheralAdd = 14
    ComputerPeripheralEdit = 15
    ComputerPeripheralDelete = 16
    ComputerSoftwareDelete = 17
    ComputerDriveDelete = 18
    ''' <summary>
    ''' These status codes sit with the computer codes in the listing but take the 71–73 range, so
    ''' the list is not in numeric order.
    ''' </summary>
    ComputerStatusAdd = 71
    ComputerStatusEdit = 72
    ComputerStatusDelete = 73

    SoftwareAdd = 21
    SoftwareEdit = 22
    SoftwareDelete = 23
    SoftwareGroupAdd = 24
    SoftwareGroupEdit = 25
    SoftwareGroupDelete = 26
    SoftwareAuthorization = 27
    SoftwareLicense = 28
    SoftwareAppearance = 29

    DepartmentAdd = 31
    DepartmentEdit = 32
    DepartmentDelete = 33

    SiteAdd = 41
    SiteEdit = 42
    SiteDelete = 43
    SiteIPAdd = 44
    SiteIPDelete = 45

    MachineTypeAdd = 51
    MachineTypeEdit = 52
    MachineTypeDelete = 53

    PeripheralAdd = 61
    PeripheralEdit = 62
    PeripheralDelete = 63
    BrandAdd = 64
    BrandEdit = 65
    BrandDelete = 66
    CategoryAdd = 67
    CategoryEdit = 68
    CategoryDelete = 69

    IPFilterAdd = 91
    IPFilterEdit = 92
    IPFilterDelete = 93

    LogDelete = 101

    UserAdd = 111
    UserEdit = 112
    UserDelete = 113
    UserPasswordChange = 114
    RoleAdd = 115
    RoleDelete = 116
    RolePermissionChange = 117
    RoleMemberChange = 118

    ConfigEdit = 121

    ''' <summary>
    ''' From here the codes move into a separate 200s series.
    ''' </summary>
    ServiceCallAdd = 211
    ServiceCallEdit = 212

    ProblemCatAdd = 221
    ProblemCatEdit = 222
    ProblemCatDelete = 223

    SolutionCatAdd = 231
    SolutionCatEdit = 232
    SolutionCatDelete = 233

    CallStatusAdd = 241
    CallStatusEdit = 242
    CallStatusDelete = 243

    SIAdd = 251
    SIEdit = 252
    SIDelete = 253
End Enum
