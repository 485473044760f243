''' <summary>
''' One product a deployment profile is authorised to patch (clsProfile.Products). Nothing in the
''' tree reads a member of it, so it carries none.
''' </summary>
Public Class clsAuthorisedProducts
End Class
