''' <summary>
''' Its look comes from the designer file: borderless, without a control box.
''' </summary>
Friend Class CalibData

End Class
