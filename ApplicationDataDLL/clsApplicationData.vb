''' <summary>
''' Settings data shared with LanviRo: the contacts a user may report to.
''' </summary>
Public Class clsApplicationData

    Public Class clsTaltetraSettings

        Public Class clsSharpContact
            Public name As String
            Public username As String
            Public desc As String
            ''' <summary>Path of the contact's picture file; empty for none.</summary>
            Public imgLocation As String
        End Class

    End Class

End Class
