' Stand-in for the Office 2007 shared library (Microsoft.Office.Core): its enumerations, with the values
' the plug-ins use (the documented numbers of the object model).
Namespace Global.Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
        msoTriStateMixed = -2
        msoTriStateToggle = -3
    End Enum

    Public Enum MsoShapeType
        msoShapeTypeMixed = -2
        msoAutoShape = 1
        msoCallout = 2
        msoChart = 3
        msoComment = 4
        msoFreeform = 5
        msoGroup = 6
        msoEmbeddedOLEObject = 7
        msoFormControl = 8
        msoLine = 9
        msoLinkedOLEObject = 10
        msoLinkedPicture = 11
        msoOLEControlObject = 12
        msoPicture = 13
        msoPlaceholder = 14
        msoTextEffect = 15
        msoMedia = 16
        msoTextBox = 17
        ''' <summary>
        ''' The library's msoScriptAnchor (18) has no member here, so a shape of that type reads as
        ''' an unnamed 18.
        ''' </summary>
        msoTable = 19
        msoCanvas = 20
        msoDiagram = 21
        msoInk = 22
        msoInkComment = 23
        msoSmartArt = 24
    End Enum

    Public Enum MsoThemeColorSchemeIndex
        msoThemeDark1 = 1
        msoThemeLight1 = 2
        msoThemeDark2 = 3
        msoThemeLight2 = 4
        msoThemeAccent1 = 5
        msoThemeAccent2 = 6
        msoThemeAccent3 = 7
        msoThemeAccent4 = 8
        msoThemeAccent5 = 9
        msoThemeAccent6 = 10
        msoThemeHyperlink = 11
        msoThemeFollowedHyperlink = 12
        msoThemeColorFollowedHyperlink = 12
    End Enum

    Public Enum MsoFontLanguageIndex
        msoThemeComplexScript = 1
        msoThemeEastAsian = 2
        msoThemeLatin = 3
    End Enum

    Public Enum MsoFillType
        msoFillMixed = -2
        msoFillSolid = 1
        msoFillPatterned = 2
        msoFillGradient = 3
        msoFillTextured = 4
        msoFillBackground = 5
        msoFillPicture = 6
    End Enum

    Public Enum MsoLineDashStyle
        msoLineDashStyleMixed = -2
        msoLineSolid = 1
        msoLineSquareDot = 2
        msoLineRoundDot = 3
        msoLineDash = 4
        msoLineDashDot = 5
        msoLineDashDotDot = 6
        msoLineLongDash = 7
        msoLineLongDashDot = 8
        ''' <summary>
        ''' The library's msoLineLongDashDotDot (9) is not declared here.
        ''' </summary>
        msoLineSysDash = 10
        msoLineSysDot = 11
        msoLineSysDashDot = 12
    End Enum

    Public Enum MsoLineStyle
        msoLineStyleMixed = -2
        msoLineSingle = 1
        msoLineThinThin = 2
    End Enum

    Public Enum MsoShadowStyle
        msoShadowStyleMixed = -2
        msoShadowStyleInnerShadow = 1
        msoShadowStyleOuterShadow = 2
    End Enum

    Public Enum MsoShadowType
        msoShadowMixed = -2
        msoShadow1 = 1
        msoShadow2 = 2
    End Enum

    Public Enum MsoPictureColorType
        msoPictureMixed = -2
        msoPictureAutomatic = 1
        msoPictureGrayscale = 2
        msoPictureBlackAndWhite = 3
        msoPictureWatermark = 4
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
        msoShapeRightArrow = 33
        msoShapeNotchedRightArrow = 50
        msoShapeMixed = -2
        msoShapeIsoscelesTriangle = 7
        msoShapeFlowchartProcess = 61
        msoShapeFlowchartAlternateProcess = 62
        msoShapeFlowchartPredefinedProcess = 65
        msoShapeFlowchartInternalStorage = 66
        msoShapeHorizontalScroll = 102
        msoShapeActionButtonSound = 135
    End Enum

    Public Enum MsoPresetTextEffectShape
        msoTextEffectShapePlainText = 1
    End Enum

    Public Enum MsoPresetCamera
        msoCameraOrthographicFront = 1
        msoCameraIsometricLeftDown = 25
        msoPresetCameraMixed = -2
        msoCameraPerspectiveFront = 45
    End Enum

End Namespace
