#Region " Imports "

Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

#End Region

Friend Class AU2x4212
    Inherits V1.AssignedUnit.Manager

#Region " Fields "

    ''' <summary>
    ''' Saved in PreInit, passed to Init for the presentation settings and restored in
    ''' TestComplete, so the same instance must run every phase.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Lowercased baseline texts of paragraphs 1 to 4, captured in InitComplete and compared in
    ''' CheckParagraphs.
    ''' </summary>
    Private sParagraph1 As String
    Private sParagraph2 As String
    Private sParagraph3 As String
    Private sParagraph4 As String
    ''' <summary>
    ''' Set in InitComplete, read in Test and cleared in TestComplete.
    ''' </summary>
    Private oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
    Private iWordPosition As Integer = 0

#End Region

#Region " Enum "

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number. A
    ''' WindowsApplicationException raised deeper is rethrown unchanged and keeps its own
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4212_PreInit_Error = 2031671
        AU2x4212_Init_Error = 2031672
        AU2x4212_InitComplete_Error = 2031673
        AU2x4212_PreTest_Error = 2031675
        AU2x4212_Test_Error = 2031676
        AU2x4212_TestComplete_Error = 2031677
        AU2x4212_CheckParagraphs_Error = 2031678
    End Enum

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            ' pioPaths must hold a Component.Paths; anything else makes DirectCast throw
            ' InvalidCastException.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'ApplicationInstalled
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returning here skips the folder cleanup and the saving of application settings.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Nettoyage du repertoire
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Verification qu'il n'y a pas de boite de dialogues ouvertes
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Initialisation des variables de classes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde paramétrages application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_PreInit_Error
            Trace.TraceError("Error : " & oWinExc.ToString)

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWinExc

        End Try

        'Trace de la fin de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' MyBase.PreInit is reached only when every check above succeeded.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileInfo As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfosTemp As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Copie des fichiers du dossier source dans le dossier de travail
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.Item(Me.Resources)

            oFileInfo = New Client.Plugin.Base.Component.FileInfos( _
            Me.Resources.GetStringValue("File_SourceName_1"), _
            Me.Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Activation de Powerpoint
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy read-write, not untitled and with a window. PreTest later looks
            ' for the presentation by this same path.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
            Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))) _
            , MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Maximizing assumes the active window is the one just opened.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde paramétrages presentation
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            'Taches communes au module
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_Init_Error
            Trace.TraceError("Error : " & oWinExc.ToString)

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWinExc

        Finally

            oFolderInfos = Nothing
            oFileInfo = Nothing
            oFolderInfosTemp = Nothing
            oPresentation = Nothing

        End Try

        'Trace de la fin de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim order As Tools.Common
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        order = New Tools.Common()

        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no open presentation, every step below is skipped and the baseline fields
            ' and oTextFrame stay Nothing. Test then fails with an exception instead of
            ' producing a grade.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                'Taches communes au module
                My.Component.InitComplete.CommonTasks(oPresentation)
                My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal
                My.Component.InitComplete.TagShapes(oPresentation, 2, False)
                My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()

                ' These are the baseline texts for CheckParagraphs, lowercased and read from
                ' shape 2 of slide 2 by position after TagShapes. Paragraph 3 is later
                ' shortened by one character, so if its text were empty, Substring would throw
                ' and surface as AU2x4212_InitComplete_Error.
                sParagraph1 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(1).Text.ToLower
                sParagraph2 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(2).Text.ToLower
                sParagraph3 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(3).Text.ToLower
                sParagraph4 = oPresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4).Text.ToLower

                'Suppression du dernier character de sParagraphe3 du fait de l'automatique de Powerpoint qui ajoute un espace dans la zone de texte
                'Par contre le texte de l'enregistrement le saugrena contient cet espace
                sParagraph3 = sParagraph3.Substring(0, sParagraph3.Length - 1)

                'Modification de la valeur de kerning du paragraphe 4
                oTextFrame = oPresentation.Slides(2).Shapes(2).TextFrame2
                ' The word found here and the kerning of 11 set on it form the marker that
                ' Test reads back. oTextFrame and iWordPosition stay on the instance, so Test
                ' must run on the same instance after InitComplete. The frame is taken from
                ' shape 2 by position, not through the JALRALOR2 tag that Test uses for its
                ' other checks.
                iWordPosition = order.GetTextPosition(oTextFrame.TextRange, sParagraph4, 1)
                oTextFrame.TextRange.Words(iWordPosition).Font.Kerning = 11
                ' Saves the working file so it carries the kerning change.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_InitComplete_Error
            Trace.TraceError("Error : " & oWinExc.ToString)

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWinExc

        Finally

            oPresentation = Nothing
            order = Nothing

        End Try

        'Trace de la fin de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Contrôle si le répertoire Template n'est pas vide
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its own non-Ok state at once, and the checks after it
            ' are skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            'Récupération instance de Powerpoint et de Presentation
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification que la présentation est bien active
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérification qu'il y a un Tag dans la présentation
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verification qu'il y a au moins 5 diapositives
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_PreTest_Error
            Trace.TraceError("Error : " & oWinExc.ToString)

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWinExc

        Finally

            oPresentation = Nothing

        End Try

        'Trace de la fin de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Dim oTag As New Tag
        Dim bPanesOk As Boolean = False
        Dim oModification As ParagraphModification
        Dim oStateJALRALOR1 As Tag.ShapeState
        Dim oStateJALRALOR2 As Tag.ShapeState

        'Trace de d'entrée de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Initialisation du résultat à OK
        'L'erreur "Bad_Value_E" est detecté dans cette classe, il retournera son message d'erreur
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Instanciation de l'objet Presentation
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' The active presentation is graded rather than a file located by path, which relies
        ' on the PreTest checks having passed.
        Try
            ' The checks run in a fixed order, and the first one that fails sets the score to
            ' 0 and returns, so reordering them changes which message the learner sees. Every
            ' graded outcome, pass or fail, returns Ok; only exceptions report a fault.
            If oPresentation.Slides(2).Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutObject Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle si les zones JALRALOR1 et JALRALOR2 existent
            oStateJALRALOR1 = oTag.CheckPresentationShape(oPresentation, 2, "JALRALOR1", False)
            oStateJALRALOR2 = oTag.CheckPresentationShape(oPresentation, 2, "JALRALOR2", False)

            ' If either tagged shape reports LessShape, the test ends with Html_Response_C
            ' before any ShapeIndex is used.
            If oStateJALRALOR1.LessShape Or oStateJALRALOR2.LessShape Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification qu'un des volets au moins est en mode Contours
            'Sortie par contrôle direct du ViewType (non possible sur PowerPoint 2003 VSTO)
            For i As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                ' Panes are numbered from 1. One pane in outline view is enough, whatever the
                ' window's own ViewType is.
                If My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                    bPanesOk = True
                    Exit For
                End If
            Next

            If bPanesOk = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que les zones JALRALOR1 et JALRALOR2 contiennent du texte
            If oPresentation.Slides(2).Shapes(oStateJALRALOR1.ShapeIndex).TextFrame.HasText = MsoTriState.msoFalse _
            Or oPresentation.Slides(2).Shapes(oStateJALRALOR2.ShapeIndex).TextFrame.HasText = MsoTriState.msoFalse Then
                ' Reached when either tagged shape has no text. Html_Response_F is shared with
                ' the line-count check below, so the learner sees the same message for both.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification qu'il n'y a pas un caractère de saut de ligne dans les paragraphes 
            If oPresentation.Slides(2).Shapes(oStateJALRALOR1.ShapeIndex).TextFrame.TextRange.Lines().Count <> 1 _
            Or oPresentation.Slides(2).Shapes(oStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Lines().Count <> 6 Then
                ' Lines counts rendered lines, so wrapping caused by font size or box width
                ' also changes the result. JALRALOR1 must render as exactly 1 line and
                ' JALRALOR2 as exactly 6.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que le paragraphe 4 est au niveau 3 (indentLevel=2)
            If oPresentation.Slides(2).Shapes(oStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(4).IndentLevel <> 2 Then
                ' Paragraph 4 must be at exactly IndentLevel 2, whereas paragraphs 2 and 3
                ' below only need at least 2.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que les paragraphes 2 et 3 ont un indentLevel d'au moins 2
            If oPresentation.Slides(2).Shapes(oStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(2).IndentLevel < 2 _
            Or oPresentation.Slides(2).Shapes(oStateJALRALOR2.ShapeIndex).TextFrame.TextRange.Paragraphs(3).IndentLevel < 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que les paragraphes 1,2 et 3 ont changés de texte ou d'ordre
            'Modif d'ordre et de text : Bad_Value_E
            'Modif d'ordre appropriée : Bad_Value_H
            oModification = Me.CheckParagraphs(oPresentation, oStateJALRALOR2.ShapeIndex)

            ' H is tested before E. A pure reordering reports H, while a reordering combined
            ' with any text change falls through to E.
            If oModification.ModifOrderCount > 0 And oModification.ModifTextCount = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '1 - Modif d'un ou plusieurs paragraphes sauf le 4
            '2 - Le kerning du quatrième paragraphe ne vaut pas 11
            If oModification.ModifTextCount > 0 Or oTextFrame.TextRange.Words(iWordPosition).Font.Kerning <> 11 Then
                ' Reached when any text changed or the marked word no longer has kerning 11.
                ' Or evaluates both sides, so the kerning is read even when text already
                ' changed. After edits, iWordPosition points at whatever word now sits at that
                ' index.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Scoring is all or nothing: 100 only when every check above passed, 0 otherwise.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_Test_Error
            Trace.TraceError("Error : " & oWinExc.ToString)
            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oWinExc
        Finally
            oPresentation = Nothing
            oTag = Nothing
            oStateJALRALOR1 = Nothing
            oStateJALRALOR2 = Nothing
        End Try

        'Trace de la fin de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Taches finales communes au module
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Any non-Ok state returns here, before settings are restored and files
            ' closed. On None, the files in both folders are closed first, and if that close
            ' fails, its state is returned instead.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les fichiers dans les répertoires Template et Travail 
                    Dim oCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace de la fin de la méthode
                        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If

                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration paramétrages presentation
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture de tous les autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Presentation settings are restored before the working file closes, and
            ' application settings only after the other files close.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration paramétrages application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Fermeture de tous les fichiers dans les répertoires Template et Travail 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la fin de la méthode
                Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The reference is cleared here and again in Finally, so it is dropped on every
            ' exit path, including exceptions.
            oTextFrame = Nothing

            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_TestComplete_Error
            Trace.TraceError("Error : " & oWinExc.ToString)

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWinExc

        Finally

            oTextFrame = Nothing

        End Try

        'Trace de la fin de la méthode
        Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region " Private Methods "

    Private Structure ParagraphModification
        Dim ModifOrderCount As Integer
        Dim ModifTextCount As Integer
    End Structure

    ''' <summary>
    ''' Compares the first four paragraphs of JALRALOR2 with the baseline captured in
    ''' InitComplete. Each paragraph is counted as unchanged, as moved when its old text now
    ''' sits at one of the other three positions, or as changed otherwise. Example: swapping
    ''' paragraphs 1 and 2 gives ModifOrderCount 2 and ModifTextCount 0, while editing only
    ''' paragraph 1 gives 0 and 1. Paragraphs from the fifth on are never compared.
    ''' </summary>
    Private Function CheckParagraphs(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                    ByVal iShapeIndexJALRALOR2 As Integer) As ParagraphModification

        ' Both counts start at zero. Each of the four paragraphs adds at most 1 to one of
        ' them, so their sum always lies between 0 and 4.
        Dim oModification As New ParagraphModification

        Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckParagraphs")

        Try
            ' Both sides are lowercased, so case changes never count as modifications; any
            ' other character difference, including spaces, does.
            Dim sNewParagraphe1 As String = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(1).Text.Replace(vbCr, "").ToLower
            Dim sNewParagraphe2 As String = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(2).Text.Replace(vbCr, "").ToLower
            Dim sNewParagraphe3 As String = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(3).Text.Replace(vbCr, "").ToLower
            Dim sNewParagraphe4 As String = oPresentation.Slides(2).Shapes(iShapeIndexJALRALOR2).TextFrame.TextRange.Paragraphs(4).Text.Replace(vbCr, "").ToLower

            ' The baseline fields are overwritten in place, and removing vbCr a second time
            ' changes nothing, so repeated calls compare the same text. A baseline left
            ' Nothing because InitComplete found no presentation throws here and surfaces as
            ' AU2x4212_CheckParagraphs_Error. The one-character trim of paragraph 3 is applied
            ' only to the baseline, in InitComplete.
            sParagraph1 = sParagraph1.Replace(vbCr, "")
            sParagraph2 = sParagraph2.Replace(vbCr, "")
            sParagraph3 = sParagraph3.Replace(vbCr, "")
            sParagraph4 = sParagraph4.Replace(vbCr, "")

            ' If two baseline paragraphs have identical text, a swap between them goes unseen.
            ' A paragraph whose new text copies another baseline paragraph counts as moved,
            ' not changed.
            If sNewParagraphe1 <> sParagraph1 Then
                If sNewParagraphe2 = sParagraph1 Or sNewParagraphe3 = sParagraph1 Or sNewParagraphe4 = sParagraph1 Then
                    oModification.ModifOrderCount += 1
                Else
                    oModification.ModifTextCount += 1
                End If
            End If

            If sNewParagraphe2 <> sParagraph2 Then
                If sNewParagraphe1 = sParagraph2 Or sNewParagraphe3 = sParagraph2 Or sNewParagraphe4 = sParagraph2 Then
                    oModification.ModifOrderCount += 1
                Else
                    oModification.ModifTextCount += 1
                End If
            End If

            If sNewParagraphe3 <> sParagraph3 Then
                If sNewParagraphe1 = sParagraph3 Or sNewParagraphe2 = sParagraph3 Or sNewParagraphe4 = sParagraph3 Then
                    oModification.ModifOrderCount += 1
                Else
                    oModification.ModifTextCount += 1
                End If
            End If

            If sNewParagraphe4 <> sParagraph4 Then
                If sNewParagraphe1 = sParagraph4 Or sNewParagraphe2 = sParagraph4 Or sNewParagraphe3 = sParagraph4 Then
                    oModification.ModifOrderCount += 1
                Else
                    oModification.ModifTextCount += 1
                End If
            End If

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs", "oModification")
            Return oModification

        Catch oWindowsExc As WindowsApplicationException

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw

        Catch ex As Exception

            Dim oWinExc As New WindowsApplicationException( _
                    "Une erreur est survenue durant la fonction CheckParagraphs", ex)

            oWinExc.ErrorNumber = enuExceptionNumber.AU2x4212_CheckParagraphs_Error
            Trace.TraceError("Error : " & oWinExc.ToString)

            Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw oWinExc

        End Try

    End Function

#End Region

End Class
