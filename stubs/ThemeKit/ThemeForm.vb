' Stand-in for BurtonSoftware.ThemeKit, which no package registry serves: a plain Form that holds
' the Style and Theme the form's designer sets. It paints no theme.
Public Class ThemeForm
    Inherits System.Windows.Forms.Form

    Public Property Style As String
    Public Property Theme As String
End Class
