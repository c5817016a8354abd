''' <summary>
''' Flag values for the winmm PlaySound call. Combine them with Or, for example SND_ASYNC Or
''' SND_FILENAME.
''' </summary>
Public Class PlaySound


    'Constants needed for play sound
    Public Const SND_SYNC = &H0      'play synchronously (default) 
    Public Const SND_ASYNC = &H1     'play asynchronously 
    Public Const SND_NODEFAULT = &H2 'silence not default, if sound not found 
    Public Const SND_MEMORY = &H4    'lpszSoundName points to a memory file 
    Public Const SND_ALIAS = &H10000 'name is a WIN.INI [sounds] entry 
    Public Const SND_FILENAME = &H20000 'name is a file name 
    Public Const SND_RESOURCE = &H40004 'name is a resource name or atom 


    Public Declare Auto Function ce Lib "winmm.dll" Alias "PlaySound" _
                             (ByVal name As String, ByVal hmod As Int32, ByVal flags As Int32) As Int32
    ''' <summary>
    ''' Byte-array overload for use with SND_MEMORY, where the sound data itself is passed.
    ''' </summary>
    Public Declare Auto Function ce Lib "winmm.dll" Alias "PlaySound" _
                             (ByVal name() As Byte, ByVal hmod As Int32, ByVal flags As Int32) As Int32

End Class
