' Declares sequential-layout structures and a callback signature so the form's Win32 interop calls
' can exchange points, low-level mouse hook data and rectangles with unmanaged code.
Imports System.Runtime.InteropServices

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "成员变量"

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure API_POINT
        Dim x As Int32
        Dim y As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MSLLHOOKSTRUCT
        Dim pt As API_POINT
        Dim mouseData As Int32
        Dim flags As Int32
        Dim time As Int32
        ''' <summary>
        ''' IntPtr keeps this field pointer-sized, so the layout matches on both 32- and 64-bit
        ''' processes.
        ''' </summary>
        Dim dwExtraInfo As IntPtr
    End Structure


    Private Delegate Function LowLevelMouseHookProc(nCode As Integer, wParam As Int32, ByRef lParam As MSLLHOOKSTRUCT) As Int32

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure RECT
        Dim left As Int32
        Dim top As Int32
        Dim right As Int32
        Dim bottom As Int32
    End Structure
#End Region


End Class
