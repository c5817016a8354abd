Imports System.Runtime.InteropServices

''' <summary>
''' A RichTextBox that holds links whose shown text differs from their target: the link is stored
''' as "text#target" with "#target" hidden, so LinkClicked reports "text#target".
''' </summary>
Public Class RichTextBoxEx
    Inherits RichTextBox

    Private Const WM_USER As Integer = &H400
    Private Const EM_SETCHARFORMAT As Integer = WM_USER + 68
    Private Const SCF_SELECTION As Integer = &H1
    Private Const CFM_LINK As Integer = &H20
    Private Const CFE_LINK As Integer = &H20

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure CHARFORMAT2
        Public cbSize As Integer
        Public dwMask As Integer
        Public dwEffects As Integer
        Public yHeight As Integer
        Public yOffset As Integer
        Public crTextColor As Integer
        Public bCharSet As Byte
        Public bPitchAndFamily As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public szFaceName As Char()
        Public wWeight As Short
        Public sSpacing As Short
        Public crBackColor As Integer
        Public lcid As Integer
        Public dwReserved As Integer
        Public sStyle As Short
        Public wKerning As Short
        Public bUnderlineType As Byte
        Public bAnimation As Byte
        Public bRevAuthor As Byte
        Public bReserved1 As Byte
    End Structure

    Private Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Public Sub New()
        MyBase.New()
        DetectUrls = False
    End Sub

    ''' <summary>
    ''' Puts the link "text" to "hyperlink" at position, over the selected text there. source names
    ''' the page that asks (help, errors, description).
    ''' </summary>
    Public Sub InsertLink(ByVal text As String, ByVal hyperlink As String, ByVal position As Integer, Optional ByVal source As Object = Nothing)
        If position < 0 OrElse position > Me.Text.Length Then position = Me.Text.Length
        Me.SelectionStart = position
        Me.SelectedRtf = "{\rtf1\ansi " & EscapeRtf(text) & "\v #" & EscapeRtf(hyperlink) & "\v0}"
        Me.Select(position, text.Length + hyperlink.Length + 1)
        SetSelectionLink(True)
        Me.Select(position + text.Length + hyperlink.Length + 1, 0)
    End Sub

    ''' <summary>
    ''' The link put where the selection is.
    ''' </summary>
    Public Sub InsertLink(ByVal text As String, ByVal hyperlink As String, ByVal source As String)
        InsertLink(text, hyperlink, Me.SelectionStart, source)
    End Sub

    ''' <summary>
    ''' Marks the selected text as a link, or clears the mark. Where the control's native link
    ''' format can't be had, the text stays plain.
    ''' </summary>
    Public Sub SetSelectionLink(ByVal link As Boolean)
        Dim cf As New CHARFORMAT2
        cf.cbSize = Marshal.SizeOf(cf)
        cf.dwMask = CFM_LINK
        cf.dwEffects = If(link, CFE_LINK, 0)
        Dim lParam As IntPtr = Marshal.AllocCoTaskMem(cf.cbSize)
        Try
            Marshal.StructureToPtr(cf, lParam, False)
            SendMessage(Me.Handle, EM_SETCHARFORMAT, New IntPtr(SCF_SELECTION), lParam)
        Catch ex As Exception
            ' No native rich edit control (e.g. under Mono): the link stays plain text.
        Finally
            Marshal.FreeCoTaskMem(lParam)
        End Try
    End Sub

    Friend Shared Function EscapeRtf(ByVal s As String) As String
        Return s.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
    End Function

End Class
