' Drives one PowerPoint task through the base manager's phases. PreInit checks the application and
' saves the user's settings. Init copies a source presentation into the working folder and opens
' it, and InitComplete inspects and saves it. PreTest gates on the file's state, Test scores it,
' and TestComplete restores settings and clears the folders. The saved user parameters flow from
' PreInit through Init to TestComplete, and the count stored by InitComplete is what SlideMasterOK
' later checks against, so the phases must run in that order on one instance. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with a number from
' enuExceptionNumber.
Option Explicit On 
Option Strict On
Imports System
Imports System.IO
Imports OfficeCore = Microsoft.Office.Core
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit


''' <summary>
''' Each overridden phase calls its matching base method only on its normal path, so an early return
''' with a non-Ok state, or an exception, skips the base call.
''' </summary>
Friend Class AU2x4508
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region " Attributes "

    ' Parameters before Modifications
    Private pioUserParameters As Tools.UserParameters
    ' Nombre de formes
    Private iShapeCount As Integer

#End Region


    ' Return AssignedUnit Guid
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


#Region " Constructor "

    ''' <summary>
    ''' Adds no setup of its own, so iShapeCount stays 0 and pioUserParameters stays Nothing until
    ''' InitComplete and PreInit assign them.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

#End Region


#Region " Properties "

    ' Get and Set AssignedUnit path
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Overloads hides the inherited Paths member with one typed as Component.Paths. CType
            ' throws InvalidCastException if the inherited pioPaths holds another type, so every
            ' Me.Paths call below depends on it holding a Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes straight to the inherited pioPaths field, so the base class and this class
            ' read the same object.
            pioPaths = Value
        End Set
    End Property

#End Region


#Region " Methods "

    ''' <summary>
    ''' Runs its checks in order and returns the first non-Ok state without calling MyBase.PreInit.
    ''' The template folder is emptied only after the application is known to be installed, and the
    ''' user settings are captured last, after the common tasks, into the field that Init and
    ''' TestComplete use.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' On verifie que l'application est installee
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any non-Ok value, whatever its kind, is handed back unchanged, so the caller sees
            ' the exact state this check produced.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' Vide le dossier Template
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            ' on teste la fermeture des boites de dialogue
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' Taches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' on sauvegarde les parametres de l'office suite
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch oEx As WindowsApplicationException
            ' Plain Throw keeps the original stack trace. The trace is closed here because the
            ' FinTrace at the end of the method is never reached on this path.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Every other exception is rewrapped so callers get a single exception type carrying
            ' this class name and the PreInit error number, with the original kept as the inner
            ' exception.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_PreInit_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only after every check returned Ok; the base result, not a local one, becomes
        ' the final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the one source file named by File_SourceName_1 into the working folder under
    ''' File_DestinationName_1 and opens that copy in PowerPoint. It then stores presentation
    ''' settings into pioUserParameters and passes that same object to FinalTasks. It relies on
    ''' PreInit having filled pioUserParameters; if PreInit returned early, the field is still
    ''' Nothing here.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pioFolderInfosTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As PowerPointInterop.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' on initialise un FolderInfos
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest and TestComplete rebuild this same folder from Me.Paths(Me.Resources), so
            ' the copy, the later lookup and the final cleanup all point at one location.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' on initialise un fileInfos
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' On ajoute le fileinfos dans le folderinfos
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' on copie les fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            ' ouverture du fichier : 
            My.Component.ApplicationManager.Application.Activate()
            ' In PowerPoint's Open signature the arguments are FileName, ReadOnly, Untitled and
            ' WithWindow, so the copy opens editable, under its own name, in a visible window.
            ' GetFullPath turns the combined path into an absolute one.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoFalse, OfficeCore.MsoTriState.msoTrue)
            ' on adapte la vue
            If Not oPresentation Is Nothing Then
                ' Acts on whatever window is active after Open; the guard skips this step only
                ' when Open returned Nothing.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            ' on sauvegarde les parametres de la presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Taches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_Init_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx
        Finally
            ' liberation des objets
            oFolderInfos = Nothing
            oFileInfos = Nothing
            pioFolderInfosTemp = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' With no presentation open it skips straight to MyBase.InitComplete, so no count is stored
    ''' and nothing is saved.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim iTags As New Tag()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Works on the active presentation, not on a handle kept by Init. After the checks,
            ' ExecuteMso runs Office's built-in FileSave control, so the working copy on disk
            ' reflects whatever the calls below changed.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Verification du master Slide / Design / Layout / Shapes
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation())
                ' The count that TagDesignSM returns is kept for SlideMasterOK, which passes it to
                ' CheckDesignSM during Test. If this line never runs on this instance, that check
                ' receives 0.
                iShapeCount = iTags.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation(), 0)
                iTags.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation(), 0)
                ' enregistrement du fichier : 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_InitComplete_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEx
        Finally
            iTags = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs five checks in order and returns the first non-Ok state, skipping MyBase.PreTest: the
    ''' common tasks, finding the working copy, whether it is active, its tag, and its slides. The
    ''' path is rebuilt exactly as Init built it, from the working folder and
    ''' File_DestinationName_1.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim opptx As PowerPointInterop.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' Activation de powerpoint
            My.Component.ApplicationManager.Activate()
            ' activation du fichier
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, opptx, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' opptx, which started as Nothing, is handed from the lookup above to this check and
            ' to the two that follow.
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, opptx)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' verification du tag
            oReadyState = My.Component.PreTest.TagOk(Resources, opptx)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' Test des Slides
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, opptx, 5)
            ' Test later reads slides 1 through 5 by index on the active presentation.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_PreTest_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEx
        Finally
            opptx = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Result is replaced by a new object before any check, so the caller's old reference is
    ''' dropped. The method returns an Ok ready state on every path that does not throw, and reports
    ''' the outcome only through Result.Score (0 or 100) and Result.Message. The checks run in the
    ''' order C, A, B, D, and the first failure picks the message.
    ''' </summary>
    Public Overrides Function Test(ByRef Result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim opptx As PowerPointInterop.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' instanciation de l'objet result
        Result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' recuperation de la presentation
        opptx = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Verification du design de chaque diapo
            For i As Integer = 1 To opptx.Slides.Count
                ' Both sides go through ToLower, so a design named Design1 matches a resource
                ' value of design1. One slide with any other name ends the test with
                ' Html_Response_C before the master is checked.
                If opptx.Slides(i).Design.Name.ToLower <> Me.Resources.GetStringValue("Var_SlideMasterFinal").ToLower Then
                    ' creation du resultat : 
                    Result.Score = 0
                    Result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' verification du masque des diapositives
            If Not SlideMasterOK(opptx) Then
                ' creation du resultat : 
                Result.Score = 0
                Result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On verifie le layout de la premiere diapo
            If opptx.Slides(1).Layout <> PowerPointInterop.PpSlideLayout.ppLayoutCustom Then
                ' creation du resultat : 
                Result.Score = 0
                Result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' On verifie le layout des diapos 2 a 5
            For i As Integer = 2 To 5
                ' Slide 1 has to be ppLayoutCustom, and each of slides 2 to 5 has to be
                ' ppLayoutObject. The first slide that does not match yields Html_Response_D.
                ' Slides after 5 are checked by neither layout rule.
                If opptx.Slides(i).Layout <> PowerPointInterop.PpSlideLayout.ppLayoutObject Then
                    ' creation du resultat : 
                    Result.Score = 0
                    Result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' creation du resultat : 
            Result.Score = 100
            ' Reached only when the design-name, master and both layout checks all passed.
            Result.Message = Me.Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_Test_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oEx
        Finally
            opptx = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the earlier setup in a fixed order: restore presentation settings, close the working
    ''' file, close other presentations, restore application settings, delete the files in the
    ''' working and template folders, then handle a PowerPoint started without a visible window. The
    ''' restore calls and CloseWorkingFile return nothing that is checked here. CloseOtherFiles and
    ''' the folder cleanup stop the sequence with their state when it is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Taches communes
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok common-task state skips every restore and close step below, and
            ' MyBase.TestComplete is not called on this path whatever the inner branch returns.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers the folder cleanup. If that cleanup fails too,
                ' its own state is returned instead of the original one.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return pReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' on restaure les paramètres de la presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Fermeture de tous les autres fichiers powerpoint.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Stopping here leaves the application settings unrestored and the working files in
            ' place.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' on restaure les paramètres d'utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' Suppression des fichiers
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Application settings were restored just before this call, after every presentation
            ' was closed. The file cleanup runs last so nothing still has the working copy open.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' on traite le cas d'un office dans le quel on a lancé powerpoint sans affiché l'application
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_TestComplete_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function


#Region " Functions "

    ''' <summary>
    ''' Returns True only if the presentation has exactly two designs and both tag checks report
    ''' SlideMasterOk. For example, with one or three designs it returns False before either tag
    ''' check runs. CheckDesignSM receives iShapeCount, so the result depends on InitComplete having
    ''' stored that count on this same instance.
    ''' </summary>
    Private Function SlideMasterOK(ByVal oPresentation As PowerPointInterop.Presentation) As Boolean

        Dim iTags As New Tag()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "SlideMasterOK")
        Try
            ' Verification du nombre de design
            If oPresentation.Designs.Count <> 2 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "SlideMasterOK", "False")
                Return False
            End If
            ' Verification du Design
            If iTags.CheckDesignSM(oPresentation, Me.iShapeCount, 0).SlideMasterOk = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "SlideMasterOK", "False")
                Return False
            End If
            ' Verification du Design Layout
            If iTags.CheckDesignLayoutSM(oPresentation, 0).SlideMasterOk = False Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "SlideMasterOK", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "SlideMasterOK", "True")
            Return True

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "SlideMasterOK")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SlideMasterOK du point : " & _
                                                        Me.GetType().ToString(), ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4508_SlideMasterOK_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "SlideMasterOK")
            Throw oEx
        End Try

    End Function

#End Region

#End Region


#Region "Error (Exceptions)"

    ''' <summary>
    ''' Seven consecutive codes, one for each method that wraps exceptions. They are set on
    ''' ErrorNumber only for wrapped exceptions; a WindowsApplicationException rethrown unchanged
    ''' keeps whatever number it already carried.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4508_PreInit_Error = 2031876
        AU2x4508_Init_Error = 2031877
        AU2x4508_InitComplete_Error = 2031878
        AU2x4508_PreTest_Error = 2031879
        AU2x4508_Test_Error = 2031880
        AU2x4508_TestComplete_Error = 2031881
        AU2x4508_SlideMasterOK_Error = 2031882
    End Enum

#End Region


End Class
