Imports System.Drawing.Printing

''' <summary>
''' Read-only text panel that scrolls by moving itself inside its parent, and can render a character
''' range onto a printed page.
''' </summary>
Public Class RTFForm
    Inherits RichTextBoxEx


    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    ''' <summary>
    ''' ScrollTop is the new Top, zero or negative; raised only by drag scrolling, never by the
    ''' wheel.
    ''' </summary>
    Public Event ScrollValue(ByVal sender As Object, ByVal ScrollTop As Single)
    Public ignoreMouseDown As Boolean = False
    Private _SettingUp As Boolean
    Private ButDown As Boolean
    Private StartScroll As Single
    Private StartTop As Single
    Private moving As Boolean
    ''' <summary>
    ''' Print bounds come in hundredths of an inch and EM_FORMATRANGE wants twips, so 100 becomes
    ''' 1440.
    ''' </summary>
    Private Const AnInch As Double = 14.4
    Private Const WM_USER As Integer = &H400S
    Private Const EM_FORMATRANGE As Integer = WM_USER + 57
    Private Declare Ansi Function SendMessage Lib "USER32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    Private Structure CHARRANGE
        Dim cpMin As Integer
        Dim cpMax As Integer
    End Structure
    Private Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    Private Structure FORMATRANGE
        Dim hdc As IntPtr
        Dim hdcTarget As IntPtr
        Dim rc As RECT
        Dim rcPage As RECT
        Dim chrg As CHARRANGE
    End Structure
    
    ''' <summary>
    ''' Clearing the selection keeps text from being highlighted; skipped while SettingUp so loading
    ''' content is left alone.
    ''' </summary>
    Protected Overrides Sub OnSelectionChanged(ByVal e As System.EventArgs)
        If Not SettingUp Then
            Me.Hide()
            MyBase.SelectionLength = 0
            Me.Show()
        End If
    End Sub

    Public Function Print(ByVal charFrom As Integer, ByVal charTo As Integer, ByVal e As System.Drawing.Printing.PrintPageEventArgs) As Integer
        Dim Range As CHARRANGE
        Dim pointer As IntPtr
        Dim ret As IntPtr

        Dim fmtRange As FORMATRANGE
        Dim rectMargin As RECT
        Dim rectPage As RECT

        Range.cpMin = charFrom
        Range.cpMax = charTo

        rectMargin.Top = CType((e.MarginBounds.Top * AnInch), Integer)
        rectMargin.Bottom = CType((e.MarginBounds.Bottom * AnInch), Integer)
        rectMargin.Left = CType((e.MarginBounds.Left * AnInch), Integer)
        rectMargin.Right = CType((e.MarginBounds.Right * AnInch), Integer)

        rectPage.Top = CType((e.PageBounds.Top * AnInch), Integer)
        rectPage.Bottom = CType((e.PageBounds.Bottom * AnInch), Integer)
        rectPage.Left = CType((e.PageBounds.Left * AnInch), Integer)
        rectPage.Right = CType((e.PageBounds.Right * AnInch), Integer)

        Dim hdc As IntPtr
        hdc = e.Graphics.GetHdc()

        fmtRange.chrg = Range
        fmtRange.hdc = hdc
        fmtRange.hdcTarget = hdc
        fmtRange.rc = rectMargin
        fmtRange.rcPage = rectPage

        ret = IntPtr.Zero
        pointer = IntPtr.Zero
        ' A nonzero wParam makes the control draw, not just measure.
        pointer = New IntPtr(1)
        Dim lp As IntPtr = IntPtr.Zero
        lp = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(System.Runtime.InteropServices.Marshal.SizeOf(fmtRange))
        System.Runtime.InteropServices.Marshal.StructureToPtr(fmtRange, lp, False)
        ' Returns the index of the first character that did not fit, which becomes the next page's
        ' charFrom.
        ret = SendMessage(Handle, EM_FORMATRANGE, pointer, lp)
        ' Freed only after SendMessage returns, because the control reads the structure during the
        ' call.
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(lp)


        ' Must pair with GetHdc before the Graphics is used again.
        e.Graphics.ReleaseHdc(hdc)
        Print = ret.ToInt32()
    End Function
    Private Sub RTF_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyClass.MouseDown
        ' Only one press is ignored, since the flag resets here.
        If Not ignoreMouseDown Then
            ButDown = True
            StartScroll = e.Y
            StartTop = Me.Top
        Else
            ignoreMouseDown = False
        End If
    End Sub
    Private Sub DoScroll(ByVal moveAmt As Integer)
        moving = True
        ' Top stays between -(Height - Parent.Height) and 0; with 1000 and 400 that is -600 to 0.
        Dim moveTop As Integer = Me.Top + (moveAmt - StartScroll)
        If moveTop > 0 Then
            Me.Top = 0
        ElseIf Math.Abs(moveTop) > Math.Max(0, Me.Height - Parent.Height) Then
            Me.Top = -1 * Math.Max(0, Me.Height - Parent.Height)
        Else
            Me.Top = moveTop
        End If
        Me.Refresh()
    End Sub
    Private Sub ScrollRTF(ByVal moveAmt As Integer)
        ' Movements of 4 pixels or less count as a tap, not a scroll.
        If Math.Abs(moveAmt - StartScroll) > 4 Then
            DoScroll(moveAmt)
            RaiseEvent ScrollValue(Me, Me.Top)
            StartTop = Me.Top
        End If
    End Sub
    Private Sub RTF_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyClass.MouseMove
        If ButDown Then
            ScrollRTF(e.Y)
        End If
    End Sub
    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyClass.MouseWheel
        Dim moveAmt As Integer
        ' One wheel notch of 120 moves 60 pixels; StartScroll is zeroed so the delta is used
        ' directly.
        moveAmt = e.Delta / 2
        StartScroll = 0
        DoScroll(moveAmt)
    End Sub
    Private Sub RTF_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyClass.MouseUp
        ButDown = False
        moving = False
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub
    Private Sub RichTextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RichTextBox1.TextChanged

    End Sub

    Private Sub InitializeComponent()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RichTextBox1.Location = New System.Drawing.Point(0, 0)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(100, 96)
        Me.RichTextBox1.TabIndex = 0
        Me.RichTextBox1.Text = ""
        Me.ResumeLayout(False)

    End Sub

    Public Property SettingUp() As Boolean
        Get
            Return _SettingUp
        End Get
        Set(ByVal value As Boolean)
            _SettingUp = value
        End Set
    End Property
End Class
