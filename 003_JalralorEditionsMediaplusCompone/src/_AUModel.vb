Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices

''' <summary>
''' The same instance must carry the whole run: the user settings captured in PreInit are only
''' restored in TestComplete, through pioUserParameters.
''' </summary>
Class _AUModel
    Inherits V1.AssignedUnit.Manager

    ' -------------------------------------------------------------
    ' local variables
    Private pioUserParameters As UserParameters

    ' -------------------------------------------------------------
    ' public properties
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ' -------------------------------------------------------------
    ' protected properties
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------------------------

    'PRE INIT

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        ' The folder is emptied before the dialog check, so a non-Ok return below still
        ' leaves it empty. That return also skips SaveParamApplication and the base PreInit,
        ' so pioUserParameters is left unset.
        Try
            'Faire le vide dans le répertoire du fup
            'Le FUO est toujours le suivant. Quand il est lancé on sait qu'il est tout seul.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            Dim _ReadyState As AssignedUnit.ReadyState

            _ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as it is, so it is not wrapped twice.
            ' Any other exception is wrapped with the class name and logged once.
            Throw
        Catch ex As Exception
            Dim exceptionEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & exceptionEx.ToString)
            Throw exceptionEx

        Finally
            ' Finally also runs on the early Return above, so the Trace indentation stays
            ' balanced.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        ' The base PreInit is reached only when every check above was Ok.
        Return MyBase.PreInit()

    End Function

    ' -------------------------------------------------------------
    ' public functions 
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim filesInfos As FileInfos
        Dim foldersInfos, workFoldersInfos As FolderInfos
        Dim presentation As PowerPointInterop.Presentation = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Try
            ' --- Copy des templates -----------------------------------
            'Copier le fichier qu'on doit éditer dans /data
            foldersInfos = New FolderInfos()

            'Paths que l'on vérifie dans le config
            foldersInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest and TestComplete rebuild the working file path from this same folder and
            ' File_DestinationName_1, so these must stay in step.
            foldersInfos.DestinationFolder = Paths(Resources)

            filesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(filesInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos)

            'Let the application active on the screen
            ApplicationManager.Application.Activate()

            'Open Presentation
            presentation = ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine( _
                                                                foldersInfos.DestinationFolder, _
                                                                Resources.GetStringValue("File_DestinationName_1"))), _
                                                                MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'hop gestion de la fenetre à la main!
            If Not presentation Is Nothing Then
                ' The file was opened with WithWindow set to msoTrue, which gives the new
                ' presentation a window. ActiveWindow is taken to be that window.
                ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            'sauvegarde des paramètres dans la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' SaveParamPresentation and FinalTasks both use pioUserParameters, so Init depends
            ' on PreInit having run successfully first.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exceptionEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & exceptionEx.ToString)
            Throw exceptionEx
        Finally
            ' These assignments only drop the local references. The presentation stays open in
            ' PowerPoint.
            foldersInfos = Nothing
            filesInfos = Nothing
            workFoldersInfos = Nothing
            presentation = Nothing

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
        End Try

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")

        Trace.Indent()

        Try
            ' With no presentation open, every step is skipped and the base InitComplete is
            ' still returned.
            If ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)
                My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 2, True)
                ' The FileSave ribbon command acts on whichever presentation is active. The
                ' exercise file must still be the active one when this line runs.
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exceptionEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & exceptionEx.ToString)
            Throw exceptionEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim presentation As PowerPointInterop.Presentation = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try
            Dim _ReadyState As AssignedUnit.ReadyState

            'Is dialog box closed
            _ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its own non-Ok state at once, so later checks and the base
            ' PreTest run only once the earlier ones pass.
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            'Activation de l'application
            ApplicationManager.Activate()

            'Récupération de la présentation
            _ReadyState = My.Component.PreTest.GetPresentation(Resources, presentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built the same way as the file opened in Init, which lets the open
            ' exercise file be matched here.
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            'On appelle toujours ça quand on est à ce niveau là
            _ReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            ' The tag and slide checks run only after the presentation has been found and is
            ' active.
            _ReadyState = My.Component.PreTest.TagOk(Resources, presentation)
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            _ReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 3)
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exceptionEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & exceptionEx.ToString)
            Throw exceptionEx
        Finally
            presentation = Nothing

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim presentation As PowerPointInterop.Presentation = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' Result is replaced before anything else, so any value the caller passed in is
        ' discarded.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        presentation = ApplicationManager.Application.ActivePresentation


        Try

            result.Score = 100

            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exceptionEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & exceptionEx.ToString)
            Throw exceptionEx
        Finally
            presentation = Nothing

            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Try

            Dim _ReadyState As AssignedUnit.ReadyState
            _ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state here skips every restore and close step below.
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            ' This runs before CloseWorkingFile, while the working presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Sert toujours à fermer la présentation (y a peut être moyen d'automatiser cette action dans le tasks du resx)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'si il y a eu qq chose de bizarre, il y a peut être des présentations que le user a déjà bricolées et qui sont encore ouvertes
            _ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok return here skips RestoreParamApplication, so the application
            ' settings saved in PreInit stay unrestored until this step succeeds.
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

            'Restore parameters of PowerPoint application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This is the last step. It uses the same template path that PreInit emptied,
            ' together with the working folder.
            _ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return _ReadyState

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim exceptionEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & exceptionEx.ToString)
            Throw exceptionEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()

    End Function
End Class
