' Stand-in for Microsoft.Office.Interop.Word (Word 2007): the enumerations the plug-in names, with Word's values.
Public Enum WdWindowState
    wdWindowStateNormal = 0
    wdWindowStateMaximize = 1
    wdWindowStateMinimize = 2
End Enum

Public Enum WdViewType
    wdNormalView = 1
    wdOutlineView = 2
    wdPrintView = 3
    wdPrintPreview = 4
    wdMasterView = 5
    wdWebView = 6
    wdReadingView = 7
    wdConflictView = 8
End Enum

Public Enum WdParagraphAlignment
    wdAlignParagraphLeft = 0
    wdAlignParagraphCenter = 1
    wdAlignParagraphRight = 2
    wdAlignParagraphJustify = 3
End Enum

Public Enum WdGoToItem
    wdGoToBookmark = -1
    wdGoToPage = 1
    wdGoToLine = 3
End Enum

Public Enum WdGoToDirection
    wdGoToFirst = 1
    wdGoToLast = -1
    wdGoToNext = 2
    wdGoToAbsolute = 1
    wdGoToPrevious = 3
End Enum

Public Enum WdUnits
    wdCharacter = 1
    wdWord = 2
    wdLine = 5
    wdStory = 6
End Enum

Public Enum WdMailMergeMainDocType
    wdNotAMergeDocument = -1
    wdFormLetters = 0
    wdMailingLabels = 1
    wdEnvelopes = 2
    wdCatalog = 3
End Enum

Public Enum WdMailMergeState
    wdNormalDocument = 0
    wdMainDocumentOnly = 1
    wdMainAndDataSource = 2
    wdMainAndHeader = 3
    wdMainAndSourceAndHeader = 4
    wdDataSource = 5
End Enum

Public Enum WdInformation
    wdActiveEndAdjustedPageNumber = 1
    wdActiveEndSectionNumber = 2
    wdActiveEndPageNumber = 3
    wdNumberOfPagesInDocument = 4
    wdHorizontalPositionRelativeToPage = 5
    wdVerticalPositionRelativeToPage = 6
End Enum

Public Enum WdHeaderFooterIndex
    wdHeaderFooterPrimary = 1
    wdHeaderFooterFirstPage = 2
    wdHeaderFooterEvenPages = 3
End Enum

''' <summary>
''' Word numbers these panes differently: wdTaskPaneResearch is 10, wdTaskPaneSignature 14 and
''' wdTaskPaneStyleInspector 15. A raw Word number therefore does not match these names here.
''' </summary>
Public Enum WdTaskPanes
    wdTaskPaneFormatting = 0
    wdTaskPaneResearch = 17
    wdTaskPaneStyleInspector = 21
    wdTaskPaneSignature = 23
End Enum

''' <summary>
''' Word's WdThemeColorIndex also has the main dark and light colors, the other accents and the
''' hyperlink colors. Only these two members are declared here, so any other Word value cast to this
''' type shows as a bare number.
''' </summary>
Public Enum WdThemeColorIndex
    wdNotThemeColor = -1
    wdThemeColorAccent1 = 4
End Enum

Public Enum WdSaveOptions
    wdPromptToSaveChanges = -2
    wdSaveChanges = -1
    wdDoNotSaveChanges = 0
End Enum

Public Enum WdProtectionType
    wdNoProtection = -1
    wdAllowOnlyRevisions = 0
    wdAllowOnlyComments = 1
    wdAllowOnlyFormFields = 2
    wdAllowOnlyReading = 3
End Enum

Public Enum WdPageFit
    wdPageFitNone = 0
    wdPageFitFullPage = 1
    wdPageFitBestFit = 2
    wdPageFitTextFit = 3
End Enum

Public Enum WdFieldType
    wdFieldEmpty = -1
    wdFieldIndexEntry = 4
    wdFieldTOC = 13
    wdFieldPage = 33
    wdFieldExpression = 34
    wdFieldQuote = 35
    wdFieldPageRef = 37
    wdFieldFillIn = 39
    wdFieldMergeField = 59
    wdFieldCitation = 96
End Enum

Public Enum WdDefaultFilePath
    wdDocumentsPath = 0
    wdProgramPath = 9
    wdCurrentFolderPath = 14
End Enum

Public Enum WdBorderType
    wdBorderTop = -1
    wdBorderLeft = -2
    wdBorderBottom = -3
    wdBorderRight = -4
End Enum

Public Enum WdOutlineLevel
    wdOutlineLevel1 = 1
    wdOutlineLevel2 = 2
    wdOutlineLevel3 = 3
    wdOutlineLevelBodyText = 10
End Enum

Public Enum WdMeasurementUnits
    wdInches = 0
    wdCentimeters = 1
    wdPoints = 3
End Enum

Public Enum WdLineStyle
    wdLineStyleNone = 0
    wdLineStyleSingle = 1
End Enum

Public Enum WdLineWidth
    wdLineWidth025pt = 2
    wdLineWidth050pt = 4
    wdLineWidth300pt = 24
End Enum

Public Enum WdCellVerticalAlignment
    wdCellAlignVerticalTop = 0
    wdCellAlignVerticalCenter = 1
    wdCellAlignVerticalBottom = 3
End Enum

Public Enum WdBuiltInProperty
    wdPropertyTitle = 1
    wdPropertyAuthor = 3
    wdPropertyWords = 15
End Enum

Public Enum WdSeekView
    wdSeekMainDocument = 0
    wdSeekPrimaryHeader = 1
    wdSeekPrimaryFooter = 4
End Enum

Public Enum WdOrientation
    wdOrientPortrait = 0
    wdOrientLandscape = 1
End Enum

Public Enum WdNoteNumberStyle
    wdNoteNumberStyleArabic = 0
    wdNoteNumberStyleLowercaseLetter = 4
End Enum

Public Enum WdIndexFormat
    wdIndexTemplate = 0
    wdIndexFormal = 5
End Enum

Public Enum WdHeadingSeparator
    wdHeadingSeparatorNone = 0
    wdHeadingSeparatorBlankLine = 1
End Enum

Public Enum WdDocumentType
    wdTypeDocument = 0
    wdTypeTemplate = 1
End Enum

Public Enum WdConstants
    wdUndefined = 9999999
End Enum

Public Enum WdBuildingBlockInsertOptions
    wdInsertContent = 0
    wdInsertParagraph = 1
    wdInsertPage = 2
End Enum

Public Enum WdContentControlType
    wdContentControlRichText = 0
    wdContentControlText = 1
    wdContentControlGroup = 7
End Enum
