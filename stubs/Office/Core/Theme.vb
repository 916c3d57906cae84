' Stand-in for the Office 2007 shared library (Microsoft.Office.Core): a document theme, its colours and fonts.
Namespace Global.Microsoft.Office.Core

    Public Class ThemeColor
        Public Property RGB As Integer
    End Class

    Public Class ThemeColorScheme
        Private ReadOnly pioColors As New Dictionary(Of MsoThemeColorSchemeIndex, ThemeColor)

        Public Function Colors(ByVal index As MsoThemeColorSchemeIndex) As ThemeColor
            ' An index never set gives a new ThemeColor with RGB 0 here, unlike Office, which
            ' reads the theme's colour.
            If Not pioColors.ContainsKey(index) Then pioColors(index) = New ThemeColor
            Return pioColors(index)
        End Function
    End Class

    Public Class ThemeFont
        Public Property Name As String
    End Class

    Public Class ThemeFonts
        Private ReadOnly pioFonts As New Dictionary(Of MsoFontLanguageIndex, ThemeFont)

        Default Public ReadOnly Property Item(ByVal index As MsoFontLanguageIndex) As ThemeFont
            Get
                If Not pioFonts.ContainsKey(index) Then pioFonts(index) = New ThemeFont
                Return pioFonts(index)
            End Get
        End Property
    End Class

    Public Class ThemeFontScheme
        Public ReadOnly Property MajorFont As New ThemeFonts
        Public ReadOnly Property MinorFont As New ThemeFonts
    End Class

    Public Class OfficeTheme
        Public ReadOnly Property ThemeColorScheme As New ThemeColorScheme
        Public ReadOnly Property ThemeFontScheme As New ThemeFontScheme
    End Class

End Namespace
