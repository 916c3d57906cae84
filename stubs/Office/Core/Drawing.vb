' Stand-in for the Office 2007 shared library (Microsoft.Office.Core): the enumerations of drawing, text
' and alignment that the presentation plug-in uses (the documented numbers of the object model).
Namespace Global.Microsoft.Office.Core

    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal = 1
        msoTextOrientationUpward = 2
        msoTextOrientationDownward = 3
    End Enum

    Public Enum MsoVerticalAnchor
        msoVerticalAnchorMixed = -2
        msoAnchorTop = 1
        msoAnchorTopBaseline = 2
        msoAnchorMiddle = 3
        msoAnchorBottom = 4
        msoAnchorBottomBaseLine = 5
    End Enum

    Public Enum MsoTabStopType
        msoTabStopMixed = -2
        msoTabStopLeft = 1
        msoTabStopCenter = 2
        msoTabStopRight = 3
        msoTabStopDecimal = 4
    End Enum

    Public Enum MsoTextUnderlineType
        msoUnderlineMixed = -2
        msoNoUnderline = 0
        msoUnderlineWords = 1
        msoUnderlineSingleLine = 2
        msoUnderlineDoubleLine = 3
    End Enum

    Public Enum MsoAlignCmd
        msoAlignLefts = 0
        msoAlignCenters = 1
        msoAlignRights = 2
        msoAlignTops = 3
        msoAlignMiddles = 4
        msoAlignBottoms = 5
    End Enum

    Public Enum MsoZOrderCmd
        msoBringToFront = 0
        msoSendToBack = 1
        msoBringForward = 2
        msoSendBackward = 3
    End Enum

    Public Enum MsoGradientColorType
        msoGradientColorMixed = -2
        msoGradientMixed = -2
        msoGradientOneColor = 1
        msoGradientTwoColors = 2
        msoGradientPresetColors = 3
        msoGradientMultiColor = 4
    End Enum

    Public Enum MsoPresetGradientType
        msoPresetGradientMixed = -2
        msoGradientEarlySunset = 1
        msoGradientLateSunset = 2
        msoGradientNightfall = 3
        msoGradientDaybreak = 4
        msoGradientHorizon = 5
    End Enum

    Public Enum MsoGradientStyle
        msoGradientMixed = -2
        msoGradientHorizontal = 1
        msoGradientVertical = 2
        msoGradientDiagonalUp = 3
        msoGradientDiagonalDown = 4
        msoGradientFromCorner = 5
        msoGradientFromTitle = 6
        msoGradientFromCenter = 7
    End Enum

    Public Enum MsoLightRigType
        msoLightRigMixed = -2
        msoLightRigLegacyFlat1 = 1
        msoLightRigSoft = 16
        msoLightRigBalanced = 14
    End Enum

    Public Enum MsoBevelType
        msoBevelTypeMixed = -2
        msoBevelNone = 1
        msoBevelRelaxedInset = 2
        msoBevelCircle = 3
        msoBevelSlope = 4
        msoBevelCross = 5
        msoBevelAngle = 6
        msoBevelSoftRound = 7
        msoBevelConvex = 8
        msoBevelCoolSlant = 9
        msoBevelDivot = 10
        msoBevelRiblet = 11
        msoBevelHardEdge = 12
        msoBevelArtDeco = 13
    End Enum

    Public Enum MsoPresetMaterial
        msoPresetMaterialMixed = -2
        msoMaterialMatte = 1
        msoMaterialPlastic = 2
        msoMaterialMetal = 3
        msoMaterialWireFrame = 4
        msoMaterialMatte2 = 5
        msoMaterialPlastic2 = 6
        msoMaterialMetal2 = 7
        msoMaterialWarmMatte = 8
        msoMaterialTranslucentPowder = 9
        msoMaterialPowder = 10
        msoMaterialDarkEdge = 11
        msoMaterialSoftEdge = 12
        msoMaterialClear = 13
        msoMaterialFlat = 14
        msoMaterialSoftMetal = 15
    End Enum

    ''' <summary>
    ''' Only three of the library's thirty preset text effects are named here. The library numbers
    ''' them from 0, so msoTextEffectN is N - 1, and any other number casts to this type without a
    ''' name.
    ''' </summary>
    Public Enum MsoPresetTextEffect
        msoTextEffectMixed = -2
        msoTextEffect1 = 0
        msoTextEffect24 = 23
        msoTextEffect27 = 26
    End Enum

    Public Enum MsoOrientation
        msoOrientationMixed = -2
        msoOrientationHorizontal = 1
        msoOrientationVertical = 2
    End Enum

    Public Enum MsoHyperlinkType
        msoHyperlinkRange = 0
        msoHyperlinkShape = 1
        msoHyperlinkInlineShape = 2
    End Enum

    Public Enum MsoShapeStyleIndex
        msoShapeStyleMixed = -2
        msoShapeStyleNotAPreset = 0
        msoShapeStylePreset1 = 1
    End Enum

End Namespace
