''' <summary>
''' This form has no members of its own; only its designer file sets it up.
''' </summary>
Friend Class KBAlpha_2

End Class
