' Grades one PowerPoint exercise through the base manager's step overrides: PreInit checks the
' environment, prepares the working folders and saves the user's application settings into
' pioUserParameters, and Init copies the exercise file and opens it. InitComplete tags each
' slide's shapes and saves the file. PreTest checks that the presentation still has 5 slides, each
' with exactly two correctly tagged shapes, through ShapesOk. Test checks paragraph counts through
' IsParagraphsCorrect, then counts the old and new text to set a score of 0 or 100, and
' TestComplete restores the saved settings and closes files. PreInit must run before Init and
' TestComplete, because both read the pioUserParameters object it fills, and any unexpected
' exception is wrapped in a WindowsApplicationException carrying a number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Controls
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
''' -----------------------------------------------------------------------------
''' Project	: Office.2007.Powerpoint.AssignedUnits
''' Class	: AU2x4116
''' -----------------------------------------------------------------------------
''' <summary>
''' Unité assignée : 4116 - Améliorer une fonction.
''' </summary>
''' <remarks>
''' Cette classe contrôle le résultat de l'unité assignée 4116 - Améliorer une fonction
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class AU2x4116
    Inherits AssignedUnit.Manager

    ' ------------------------------------------------------------ 
    '   VARIABLES 
    ' ------------------------------------------------------------ 

#Region "Variables"

    ' Paramètres utilisateurs sauvegardés
    Private pioUserParameters As UserParameters

#End Region

    ' ------------------------------------------------------------ 
    '   ENUMERES PRIVES
    ' ------------------------------------------------------------ 
#Region "Enumeres privees"

    ''' <summary>
    ''' Each method sets one of these values as ErrorNumber on the WindowsApplicationException it
    ''' builds in its general catch block; for example, PreInit uses AU2x4116_PreInit_Error. An
    ''' exception that is already a WindowsApplicationException is rethrown as is and keeps its own
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4116_PreInit_Error = 2031409
        AU2x4116_Init_Error = 2031410
        AU2x4116_InitComplete_Error = 2031411
        AU2x4116_PreTest_Error = 2031412
        AU2x4116_Test_Error = 2031414
        AU2x4116_TestComplete_Error = 2031415
        AU2x4116_ShapesOk_Error = 2031416
        AU2x4116_IsParagraphsCorrect_Error = 2031417
        AU2x4116_FindText_Error = 2032109
    End Enum
#End Region

    ' ------------------------------------------------------------ 
    '   PROPRIETES 
    ' ------------------------------------------------------------ 

#Region "Proprietes surchargees"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ' Chemin des fichiers
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads the base class field pioPaths and casts it to this component's Paths type, and
            ' CType raises InvalidCastException if the field holds an unrelated type. The setter
            ' writes the same field, so the base class and this class share one object. Because
            ' the property is Shadows, code that calls through the base type still reaches the
            ' base property.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

    ' ------------------------------------------------------------ 
    '   METHODES PRIVEES 
    ' ------------------------------------------------------------ 

#Region "Methode privee ShapesOk"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne si le document contient que deux "Shape" par diapositive
    ''' </summary>
    ''' <param name="oPresentation"></param>
    ''' <returns>ReadyState</returns>
    ''' -----------------------------------------------------------------------------
    Private Function ShapesOk(ByVal oPresentation As Presentation) As ReadyState
        ' Propriétés du message à afficher en cas d'erreur
        Dim objMsgBoxContent As New MessageBoxContent()
        ' CheckTag is called on this helper for the first and second shape of each slide, and the
        ' Finally block drops the reference.
        Dim oTag As New Tools.Tag

        ' Every exit path, including each early return and each catch, calls FinTrace with the
        ' method name, so trace entries stay paired with this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "ShapesOk")

        Try

            ' Prépare les propriétés d'affichage du message
            With objMsgBoxContent
                ' The message box content is built once before the loop, so every failing return,
                ' including the one from the generic catch, shows the same warning.
                .Message = Resources.GetStringValue("General_Message_D")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With

            ' On vérifie le nombre de formes et leur tag sur chaque diapositive
            For intSlide = 1 To oPresentation.Slides.Count
                ' The count must be exactly 2, so a slide with 1 or 3 shapes ends the check at
                ' once and later slides are not examined. The tag test below is reached only when
                ' both Shapes(1) and Shapes(2) exist.
                If oPresentation.Slides(intSlide).Shapes.Count <> 2 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMsgBoxContent)
                Else
                    ' Tags are matched by position. Shapes(1) must carry JALRALOR1 and Shapes(2)
                    ' must carry JALRALOR2, so swapping the two boxes in the Shapes collection
                    ' fails the check even if both tags are present.
                    If Not (oTag.CheckTag(oPresentation.Slides(intSlide).Shapes(1), "JALRALOR1")) _
                         Or Not (oTag.CheckTag(oPresentation.Slides(intSlide).Shapes(2), "JALRALOR2")) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMsgBoxContent)
                    End If
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "Ok")
            ' Reached only after every slide has passed both the count check and the tag check.
            ' With no slides, the loop body never runs and this Ok is returned.
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk")
            Throw

        Catch objException As Exception
            ' An unexpected error here is not rethrown. It is logged with the ShapesOk number and
            ' turned into the same ShowDialogAndStartAgain state, so PreTest shows the warning
            ' instead of failing.
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction SlidesOk", objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_ShapesOk_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ShapesOk", "ShowDialogAndStartAgain")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMsgBoxContent)

        Finally
            oTag = Nothing

        End Try

    End Function

#End Region


    ' ------------------------------------------------------------ 
    '   METHODES PRIVEES 
    ' ------------------------------------------------------------ 

#Region "Contôle du nombre de paragraphes"
    ''' <summary>
    ''' Returns False at the first slide that has a shape without a text frame or an unexpected
    ''' paragraph count, and True when every slide matches. It indexes Shapes(1) and Shapes(2)
    ''' without checking the count, and relies on ShapesOk in PreTest having required exactly two
    ''' shapes per slide. With fewer shapes, the indexer throws and the error is wrapped below.
    ''' </summary>
    Private Function IsParagraphsCorrect(ByVal oPresentation As Presentation) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsParagraphsCorrect")

        Dim intSlide As Integer

        ' The text-frame test comes first on each slide because the TextFrame.TextRange reads that
        ' follow would fail on a shape that has no text frame. Paragraphs(-1, -1) returns the
        ' whole text split into paragraphs, so its Count is the number of paragraphs in that box.
        Try

            ' On vérifie le nombre de paragraphes de chaque diapositive
            For intSlide = 1 To oPresentation.Slides.Count

                ' Contrôle que les deux formes ont bien une zone de texte
                If oPresentation.Slides(intSlide).Shapes(1).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoFalse _
                   Or oPresentation.Slides(intSlide).Shapes(2).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "False")
                    Return False
                End If

                ' Vérifie qu'il y a bien 1 paragraphe dans la première zone de texte
                If oPresentation.Slides(intSlide).Shapes(1).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "False")
                    Return False
                End If

                ' Vérifie le nombre de paragraphes attendu dans la deuxième zone de texte selon la diapositive
                Select Case intSlide
                    ' The expected paragraph count in the second box grows by slide: 1, 4, 7, then
                    ' 8 for any slide after the third. Since PreTest requires 5 slides, slides 4
                    ' and 5 both fall into Case Else. For example, a third slide whose second box
                    ' holds 6 paragraphs gives 6 <> 7 and returns False.
                    Case 1
                        If oPresentation.Slides(intSlide).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 1 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "False")
                            Return False
                        End If
                    Case 2
                        If oPresentation.Slides(intSlide).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 4 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "False")
                            Return False
                        End If
                    Case 3
                        If oPresentation.Slides(intSlide).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 7 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "False")
                            Return False
                        End If
                    Case Else
                        If oPresentation.Slides(intSlide).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 8 Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "False")
                            Return False
                        End If
                End Select

            Next

            ' Also returned when the presentation has no slides, because the loop body never runs.
            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect", "True")
            Return True

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect")
            Throw

        Catch objException As Exception
            ' Other failures, such as an index error on a missing shape, are wrapped with the
            ' IsParagraphsCorrect number and rethrown. Test's first catch then passes them on
            ' unchanged.
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsParagraphsCorrect", objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_IsParagraphsCorrect_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsParagraphsCorrect")
            Throw objWindowsApplicationException
        End Try
    End Function
#End Region

#Region "Commandes composant"
    ' ------------------------------------------------------------ 
    '   COMMANDES COMPOSANT PUBLIQUES 
    ' ------------------------------------------------------------ 

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Tâches de pré - initialisation de l'application 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' The checks run in a fixed order and each failing one returns its state at once.
        ' Application installation is checked before any folder is touched, so a failure there
        ' leaves the file system as it was.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Teste si l'application office est installée
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(MyClass.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            ' On vide un répertoire pour que le dossier soit conforme à l'état attendu à l'initialisation.
            FileSystem.EmptyTheFolder(MyClass.Paths.FullTemplatePath(MyClass.Resources))

            ' On vérifie que le dialogue du test n'est pas affiché avant de continuer
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(MyClass.Resources)
            ' The template folder has already been emptied when this dialog check runs, so
            ' returning here still leaves that folder empty.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' When this return is taken, CommonTasks and SaveParamApplication do not run, so
                ' pioUserParameters is not assigned in this call even though Init and TestComplete
                ' read it later.
                Return objReadyState
            End If

            ' Copie le fichier Zip de templates dans le répertoire working de l'élève
            ' et dezippe le dans le repertoire Template
            My.Component.PreInit.CommonTasks(MyClass.Resources.ApplicationProcessName, MyClass.Resources)

            ' Sauvegarde les paramètres
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyClass.Resources)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch objException As Exception
            ' Reached for any failure that is not already a WindowsApplicationException, including
            ' one thrown by the folder emptying or by CommonTasks. In that case
            ' SaveParamApplication has not run either.
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_PreInit_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This is reached only when every check returned Ok. Any early return skips the
        ' base PreInit.
        Return MyBase.PreInit()
    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Tâches d'initialisation de l'application 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos
        Dim objFolderInfosBackup As FolderInfos

        Dim oPres As Presentation = Nothing

        Try
            ' Describes a single copy: the file named by File_SourceName_1 in SourceFilePath goes
            ' to the working folder under File_DestinationName_1. The code opens that same name
            ' below, and PreTest locates it again.
            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = MyClass.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = MyClass.Paths(MyClass.Resources)

            objFileInfos = New FileInfos(MyClass.Resources.GetStringValue("File_SourceName_1"), MyClass.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' Copier le fichier.
            FileSystem.FileCopy(objFolderInfos)

            ' Assure que PowerPoint est actif
            My.Component.ApplicationManager.Application.Activate()

            ' Ouvrons le document à vérifier
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(objFolderInfos.DestinationFolder, MyClass.Resources.GetStringValue("File_DestinationName_1"))), _
                                                          Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' S'assure que PowerPoint et le fichier soient au premier plan
            If Not oPres Is Nothing Then
                ' Open is called with ReadOnly and Untitled off and WithWindow on, so the copy
                ' opens editable under its own file name in a visible window. The active window is
                ' then maximized, which is skipped if Open returned Nothing.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are stored in the same pioUserParameters object that PreInit
            ' filled, and TestComplete restores both kinds of settings from it.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(MyClass.Resources, MyClass.Paths, pioUserParameters)

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_Init_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objWindowsApplicationException

        Finally
            ' These assignments only drop local references, so the opened presentation stays open
            ' in PowerPoint for the learner to work on.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objFolderInfosBackup = Nothing
            oPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the copy and the open have both succeeded. Any exception
        ' leaves through the catch blocks before reaching this line.
        Return MyBase.Init()
    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Tâches de post - initialisation de l'application 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Vérifie qu'il y a un document ouvert
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Initialisation des taches 
                ' - Tâches de post - initialisation de div
                ' - Taguage des shapes dans une pres
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Activer la première slide et afficher le panneau de tâches
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)

                ' On ajoute le tag sur les objets Word1 et Word2
                For intSlide = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides().Count
                    ' TagShapes is called once per slide with the slide index. ShapesOk later
                    ' requires the first and second shape of every slide to carry their tags in
                    ' that order.
                    My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, intSlide, False)
                Next

                ' La vue normal, en prenant soin de désélectionner tout
                My.Component.ApplicationManager.Application.ActiveWindow.ViewType = PpViewType.ppViewNormal
                ' Clearing the selection in normal view leaves no shape selected when the learner
                ' takes over. FileSave then runs the ribbon save command on the active
                ' presentation, so the file written to the working folder includes the tags just
                ' added.
                My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()

                ' sauvegarde du fichier PPT dans le repertoire working
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_InitComplete_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objWindowsApplicationException

        End Try

        ' When no presentation is open, the whole block is skipped and nothing is tagged or saved,
        ' yet the base InitComplete still runs.
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#Region "PreTest"
    Public Overrides Function PreTest() As ReadyState
        ' oPres starts as Nothing and is passed to GetPresentation, and each later check then
        ' receives it.
        Dim oPres As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Vérifie si Powerpoint et le document sont toujours ouverts
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(MyClass.Resources)
            ' The checks stop at the first state that is not Ok, and each one assumes the earlier
            ' ones passed. For example, ShapesOk walks the slides only after SlidesOk has
            ' confirmed the count of 5, and TagOk runs only once the working presentation has been
            ' found and is active.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Active l'application 
            My.Component.ApplicationManager.Activate()

            ' Récupére la présentation
            objReadyState = My.Component.PreTest.GetPresentation(Resources, oPres, Path.GetFullPath(Path.Combine(MyClass.Paths(MyClass.Resources), MyClass.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built from the working folder and File_DestinationName_1 in the same way
            ' Init built the path it opened, so this looks for the copied exercise file.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie si la présentation de nom est toujours active
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPres)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Controle que le tag est toujours correct
            objReadyState = My.Component.PreTest.TagOk(Resources, oPres)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie que le nombre de slide est toujours de 5
            objReadyState = My.Component.PreTest.SlidesOk(Resources, oPres, 5)
            If Not objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie que le nombre de shape est toujours de 2
            objReadyState = ShapesOk(oPres)
            ' ShapesOk returns ShowDialogAndStartAgain with its warning for any slide whose shapes
            ' are not exactly the two tagged boxes in order, and that state is returned to the
            ' caller unchanged.
            If Not objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If


        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_PreTest_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objWindowsApplicationException

        Finally
            ' Clearing oPres only drops this reference. Test later reads ActivePresentation rather
            ' than this variable.
            oPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Every graded outcome returns an Ok ready state, including a score of 0. The verdict is
    ''' carried only in result.Score and result.Message, and only unexpected errors leave by
    ''' exception.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim intIndex As Integer, shpIndex As Integer

        Dim oCommon As New Tools.Common
        Dim oPres As Presentation = Nothing

        ' Nombre d'occurrences :
        ' - du texte à remplacer.
        ' - du texte de remplacement.
        Dim lngFind As Integer = 0, lngReplace As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is ByRef and is replaced with a new Result before the Try, so the caller gets a
        ' fresh object even when an exception follows.
        result = New Result
        ' Test grades whatever presentation is active. PreTest's IsPresentationActive check is the
        ' step that requires the working copy to be that presentation.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Vérifier que les modifications sur le texte du document ont été effectuées.
            If Not IsParagraphsCorrect(oPres) Then
                ' Paragraph structure is checked before any text search, so wrong paragraph counts
                ' score 0 with Html_Response_G even when the replacement itself is complete.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Compte les occurrences du texte à remplacer et du texte de remplacement.
            For intIndex = 1 To oPres.Slides.Count
                ' Every shape with a text frame on every slide is searched, not only the two
                ' tagged boxes. The FindText counts for the texts named by Var_WordToReplace and
                ' Var_WordReplacement are summed over the whole presentation, with False and True
                ' passed respectively as the last argument.
                For shpIndex = 1 To oPres.Slides(intIndex).Shapes.Count
                    If oPres.Slides(intIndex).Shapes(shpIndex).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then
                        lngFind = lngFind + oCommon.FindText(oPres.Slides(intIndex).Shapes(shpIndex).TextFrame2.TextRange, Resources.GetStringValue("Var_WordToReplace"), False)
                        lngReplace = lngReplace + oCommon.FindText(oPres.Slides(intIndex).Shapes(shpIndex).TextFrame2.TextRange, Resources.GetStringValue("Var_WordReplacement"), True)
                    End If
                Next
            Next

            ' The verdicts are tested in a fixed order. Any remaining old text fails first with
            ' Html_Response_A; next, no replacement text at all gives Html_Response_B; last, a
            ' wrong total gives Html_Response_C. For example, zero old and zero new occurrences
            ' give Html_Response_B.
            If lngFind > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If lngReplace = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' CInt converts the resource text to an Integer, and text that cannot be converted
            ' raises an exception that is wrapped with the Test number. For example, if the
            ' resource holds 6 and 4 occurrences were counted, 4 <> 6 and the message becomes
            ' Html_Response_C with #1 replaced by 4.
            If lngReplace <> CInt(Resources.GetStringValue("Var_ReplacementCount")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", lngReplace.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no old text remains and the replacement count equals the expected
            ' total exactly, so too many replacements fail just as too few do.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch objException As Exception
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_Test_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objWindowsApplicationException

        Finally
            oPres = Nothing
            oCommon = Nothing
        End Try

        ' The success path returns the same Ok state as the failing-grade paths above, and only
        ' the score tells them apart.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Tâches de post - test
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Vérifie si PowerPoint et le fichier sont au premier plan
            Dim objReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None closes the files in the working folders before returning. Any
                ' other state that is not Ok returns without cleanup.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Purge de la class avant quitter l'application
                    ' Ferme tous les fichiers dans les répertoires de travail.
                    Dim objCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If closing the files fails, this close state is returned in place of the
                    ' None state from CommonTasks.
                    If objCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restaure les paramètres du document
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' Fermer tous les documents ouverts à partir de l'initialisation.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Ferme tous les autres fichiers ouverts.
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The steps run in this order: presentation settings are restored, the working file
            ' opened at initialization is closed, other files are closed, application settings are
            ' restored, the working folders are closed, and the application is quit. A failure
            ' from CloseOtherFiles stops the sequence before the application settings are
            ' restored.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restaure les paramètres de l'application PowerPoint
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Ferme tous les fichiers dans les répertoires de travail.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure here returns before QuitAppForHiddenPresentation, so the application is
            ' not quit on this path.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Quitter l'application si on a créé une instance 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch objException As Exception
            ' Both restore calls above read pioUserParameters, so a failure inside them is also
            ' wrapped here with the TestComplete number.
            Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4116_TestComplete_Error
            Trace.TraceError("Error : " & objWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objWindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every close step returned Ok and no exception
        ' occurred.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
