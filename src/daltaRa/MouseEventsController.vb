Imports System.Runtime.InteropServices

''' <summary>
''' Drops the mouse clicks queued while the program was busy (e.g. during a scan), so they do not
''' reach the page afterwards.
''' </summary>
Public Class MouseEventsController

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeMessage
        Public hWnd As IntPtr
        Public msg As UInteger
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As UInteger
        Public ptX As Integer
        Public ptY As Integer
    End Structure

    Private Const WM_MOUSEFIRST As UInteger = &H200
    Private Const WM_MOUSELAST As UInteger = &H20E
    Private Const PM_REMOVE As UInteger = &H1

    Private Declare Auto Function PeekMessage Lib "user32" (ByRef lpMsg As NativeMessage, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As UInteger, ByVal wMsgFilterMax As UInteger, ByVal wRemoveMsg As UInteger) As Boolean

    Public Shared Sub FlushMouseMessages()
        Try
            Dim m As New NativeMessage
            While PeekMessage(m, IntPtr.Zero, WM_MOUSEFIRST, WM_MOUSELAST, PM_REMOVE)
            End While
        Catch ex As Exception
            ' No Windows message queue to read (e.g. under Mono): nothing is dropped.
        End Try
    End Sub

End Class
