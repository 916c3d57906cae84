' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): its enumerations,
' with the values part 003 uses (the documented numbers of the object model).
Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Enum PpWindowState
        ppWindowNormal = 1
        ppWindowMinimized = 2
        ppWindowMaximized = 3
    End Enum

    Public Enum PpViewType
        ppViewSlide = 1
        ppViewSlideMaster = 2
        ppViewNotesPage = 3
        ppViewHandoutMaster = 4
        ppViewNotesMaster = 5
        ppViewOutline = 6
        ppViewSlideSorter = 7
        ppViewTitleMaster = 8
        ppViewNormal = 9
        ppViewPrintPreview = 10
        ppViewThumbnails = 11
        ppViewMasterThumbnails = 12
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsPresentation = 1
        ppSaveAsTemplate = 5
        ppSaveAsDefault = 11
        ppSaveAsHTML = 12
        ppSaveAsWebArchive = 20
        ppSaveAsOpenXMLPresentation = 24
        ppSaveAsOpenXMLTemplate = 26
        ppSaveAsOpenXMLTheme = 31
        ppSaveAsXMLPresentation = 34
    End Enum

    Public Enum PpMouseActivation
        ppMouseClick = 1
        ppMouseOver = 2
    End Enum

    Public Enum MsoAnimTriggerType
        msoAnimTriggerMixed = -1
        msoAnimTriggerNone = 0
        msoAnimTriggerOnPageClick = 1
        msoAnimTriggerWithPrevious = 2
        msoAnimTriggerAfterPrevious = 3
        msoAnimTriggerOnShapeClick = 4
    End Enum

    ''' <summary>
    ''' This stub declares four animation effects; PowerPoint's MsoAnimEffect has many more, such as
    ''' msoAnimEffectFade, and none of them exist here.
    ''' </summary>
    Public Enum MsoAnimEffect
        msoAnimEffectCustom = 0
        msoAnimEffectAppear = 1
        msoAnimEffectFly = 2
        msoAnimEffectWave = 111
    End Enum

    Public Enum MsoAnimAfterEffect
        msoAnimAfterEffectMixed = -1
        msoAnimAfterEffectNone = 0
        msoAnimAfterEffectDim = 1
        msoAnimAfterEffectHide = 2
        msoAnimAfterEffectHideOnNextClick = 3
    End Enum

    Public Enum PpSoundEffectType
        ppSoundEffectsMixed = -2
        ppSoundNone = 0
        ppSoundStopPrevious = 1
        ppSoundFile = 2
    End Enum

    ''' <summary>
    ''' Only some layouts are declared in this stub; PowerPoint's PpSlideLayout also has others,
    ''' such as ppLayoutChart and ppLayoutTextAndObject.
    ''' </summary>
    Public Enum PpSlideLayout
        ppLayoutMixed = -2
        ppLayoutTitle = 1
        ppLayoutText = 2
        ppLayoutTwoColumnText = 3
        ppLayoutTable = 4
        ppLayoutTitleOnly = 11
        ppLayoutBlank = 12
        ppLayoutObject = 16
        ppLayoutCustom = 32
    End Enum

    Public Enum PpParagraphAlignment
        ppAlignmentMixed = -2
        ppAlignLeft = 1
        ppAlignCenter = 2
        ppAlignRight = 3
        ppAlignJustify = 4
    End Enum

    Public Enum PpTextUnitEffect
        ppAnimateUnitMixed = -2
        ppAnimateByParagraph = 0
        ppAnimateByWord = 1
        ppAnimateByCharacter = 2
    End Enum

    Public Enum PpTextStyleType
        ppDefaultStyle = 1
        ppTitleStyle = 2
        ppBodyStyle = 3
    End Enum

    Public Enum PpTextLevelEffect
        ppAnimateLevelMixed = -2
        ppAnimateLevelNone = 0
        ppAnimateByFirstLevel = 1
        ppAnimateBySecondLevel = 2
        ppAnimateByThirdLevel = 3
        ppAnimateByFourthLevel = 4
        ppAnimateByFifthLevel = 5
        ppAnimateByAllLevels = 16
    End Enum

    Public Enum PpAfterEffect
        ppAfterEffectMixed = -2
        ppAfterEffectNothing = 0
        ppAfterEffectHide = 1
        ppAfterEffectDim = 2
        ppAfterEffectHideOnClick = 3
    End Enum

    ''' <summary>
    ''' PowerPoint's PpEntryEffect holds many more entry and transition effects, ppEffectFade among
    ''' them; this stub declares only these.
    ''' </summary>
    Public Enum PpEntryEffect
        ppEffectMixed = -2
        ppEffectNone = 0
        ppEffectCut = 257
        ppEffectUncoverLeft = 2049
        ppEffectUncoverUp = 2050
        ppEffectUncoverRight = 2051
        ppEffectUncoverDown = 2052
        ppEffectBoxOut = 3073
        ppEffectBoxIn = 3074
        ppEffectCombHorizontal = 3845
    End Enum

    Public Enum PpSlideSizeType
        ppSlideSizeOnScreen = 1
        ppSlideSizeLetterPaper = 2
        ppSlideSizeA4Paper = 3
        ppSlideSizeCustom = 7
        ppSlideSizeOnScreen16x9 = 15
    End Enum

    Public Enum PpSlideShowState
        ppSlideShowRunning = 1
        ppSlideShowPaused = 2
        ppSlideShowBlackScreen = 3
        ppSlideShowWhiteScreen = 4
        ppSlideShowDone = 5
    End Enum

    Public Enum PpSlideShowRangeType
        ppShowAll = 1
        ppShowSlideRange = 2
        ppShowNamedSlideShow = 3
    End Enum

    Public Enum PpSlideShowAdvanceMode
        ppSlideShowManualAdvance = 1
        ppSlideShowUseSlideTimings = 2
        ppSlideShowRehearseNewTimings = 3
    End Enum

    Public Enum PpSelectionType
        ppSelectionNone = 0
        ppSelectionSlides = 1
        ppSelectionShapes = 2
        ppSelectionText = 3
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
        ppPrintSelection = 2
        ppPrintCurrent = 3
        ppPrintSlideRange = 4
        ppPrintNamedSlideShow = 5
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
        ppPrintOutputTwoSlideHandouts = 2
        ppPrintOutputThreeSlideHandouts = 3
        ppPrintOutputSixSlideHandouts = 4
        ppPrintOutputNotesPages = 5
        ppPrintOutputOutline = 6
    End Enum

    Public Enum PpMediaType
        ppMediaTypeMixed = -2
        ppMediaTypeOther = 1
        ppMediaTypeSound = 2
        ppMediaTypeMovie = 3
    End Enum

    Public Enum PpActionType
        ppActionMixed = -2
        ppActionNone = 0
        ppActionNextSlide = 1
        ppActionHyperlink = 7
        ppActionPlay = 12
    End Enum

    Public Enum PpBulletType
        ppBulletMixed = -2
        ppBulletNone = 0
        ppBulletUnnumbered = 1
        ppBulletNumbered = 2
        ppBulletPicture = 3
    End Enum

    Public Enum PpPlaceholderType
        ppPlaceholderMixed = -2
        ppPlaceholderTitle = 1
        ppPlaceholderBody = 2
        ppPlaceholderObject = 7
        ppPlaceholderPicture = 18
    End Enum

End Namespace
