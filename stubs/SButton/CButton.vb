' Stand-in for the third-party SButton themed button library, which the package registry here
' does not serve: a plain Button whose theme colour is its back colour.
Public Class CButton
    Inherits Button

    Public Enum Themes
        Minimal
    End Enum

    Public Property ButtonTheme As Themes = Themes.Minimal

    Public Property ThemeColor As Color
        Get
            Return BackColor
        End Get
        Set(value As Color)
            BackColor = value
        End Set
    End Property
End Class
