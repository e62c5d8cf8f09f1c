''' <summary>
''' Holds integer command codes by range: 0 for no command, 101-107 for inserting shapes, 1000-1003
''' for viewport and text placement, 2001-2002 for inclinometer actions, and 99001 for setting the
''' DXF export origin.
''' </summary>
Structure sCommand
    Private unusedMember As Integer

    Public Const NO_COMMAND As Integer = 0

    ''' <summary>
    ''' Values 101-103 are also used by the snap codes in sAccesoryType, so a bare integer alone
    ''' does not show which set it belongs to.
    ''' </summary>
    Public Const INSERT_POINT As Integer = 101
    Public Const INSERT_LINE As Integer = 102
    Public Const INSERT_POLYLINE As Integer = 103
    Public Const INSERT_CIRCLE As Integer = 104
    Public Const INSERT_ELLIPSE As Integer = 105
    Public Const INSERT_ARC As Integer = 106
    Public Const INSERT_RECTANGLE As Integer = 107

    Public Const SET_DXF_EXPORT_ORIGIN As Integer = 99001

    Public Const SET_VIEWPORT As Integer = 1000
    Public Const SET_VIEWPORT_FIXED As Integer = 1001
    Public Const ADD_VIEWPORT_FIXED As Integer = 1002
    Public Const SET_TEXT_POS As Integer = 1003

    Public Const MOVE_INCLINOMETER As Integer = 2001
    Public Const DISPLAY_INCLINOMETER_INFO As Integer = 2002
End Structure
