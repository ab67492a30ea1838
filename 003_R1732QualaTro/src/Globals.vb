''' <summary>
''' Holds process-wide state that the forms share. The report date range and camera flag are read
''' from My.Settings when the module is first used. It also holds the current AppState, the chosen
''' work group, zone and cart, the database manager, the lookup lists and the signed-in employees.
''' Reference fields start as Nothing: frmStartUp creates DBMgr if it is missing, and frmZoneSelect
''' reads AllZones and writes CurrentZone.
''' </summary>
Public Module Globals

    Public IsReadOnly As Boolean
    Public ReportDateTo As DateTime = My.Settings.ReportDateTo
    Public ReportDateFrom As DateTime = My.Settings.ReportDateFrom
    Public VideoCam As WebCam
    Public UseCamera As Boolean = My.Settings.UseCamera


    Public Enum AppState
        EmployeeBadge
        CheckIn
        CheckOut
        InitializeTags
        DecommissionTags
        IDLE
    End Enum

    Public CurrentState As AppState

    Public CurrentWorkGroup As String
    Public CurrentZone As String
    Public CartID As String

    Public DBMgr As DBManager

    Public AllZones As List(Of String)
    Public AllWorkGroups As List(Of String)
    Public AllRemarks As List(Of String)

    Public CurrentUsers As List(Of EmployeeRecord)
    Public CurrentlyCheckingIn As EmployeeRecord
    Public CurrentlyCheckingOut As EmployeeRecord

    Public WithEvents ReadBadge As frmReadBadge
    Public WithEvents ReadTools As frmReadTool

    Public ToolTypes As AutoCompleteStringCollection
    Public ToolTypesEdited As AutoCompleteStringCollection

    Public Enum ToolDispositionEnum
        Consumed
        Installed
        Removed
    End Enum

    Public Const ASSET_TYPE_EMPLOYEE As Char = "E"c
    Public Const ASSET_TYPE_TOOL As Char = "T"c
    Public Const TAG_ASSOC_ACTION_CODE_ASSOCIATE As Char = "A"c
    Public Const TAG_ASSOC_ACTION_CODE_DISASSOCIATE As Char = "D"c

    Public MessageTimeOut As Integer
    Public PhotoTimeOut As Integer

End Module
