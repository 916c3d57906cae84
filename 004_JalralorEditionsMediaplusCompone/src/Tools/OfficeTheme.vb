Namespace Tools
''' <summary>
''' OfficeTheme Class
''' </summary>
''' <remarks></remarks>
Public Class OfficeTheme
  '''<summary>
  ''' Declaration des classes utilisées pour la validation de la methode SetTheme()
  ''' </summary>
  ''' <remarks></remarks>
  Private pioOfficeTheme As Array = Nothing

#Region "Property"

  ''' <summary>
  ''' Getter Property of Office theme Properties
  ''' </summary>
  ''' <returns>Array Format</returns>
  ''' <remarks></remarks>
  Default Public ReadOnly Property getPropertiesTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array
    Get
      ' Default property: instance(oTheme) rebuilds the array from the theme on each call; nothing
      ' is cached between calls.
      Return PropertyTheme(oTheme)

    End Get
  End Property
#End Region

#Region "Public Function"

  ''' <summary>
  ''' Implémente la methode pour verifier si les deux tableaux sont identique
  ''' </summary>
  ''' <param name="tarray1">Array Source</param>
  ''' <param name="tArray2">Array Destination</param>
  ''' <returns>Boolean</returns>
  ''' <remarks></remarks>
  Public Function isEqualArrayPropertiesTheme(ByVal tarray1 As Array, ByVal tArray2 As Array) As Boolean

    ' Written before Try so the Unindent in Finally always pairs with this Indent, even on early
    ' return or error.
    Trace.WriteLine("DEBUT function isEqualArrayPropertiesTheme")
    Trace.Indent()
    Try
      ' Expects the shape built by PropertyTheme: item 0 holds at least 12 colours, items 1 and 2
      ' at least 3 font names. Extra slots are not compared, so the unused last slot of each list
      ' is ignored. Values are compared as text.
      For iItemArray As Integer = 0 To 2
        If iItemArray = 0 Then
          For iItemAxis As Integer = 0 To 11
            ' A Nothing entry or a shorter array raises an error here, which is rethrown wrapped
            ' with this method's error number.
            If CType(tarray1.GetValue(iItemArray), Array).GetValue(iItemAxis).ToString <> CType(tArray2.GetValue(iItemArray), Array).GetValue(iItemAxis).ToString Then
              Trace.TraceInformation("Retour : False")
              Return False
            End If
          Next
        Else
          For iItemAxis As Integer = 0 To 2
            If CType(tarray1.GetValue(iItemArray), Array).GetValue(iItemAxis).ToString <> CType(tArray2.GetValue(iItemArray), Array).GetValue(iItemAxis).ToString Then
              Trace.TraceInformation("Retour : False")
              Return False
            End If
          Next
        End If
      Next

      Trace.TraceInformation("Retour : True")
      Return True

    Catch ex As Editions.Common.Exceptions.WindowsApplicationException
      ' Exceptions already wrapped keep their own error number; anything else is wrapped once with
      ' this method's number.
      Throw
    Catch ex As Exception
      Dim oExcept As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEqualArrayPropertiesTheme de la classe Tools", ex)
      oExcept.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error
      Trace.TraceError("Error : " & oExcept.ToString)
      Throw oExcept
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function isEqualArrayPropertiesTheme")
    End Try

  End Function

  ''' <summary>
  ''' Retourne "True" si c'est un theme Opulent sinon "False"
  ''' </summary>
  ''' <param name="oTheme">Office Theme Property</param>
  ''' <returns>Boolean</returns>
  ''' <remarks></remarks>
  Public Function isOpulentTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

    Trace.WriteLine("DEBUT function isOpulentTheme")
    Trace.Indent()

    '' Declaration des constantes de la collection d'element
    '' Ces variables seront utilisées pour vérifier la property SetTheme()
    ''--------------------------------
    '' constante color scheme
    Const MSO_THEME_BACKGROUND1 As Integer = 0
    ' Compared with the value RGB() returns for each theme colour, in scheme index order 1 to 12.
    Const MSO_THEME_TEXT1 As Integer = 16777215
    Const MSO_THEME_BACKGROUND2 As Integer = 10108849
    Const MSO_THEME_TEXT2 As Integer = 15591412
    Const MSO_THEME_ACCENT1 As Integer = 6831544
    Const MSO_THEME_ACCENT2 As Integer = 12281516
    Const MSO_THEME_ACCENT3 As Integer = 3566814
    Const MSO_THEME_ACCENT4 As Integer = 3782393
    Const MSO_THEME_ACCENT5 As Integer = 10776015
    Const MSO_THEME_ACCENT6 As Integer = 4034042
    Const MSO_THEME_HYPERLINK As Integer = 6741759
    Const MSO_THEME_FOLLOWEDHYPERLINK As Integer = 12947668
    Dim axisScheme() As Integer =
    {MSO_THEME_BACKGROUND1, MSO_THEME_TEXT1, MSO_THEME_BACKGROUND2, MSO_THEME_TEXT2, MSO_THEME_ACCENT1, MSO_THEME_ACCENT2, MSO_THEME_ACCENT3, MSO_THEME_ACCENT4, MSO_THEME_ACCENT5, MSO_THEME_ACCENT6, MSO_THEME_HYPERLINK, MSO_THEME_FOLLOWEDHYPERLINK}

    '' constante font Scheme
    Dim axisFontMajor() As String = {"Trebuchet MS", "", ""}
    ' Array assignment copies the reference, so major and minor fonts are checked against the same
    ' three names; editing one list changes both.
    Dim axisFontMinor() As String = axisFontMajor

    Try


      For iAxisScheme As Integer = 0 To 11
        ' Theme collections are 1-based: array index 0 is checked against scheme item 1.
        Dim oThemeIndex As Microsoft.Office.Core.MsoThemeColorSchemeIndex = iAxisScheme + 1
        If oTheme.ThemeColorScheme.Colors(oThemeIndex).RGB() <> axisScheme(iAxisScheme) Then
          Trace.TraceInformation("Retour : False")
          ' The first mismatch ends the check; the order is colours, then major fonts, then minor
          ' fonts.
          Return False
        End If
      Next

      For iAxisFontMajor As Integer = 0 To 2
        Dim oFontLangueIndexMajor As Microsoft.Office.Core.MsoFontLanguageIndex = iAxisFontMajor + 1
        ' All three language entries must match, not only the first; each is compared with the
        ' entry at the same position in the array.
        If oTheme.ThemeFontScheme.MajorFont.Item(oFontLangueIndexMajor).Name() <> axisFontMajor(iAxisFontMajor) Then
          Trace.TraceInformation("Retour : False")
          Return False
        End If
      Next

      For iAxisFontMinor As Integer = 0 To 2
        Dim oFontLangueIndexMinor As Microsoft.Office.Core.MsoFontLanguageIndex = iAxisFontMinor + 1
        If oTheme.ThemeFontScheme.MinorFont.Item(oFontLangueIndexMinor).Name() <> axisFontMinor(iAxisFontMinor) Then
          Trace.TraceInformation("Retour : False")
          Return False
        End If
      Next

      Trace.TraceInformation("Retour : True")
      Return True

    Catch ex As Editions.Common.Exceptions.WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oExcept As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isOpulentTheme de la classe Tools", ex)
      oExcept.ErrorNumber = enuExceptionNumber.OfficeTheme_isOpulentTheme_Error
      Trace.TraceError("Error : " & oExcept.ToString)
      Throw oExcept
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function isOpulentTheme")
    End Try

  End Function

  ''' <summary>
  ''' Tableau de boolean contenant les propriétés Color Scheme et Font Scheme de Verve Theme
  ''' </summary>
  ''' <param name="oTheme">Office theme collection</param>
  ''' <returns>Array</returns>
  ''' <remarks></remarks>
  Public Function IsVerveThemeOpulentColorAspectFont(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean()

    '' Declaration des constantes de la collection d'element
    '' Ces constantes seront utilisées pour vérifier le "Color Scheme"
    '' de la propriete SetTheme()
    ''-------------------------------------
    '' constante color scheme
    Const MSO_THEME_BACKGROUND1 As Integer = 0
    ' Same colour values as isOpulentTheme, so flag 0 is True exactly when isOpulentTheme's colour
    ' check would pass; only the expected font names differ.
    Const MSO_THEME_TEXT1 As Integer = 16777215
    Const MSO_THEME_BACKGROUND2 As Integer = 10108849
    Const MSO_THEME_TEXT2 As Integer = 15591412
    Const MSO_THEME_ACCENT1 As Integer = 6831544
    Const MSO_THEME_ACCENT2 As Integer = 12281516
    Const MSO_THEME_ACCENT3 As Integer = 3566814
    Const MSO_THEME_ACCENT4 As Integer = 3782393
    Const MSO_THEME_ACCENT5 As Integer = 10776015
    Const MSO_THEME_ACCENT6 As Integer = 4034042
    Const MSO_THEME_HYPERLINK As Integer = 6741759
    Const MSO_THEME_FOLLOWEDHYPERLINK As Integer = 12947668
    Dim axisScheme() As Integer =
    {MSO_THEME_BACKGROUND1, MSO_THEME_TEXT1, MSO_THEME_BACKGROUND2, MSO_THEME_TEXT2, MSO_THEME_ACCENT1, MSO_THEME_ACCENT2, MSO_THEME_ACCENT3, MSO_THEME_ACCENT4, MSO_THEME_ACCENT5, MSO_THEME_ACCENT6, MSO_THEME_HYPERLINK, MSO_THEME_FOLLOWEDHYPERLINK}

    ''' Constante font Scheme
    ''' Les deux constantes axisFontMajor et axisFontMinor sont identiques.
    Dim axisFontMajor() As String = {"Verdana", "", ""}
    Dim axisFontMinor() As String = axisFontMajor

    ' Result flags: 0 colours, 1 major fonts, 2 minor fonts. Each starts True and is cleared on
    ' any mismatch; every check runs, with no early return.
    Dim aBoxOpulentView As Boolean() = {True, True, True}

    Trace.WriteLine("DEBUT function IsVerveThemeOpulentColorAspectFont")
    Trace.Indent()

    ' Validation des "Color Scheme" de la proprieteTheme
    ' GetColor d'une collection de propriete office
    Try

      '' Verification du tableau de couleur Office Theme Color Scheme
      'Cette verification s'applique pour toutes les propriétes du theme Scheme
      For iAxisScheme As Integer = 0 To 11

        Dim oThemeIndex As Microsoft.Office.Core.MsoThemeColorSchemeIndex = iAxisScheme + 1
        If oTheme.ThemeColorScheme.Colors(oThemeIndex).RGB() <> axisScheme(iAxisScheme) Then
          Trace.TraceInformation("Retour : False")
          aBoxOpulentView(0) = False
        End If
      Next

      '' Verification du tableau de Office font Scheme
      For iAxisFontMajor As Integer = 0 To 2
        Dim oFontLangueIndexMajor As Microsoft.Office.Core.MsoFontLanguageIndex = iAxisFontMajor + 1
        'Cette verification s'applique pour toutes les propriétes du theme fonts
        If oTheme.ThemeFontScheme.MajorFont.Item(oFontLangueIndexMajor).Name() <> axisFontMajor(iAxisFontMajor) Then
          Trace.TraceInformation("Retour : False")
          aBoxOpulentView(1) = False
        End If
      Next

      For iAxisFontMinor As Integer = 0 To 2
        Dim oFontLangueIndexMinor As Microsoft.Office.Core.MsoFontLanguageIndex = iAxisFontMinor + 1
        'Cette verification s'applique pour toutes les propriétés du theme fonts
        If oTheme.ThemeFontScheme.MinorFont.Item(oFontLangueIndexMinor).Name() <> axisFontMinor(iAxisFontMinor) Then
          Trace.TraceInformation("Retour : False")
          aBoxOpulentView(2) = False
        End If
      Next

      Trace.TraceInformation("Retour : True")
      Return aBoxOpulentView

    Catch ex As Editions.Common.Exceptions.WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oExcept As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsVerveThemeOpulentColorAspectFont de la classe Tools", ex)
      oExcept.ErrorNumber = enuExceptionNumber.OfficeTheme_IsVerveThemeOpulentColorAspectFont_Error
      Trace.TraceError("Error : " & oExcept.ToString)
      Throw oExcept
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function IsVerveThemeOpulentColorAspectFont")
    End Try

  End Function

#End Region

#Region "Private Function"

  ''' <summary>
  ''' Fonction de mise en correspondance des propiétés du thème
  ''' </summary>
  ''' <returns>Tableau de valeur regroupant toutes les propriétés du Theme en Bloc Array</returns>
  ''' <remarks></remarks>
  Private Function PropertyTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Array

    ''' ---------------------------------
    ''' Retourne le theme Office Thème Active du document Word. 
    ''' GetColor d'une collection de propriete office
    ''' ---------------------------------------
    Dim oColorScheme As Microsoft.Office.Core.MsoThemeColorSchemeIndex
    Dim oFontScheme As Microsoft.Office.Core.MsoFontLanguageIndex
    ' Dim with an upper bound of 12 gives 13 slots; only 0 to 11 are filled, so slot 12 stays
    ' Nothing. Likewise the font lists have 4 slots, with slot 3 left Nothing.
    Dim aListColorScheme(12) As String
    Dim aListFontMajorScheme(3) As String
    Dim aListFontMinorScheme(3) As String
    Trace.WriteLine("DEBUT function PropertyTheme")
    Trace.Indent()
    Try

      '' Boucle de tableau des couleurs du theme
      For oColorScheme = 0 To 11
        Dim oThemeIndex As Microsoft.Office.Core.MsoThemeColorSchemeIndex = oColorScheme + 1
        ' Colours are stored as the decimal text of RGB(), matching the ToString comparison in
        ' isEqualArrayPropertiesTheme.
        aListColorScheme(oColorScheme) = oTheme.ThemeColorScheme.Colors(oThemeIndex).RGB().ToString
      Next

      '' Boucle de tableau de la police du theme
      For oFontScheme = 0 To 2
        Dim oFontLangueIndexMajor As Microsoft.Office.Core.MsoFontLanguageIndex = oFontScheme + 1
        aListFontMajorScheme(oFontScheme) = oTheme.ThemeFontScheme.MajorFont.Item(oFontLangueIndexMajor).Name()
      Next

      '' Boucle de tableau de la police du theme
      For oFontScheme = 0 To 2
        Dim oFontLangueIndexMinor As Microsoft.Office.Core.MsoFontLanguageIndex = oFontScheme + 1
        aListFontMinorScheme(oFontScheme) = oTheme.ThemeFontScheme.MinorFont.Item(oFontLangueIndexMinor).Name()
      Next

      '' Stockage de tous les tableaux dans un seul tableau
      Dim GetPropertiesThemeStock As Array = System.Array.CreateInstance(GetType(Object), 3)
      ' Layout: item 0 colours, item 1 major font names, item 2 minor font names;
      ' isEqualArrayPropertiesTheme indexes by these positions.
      GetPropertiesThemeStock.SetValue(aListColorScheme, 0)
      GetPropertiesThemeStock.SetValue(aListFontMajorScheme, 1)
      GetPropertiesThemeStock.SetValue(aListFontMinorScheme, 2)

      Return GetPropertiesThemeStock

    Catch ex As Editions.Common.Exceptions.WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oExcept As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe Tools", ex)
      oExcept.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error
      Trace.TraceError("Error : " & oExcept.ToString)
      Throw oExcept
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function PropertyTheme")
    End Try

  End Function


#End Region

#Region "OfficeTheme Default"
  ''' <summary>
  ''' Fonction de vérification du thème Office Standard par defaut afin de valider la restitution des
  ''' couleurs du thèmes de la gestion des couleurs dans Word ( ------Office > Couleurs-----)
  ''' </summary>
  ''' <param name="oTheme">Theme Office: document.Application.ActiveDocument.Theme</param>
  ''' <returns>false si nous ne somme aps en presence d'un theme Office par défaut</returns>
  ''' <remarks></remarks>
  Public Function isOfficeTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

    '' Declaration des constantes de la collection d'element
    '' Ces constantes seront utilisées pour vérifier le Office Theme par default
    ''--------------------------------
    '' constante color scheme
    Const MSO_THEME_BACKGROUND1 As Integer = 0
    Const MSO_THEME_TEXT1 As Integer = 16777215
    Const MSO_THEME_BACKGROUND2 As Integer = 8210719
    Const MSO_THEME_TEXT2 As Integer = 14806254
    Const MSO_THEME_ACCENT1 As Integer = 12419407
    Const MSO_THEME_ACCENT2 As Integer = 5066944
    Const MSO_THEME_ACCENT3 As Integer = 5880731
    Const MSO_THEME_ACCENT4 As Integer = 10642560
    Const MSO_THEME_ACCENT5 As Integer = 13020235
    Const MSO_THEME_ACCENT6 As Integer = 4626167
    Const MSO_THEME_HYPERLINK As Integer = 16711680
    Const MSO_THEME_FOLLOWEDHYPERLINK As Integer = 8388736
    Dim axisScheme() As Integer =
    {MSO_THEME_BACKGROUND1, MSO_THEME_TEXT1, MSO_THEME_BACKGROUND2, MSO_THEME_TEXT2, MSO_THEME_ACCENT1, MSO_THEME_ACCENT2, MSO_THEME_ACCENT3, MSO_THEME_ACCENT4, MSO_THEME_ACCENT5, MSO_THEME_ACCENT6, MSO_THEME_HYPERLINK, MSO_THEME_FOLLOWEDHYPERLINK}

    '' constante font Scheme
    Dim axisFontMajor() As String = {"Cambria", "", ""}
    ' Unlike the other two checks, the minor fonts here have their own list, so major and minor
    ' names can differ.
    Dim axisFontMinor() As String = {"Calibri", "", ""}


    Trace.WriteLine("DEBUT function isOfficeTheme")
    Trace.Indent()

    Try

      For iAxisScheme As Integer = 0 To 11
        Dim oThemeIndex As Microsoft.Office.Core.MsoThemeColorSchemeIndex = iAxisScheme + 1
        If oTheme.ThemeColorScheme.Colors(oThemeIndex).RGB() <> axisScheme(iAxisScheme) Then
          Trace.TraceInformation("Retour : False")
          Return False
        End If
      Next

      For iAxisFontMajor As Integer = 0 To 2
        Dim oFontLangueIndexMajor As Microsoft.Office.Core.MsoFontLanguageIndex = iAxisFontMajor + 1
        If oTheme.ThemeFontScheme.MajorFont.Item(oFontLangueIndexMajor).Name() <> axisFontMajor(iAxisFontMajor) Then
          Trace.TraceInformation("Retour : False")
          Return False
        End If
      Next

      For iAxisFontMinor As Integer = 0 To 2
        Dim oFontLangueIndexMinor As Microsoft.Office.Core.MsoFontLanguageIndex = iAxisFontMinor + 1
        If oTheme.ThemeFontScheme.MinorFont.Item(oFontLangueIndexMinor).Name() <> axisFontMinor(iAxisFontMinor) Then
          Trace.TraceInformation("Retour : False")
          Return False
        End If
      Next

      Trace.TraceInformation("Retour : True")
      Return True

    Catch ex As Editions.Common.Exceptions.WindowsApplicationException
      Throw
    Catch ex As Exception
      Dim oExcept As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isOfficeTheme de la classe Tools", ex)
      oExcept.ErrorNumber = enuExceptionNumber.OfficeTheme_isOfficeTheme_Error
      Trace.TraceError("Error : " & oExcept.ToString)
      Throw oExcept
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function isOfficeTheme")
    End Try

  End Function

#End Region

  'Numéro d'erreur
  ''' <summary>
  ''' Type enuméré contenant les numéros d'erreur pour cette classe
  ''' </summary>
  ''' <remarks></remarks>
  Friend Enum enuExceptionNumber
    ''' <summary>
    ''' One number per method, in sequence; the number tells which method raised the wrapped
    ''' exception, so each value must stay unique.
    ''' </summary>
    OfficeTheme_isEqualArrayPropertiesTheme_Error = 2021616
    OfficeTheme_isOpulentTheme_Error = 2021617
    OfficeTheme_IsVerveThemeOpulentColorAspectFont_Error = 2021618
    OfficeTheme_PropertyTheme_Error = 2021619
    OfficeTheme_isOfficeTheme_Error = 2021620
  End Enum

End Class
End Namespace
