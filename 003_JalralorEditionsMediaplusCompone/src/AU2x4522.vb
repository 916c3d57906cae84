' Drives one PowerPoint exercise through the plugin phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, each overriding the base Manager and returning a ReadyState. PreInit
' checks the application and saves its settings into pioUserParameters. Init copies the source
' file into the working folder and opens it minimized. InitComplete sets the view, tags shapes on
' slide 2, presets the slide show pointer colour and saves. PreTest checks that the presentation
' is open, active, tagged and has its slides, Test scores by comparing the pointer colour with
' POINTER_COLOR, and TestComplete restores the saved settings and closes the files.
Imports System.IO
Imports System.Math
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports OfficeCore = Microsoft.Office.Core

''' <summary>
''' The phases depend on each other through shared state. pioUserParameters is filled in PreInit and
''' read in Init and TestComplete. Test compares against the colour that InitComplete wrote and
''' saved. PreTest reopens the file that Init copied. Running the phases out of this order hands
''' Nothing or unprepared files to the later phases.
''' </summary>
Class AU2x4522
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' Assigned only at the end of a successful PreInit. If PreInit returned early or threw before
    ''' that point, Init and TestComplete pass whatever value was left here, possibly Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Stored as a plain Integer because that is the type the RGB property of the pointer
    ''' ColorFormat takes and returns.
    ''' </summary>
    Private Const POINTER_COLOR As Integer = &HC8418C

    ' Numérotation des erreurs propres au composant
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase, plus CountNewShape, sets one of these numbers on the
        ''' WindowsApplicationException it builds in its general Catch. This lets a logged error be
        ''' traced back to the phase that raised it.
        ''' </summary>
        AU2x4522_PreInit_Error = 2032016
        AU2x4522_Init_Error = 2032017
        AU2x4522_InitComplete_Error = 2032018
        AU2x4522_PreTest_Error = 2032019
        AU2x4522_Test_Error = 2032020
        AU2x4522_TestComplete_Error = 2032021
        AU2x4522_CountNewShape_Error = 2032022
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths directly with no check. A Nothing value fails only later, when
    ''' Init, PreTest or TestComplete dereference Paths.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Each check returns its first non-Ok ReadyState at once and skips every later step. Only a
    ''' fully successful pass reaches MyBase.PreInit, which decides the final state.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim ioReadystate As ReadyState

            ' Test application installée
            ioReadystate = My.Component.PreInit.isApplicationInstalled((Resources))
            ' The template folder is emptied after this check passes but before the dialog-box
            ' check. A failing dialog check therefore still leaves the folder cleared while
            ' returning its non-Ok state.
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ioReadystate
            End If

            ' Suppression de tous les fichiers du répertoire Templates
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' PreTraitement: On vérifie que toutes les boites de dialogue soient bien fermées
            ioReadystate = My.Component.PreInit.IsDialogBoxClosed((Resources))
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ioReadystate
            End If

            ' Traitement commun à tous les points
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, (Resources))

            ' Runs after CommonTasks, so the saved application settings reflect whatever
            ' CommonTasks left in place.
            pioUserParameters = My.Component.PreInit.SaveParamApplication((Resources))
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_PreInit_Error
            Trace.TraceError("Error : " + exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exfinal
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder to the destination folder
    ''' under File_DestinationName_1, then opens that copy. PreTest rebuilds the same path from
    ''' Paths(Resources) and File_DestinationName_1, so the two must stay in step.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        ' Informations sur les fichiers
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oFolderInfoRecup As FolderInfos
        ' Holds a Presentation despite its name. It is cleared in Finally.
        Dim oApplication As PowerPointInterop.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            oFolderInfos = New FolderInfos

            ' Initialisation de oFolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' Only this one FileInfos entry is added, so FileCopy handles a single file.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' On ajoute les informations de fichiers pour les autres fichiers à copier
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie des fichiers des répertoires sources sélectionnés
            FileSystem.FileCopy(oFolderInfos)

            ' PowerPoint is brought to the front before Open, so the window opened next becomes
            ' ActiveWindow.
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier de travail, passé en WindowState.Minimized
            oApplication = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoTrue)
            ' Open is called with ReadOnly and Untitled set to msoFalse and WithWindow set to
            ' msoTrue. This gives an editable file with its own window, and that window is what
            ' gets minimized. If Open returns Nothing the minimize is skipped, but the Init tasks
            ' below still run.
            If Not oApplication Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMinimized
            End If

            ' *** Traitements complémentaires propres à chaque point que l'on fera dans la mesure du possible ***
            ' Sauvegarde des parametres de la presentation modifies par le layoutOK
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' SaveParamPresentation is called before FinalTasks, and both work on the
            ' pioUserParameters captured in PreInit.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_Init_Error
            Trace.TraceError("Error : " + exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw exfinal
        Finally
            ' Setting these locals to Nothing only drops their references. The opened presentation
            ' stays open for InitComplete and the later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfoRecup = Nothing
            oApplication = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' With no presentation open, the whole block is skipped and only the base
                ' InitComplete runs. Otherwise ActivePresentation is assumed to be the file opened
                ' in Init. The pointer colour is written after the tagging, and the FileSave
                ' ribbon command then stores it in the file, which is the state Test later
                ' compares against.
                Dim oPres As PowerPointInterop.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' Sauvegarde des paramètres de la présentation
                My.Component.InitComplete.CommonTasks(oPres)

                ' Définir la vue et la diapo active
                My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 1, True)

                'Selection de l'objet sur lequel l'utilisateur va travailler
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation(), 2, False)

                'Changement of color of pointer
                My.Component.ApplicationManager.Application.ActivePresentation.SlideShowSettings.PointerColor.RGB = POINTER_COLOR

                'Save the presenation setting modification
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches the one used in Init. Only the ErrorNumber distinguishes an
            ' InitComplete failure.
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_InitComplete_Error
            Trace.TraceError("Error : " & exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exfinal
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok ReadyState it meets. The checks after
    ''' GetPresentation all receive oPowerPointPres, so their order matters: opening, then active,
    ''' then tags, then slides.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Dim oPowerPointPres As PowerPointInterop.Presentation = Nothing
        Try
            Dim ioReadystate As ReadyState

            ' Appel des tâches communes du pretest
            ioReadystate = My.Component.PreTest.CommonTasks((Resources))
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadystate
            End If

            ' Activation comes after the common pre-test tasks and before the working presentation
            ' is looked up.
            My.Component.ApplicationManager.Activate()

            ' Ouverture de la présentation du point
            ioReadystate = My.Component.PreTest.GetPresentation((Resources), oPowerPointPres, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built the same way Init built the opened copy: the full path of
            ' Paths(Resources) combined with File_DestinationName_1.
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadystate
            End If

            ' Test si la presentation est active
            ioReadystate = My.Component.PreTest.IsPresentationActive((Resources), oPowerPointPres)
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadystate
            End If

            ' Appel du test de l'objet sur lequel l'utilisateur va travailler
            ioReadystate = My.Component.PreTest.TagOk((Resources), oPowerPointPres)
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadystate
            End If

            'Presence et ordre des diapos
            ioReadystate = My.Component.PreTest.SlidesOk((Resources), oPowerPointPres, 7)
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ioReadystate
            End If
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_PreTest_Error
            Trace.TraceError("Error : " & exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exfinal
        Finally
            ' Only the local reference is released. The presentation is not closed here.
            oPowerPointPres = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' A new Result is assigned before the Try, so the caller always gets a fresh object.
    ''' ActivePresentation is also read outside the Try, so a failure there propagates as is,
    ''' without the Test error number.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oTag As New Tag
        Dim estSlideActive As Tag.ShapeState
        Dim oPresentation As PowerPointInterop.Presentation = Nothing
        Dim oShape As PowerPointInterop.Shape = Nothing
        Dim iCount As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            Dim bPointerColorError As Boolean = False
            ' Test scores against the colour InitComplete preset, so this constant and the
            ' one written there must stay equal or every learner gets full marks. An unreadable
            ' pointer colour is not scored: the error goes to the handler below.
            If oPresentation.SlideShowSettings.PointerColor.RGB <> POINTER_COLOR Then
                bPointerColorError = True
            End If

            ' Worked cases: if the colour still equals POINTER_COLOR, the score is 0 with
            ' Html_Response_A and Ok is returned early. Any other colour falls through and scores
            ' 100. The early return writes its own end trace, and Finally still clears the locals.
            If bPointerColorError = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when the pointer colour differs from the preset, with
            ' Resources.HtmlWellDone as the message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_Test_Error
            Trace.TraceError("Error : " + exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw exfinal
        Finally
            oPresentation = Nothing
            oTag = Nothing
            estSlideActive = Nothing
            oShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function


    ''' <summary>
    ''' When CommonTasks is not Ok, nothing is restored and the non-Ok state is returned, after an
    ''' optional cleanup. Only the Ok path restores the presentation and application settings saved
    ''' in PreInit and closes the files.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim ioReadystate As ReadyState

            ' Appel des tâches communes à tous les TestComplete
            ioReadystate = My.Component.TestComplete.CommonTasks((Resources))

            ' Si le retour n'est pas Ok, alors
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' Si le retour est en mode Manuel
                If ioReadystate.ReadyState = ReadyState.enuReadyState.None Then
                    ' On ferme les fichiers non sauvegardés pour eviter de bloquer l'unite de travail suivante
                    Dim ioReadystateClose As ReadyState
                    ' Only the None state triggers this cleanup; other non-Ok states return
                    ' directly. If the cleanup itself fails, its state replaces the original one.
                    ioReadystateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths((Resources)), Paths.FullTemplatePath((Resources)), (Resources))
                    If ioReadystateClose.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return ioReadystateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' Reached when the cleanup succeeded or was not needed. It returns the original
                ' non-Ok state, for example None.
                Return ioReadystate
            End If

            'Restauration des parametres de la presentation changer avant le layoutOK
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermeture du fichier (On peut sauvegarder car l'utilisateur a bien cliqué sur OK)
            My.Component.TestComplete.CloseWorkingFile((Resources), 1)

            ' Fermeture de fichiers PowerPoint qui seraient encore ouverts
            ioReadystate = My.Component.TestComplete.CloseOtherFiles((Resources))
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ioReadystate
            End If

            ' Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' Runs after RestoreParamApplication, as a second sweep after CloseOtherFiles. A
            ' non-Ok result here skips QuitAppForHiddenPresentation.
            ioReadystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths((Resources)), Paths.FullTemplatePath((Resources)), (Resources))
            If ioReadystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ioReadystate
            End If

            ' Traitements de fin de l'application 
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_TestComplete_Error
            Trace.TraceError("Error : " + exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exfinal
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Walks every shape on slide 2 and counts those that CheckTag accepts with an empty string.
    ''' Among the counted shapes, one with AutoShapeType 138 and type msoInkComment is returned
    ''' through oShape. If several match, the last one wins; if none match, oShape keeps its
    ''' incoming value. Example: three accepted shapes, one of them an ink comment, returns 3 and
    ''' sets oShape to that comment. A presentation with fewer than two slides makes Slides(2)
    ''' throw, which is wrapped with the CountNewShape number.
    ''' </summary>
    Private Function CountNewShape(ByVal oPresentation As PowerPointInterop.Presentation, ByRef oShape As PowerPointInterop.Shape) As Integer
        Dim oTag As New Tag
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CountNewShape")
        Dim iCount, i As Integer
        iCount = 0

        Try
            ' The loop indexes Shapes from 1 up to Count, following the one-based collections of
            ' the PowerPoint object model.
            iCount = 0
            'The edition of the agenda is on slide 2
            For i = 1 To oPresentation.Slides(2).Shapes.Count()
                'check if shape is modifiable by the user
                If oTag.CheckTag(oPresentation.Slides(2).Shapes(i), "") Then
                    iCount = iCount + 1

                    'We know that there is only 1 shape with this tag !! 
                    If oPresentation.Slides(2).Shapes(i).AutoShapeType = 138 AndAlso oPresentation.Slides(2).Shapes(i).Type = OfficeCore.MsoShapeType.msoInkComment Then
                        oShape = oPresentation.Slides(2).Shapes(i)
                    End If
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountNewShape", "iCount")
            Return iCount
        Catch exw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountNewShape")
            Throw
        Catch ex As Exception
            Dim exfinal As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountNewShape du point : " + Me.GetType.ToString(), ex)
            exfinal.ErrorNumber = enuExceptionNumber.AU2x4522_CountNewShape_Error
            Trace.TraceError("Error : " + exfinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountNewShape")
            Throw exfinal
        Finally
            oTag = Nothing
        End Try
    End Function
End Class
