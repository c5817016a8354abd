Namespace Export

    ''' <summary>
    ''' The export of records (System > Records > Export), which Exporter hosts. It belongs to the
    ''' records' work; until that is written it says so when made.
    ''' </summary>
    Public Class ExportForm
        Inherits System.Windows.Forms.Form

        Public Sub New()
            Throw New NotImplementedException("daltaRa.Export.ExportForm")
        End Sub

        Public Sub SetDateButtonsFontSizeAndBorder(ByVal font As Font, ByVal borderColor As Color, ByVal borderWidth As Integer)
            Throw New NotImplementedException("ExportForm.SetDateButtonsFontSizeAndBorder")
        End Sub

        Public Sub SetExportButtonFontSizeAndBorder(ByVal font As Font, ByVal borderColor As Color, ByVal borderWidth As Integer)
            Throw New NotImplementedException("ExportForm.SetExportButtonFontSizeAndBorder")
        End Sub

        Public Sub SetDateBoxesSize(ByVal width As Integer, ByVal height As Integer)
            Throw New NotImplementedException("ExportForm.SetDateBoxesSize")
        End Sub

        Public Sub SetCheckBoxFont(ByVal font As Font)
            Throw New NotImplementedException("ExportForm.SetCheckBoxFont")
        End Sub

    End Class

End Namespace
