' Holds integer codes for drawing element kinds, selection and polar aids, info and inclinometer
' actions, and snap modes, each group in its own numeric range so no two codes share a value.
Imports System.Drawing
Imports System.Windows.Forms
Imports System

Structure sAccesoryType
    ''' <summary>
    ''' Visual Basic requires a structure to have at least one instance field, and shared constants
    ''' do not count.
    ''' </summary>
    Private unusedMember As Integer

    Public Const NONE As Integer = 0
    Public Const LINE As Integer = 1
    Public Const POLYLINE As Integer = 2
    Public Const RECTANGLE As Integer = 3
    Public Const POINT As Integer = 4
    Public Const CIRCLE As Integer = 5
    Public Const RECTANGLE_FIXED As Integer = 6
    Public Const TEXT As Integer = 7

    Public Const SELECTION_BOX As Integer = 10
    Public Const POLAR As Integer = 11

    Public Const INFO As Integer = 1001
    Public Const INCLINOMETER_MOVE As Integer = 1002

    Public Const snap_POINT As Integer = 101
    Public Const snap_END As Integer = 102
    Public Const snap_MID As Integer = 103
End Structure
