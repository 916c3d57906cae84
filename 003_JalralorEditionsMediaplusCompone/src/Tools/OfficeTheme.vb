Imports Microsoft.Office.Core

Namespace Tools

    ''' <Summary>
    ''' Classe permettant de manipuler les objets OfficeTheme. 
    ''' </Summary>
    Public Class OfficeTheme

        Private pioOfficeTheme As System.Array = Nothing

        ''' <Summary>
        ''' Permet de savoir si un thème est spécifique à Média+ Formation
        ''' </Summary>
        Public Function isUrbainTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

            Dim oColorsDefault() As Integer = {0, &HFFFFFF, &H564442, &HDEDEDE, &H8A5453, &H868043, &HA34DA0, &H2D65C4, &H3D5D8B, &HB5925C, &HBDAF67, &H74A8C2}
            Dim oMajorFontDefault() As String = {"Trebuchet MS", "", ""}
            Dim oMinorFontDefault() As String = {"Georgia", "", ""}

            Try

                'Etape 1 : Analyser les couleurs du thème
                'Pour cela on compare les couleurs du thème avec la table des couleurs d'un thème Média+
                For indice As Integer = 0 To MsoThemeColorSchemeIndex.msoThemeColorFollowedHyperlink - 1
                    ' Index i of oColorsDefault is checked against theme color i + 1, so the array
                    ' must list the twelve colors in MsoThemeColorSchemeIndex order, ending with
                    ' the followed hyperlink color.
                    If oTheme.ThemeColorScheme.Colors(CType(indice + 1, MsoThemeColorSchemeIndex)).RGB <> oColorsDefault(indice) Then
                        ' The first mismatch stops the check.
                        Return False
                    End If
                Next indice

                For indice As Integer = 0 To 2
                    ' Index i of oMajorFontDefault is checked against font language i + 1, so the
                    ' array order must follow MsoFontLanguageIndex.
                    If oTheme.ThemeFontScheme.MajorFont.Item(CType(indice + 1, MsoFontLanguageIndex)).Name <> oMajorFontDefault(indice) Then
                        Return False
                    End If
                Next indice

                For indice As Integer = 0 To 2
                    If oTheme.ThemeFontScheme.MinorFont.Item(CType(indice + 1, MsoFontLanguageIndex)).Name <> oMinorFontDefault(indice) Then
                        Return False
                    End If
                Next indice

            Catch ex As Editions.Common.Exceptions.WindowsApplicationException
                ' Already wrapped errors pass through unchanged, so they keep their own error
                ' number.
                Throw
            Catch ex As Exception
                ' Any other failure, such as from the Office object calls, is wrapped with this
                ' class's error number.
                Throw New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", ex) With {.ErrorNumber = CType(enuExceptionNumber.OfficeTheme_isUrbainTheme_Error, Integer)}
            End Try

            'Les couleurs sont bien de Média+
            Return True

        End Function

        '<Summary>
        ' Enumération des numéros d'erreur
        '</Summary>
        Friend Enum enuExceptionNumber As Integer

            OfficeTheme_isUrbainTheme_Error = 2032091

        End Enum

    End Class

End Namespace
