Public Class ButtonProperties
    Public mEnabled As Boolean
    Public mWidth As Integer
    Public mStyle As eHLStyle
    Public mPermission As Permissions.EnumPermission
    Public mText As String
    Public mTag As String
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="width">width in pixels</param>
    ''' <param name="enabled">Enableflag</param>
    ''' <param name="text">Text to be displayed</param>
    Public Sub New(width As Integer, enabled As Boolean, text As String, style As eHLStyle, Permission As Permissions.EnumPermission)
        mWidth = width
        mEnabled = enabled
        mStyle = style
        mText = text
        ' This overload always uses the text as the tag.
        mTag = text
        mPermission = Permission
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="width">width in pixels</param>
    ''' <param name="enabled">Enable flag</param>
    ''' <param name="text">button text</param>
    ''' <param name="tag">button tag, also text if "" default</param>
    ''' <param name="style">button high lite style</param>
    ''' <param name="Permission">user permission to access</param>
    Public Sub New(width As Integer, enabled As Boolean, text As String, Optional tag As String = "",
                   Optional style As eHLStyle = eHLStyle.Normal,
                   Optional Permission As Permissions.EnumPermission = Permissions.EnumPermission.Override)
        mWidth = width
        mEnabled = enabled
        mTag = tag
        ' An empty tag falls back to the text, so mTag is empty only when text is.
        If tag = "" Then
            mTag = text
        End If
        mStyle = style
        mText = text
        mPermission = Permission
    End Sub
    Public Enum eHLStyle
        Normal
        List
    End Enum
End Class
