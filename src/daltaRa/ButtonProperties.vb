Option Strict On
Option Explicit On

Imports daltaRa.Common

Public Class ButtonProperties
  Public mEnabled As Boolean
  Public mWidth As Integer
  Enum eHLStyle
    Normal = 0
    List = 1
  End Enum

  Public mStyle As eHLStyle
  Public mPermission As EnumPermission
  Public mText As String
  Public mTag As String

  Sub New(ByVal width As Integer, ByVal enabled As Boolean, ByVal text As String, ByVal style As eHLStyle, ByVal Permission As EnumPermission)
    mWidth = width
    mEnabled = enabled
    mStyle = style
    mText = text
    ' This overload takes no tag, so the caption always serves as the lookup tag.
    mTag = text
    mPermission = Permission
  End Sub

  Sub New(ByVal width As Integer, ByVal enabled As Boolean, ByVal text As String, Optional ByVal tag As String = "", Optional ByVal style As eHLStyle = eHLStyle.Normal, Optional ByVal Permission As EnumPermission = CType(0, EnumPermission))
    Me.mWidth = width
    Me.mEnabled = enabled
    Me.mTag = tag
    ' VB string equality treats Nothing as "", so a null tag also falls back to the caption.
    If tag = "" Then mTag = text
    mStyle = style
    mText = text
    mPermission = Permission
  End Sub
End Class
