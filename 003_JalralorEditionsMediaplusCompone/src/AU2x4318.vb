' Prepares the PowerPoint exercise before grading. PreInit checks that PowerPoint is installed and
' that no modal dialog is open, empties the working folder, and saves the user's application
' settings. Init then copies the exercise file into place and opens it. The saved settings are
' kept in a field and read again by Init and by TestComplete in the other part of the class, so
' PreInit must run first. Both phases return early with the shared component's non-Ok state.
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Partial Friend Class AU2x4318
    Inherits V1.AssignedUnit.Manager
#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit, extended by Init with presentation settings, and used by TestComplete to
    ''' restore both. It stays Nothing until PreInit reaches its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region "Properties"
#Region "Overrides"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base class's pioPaths field as this component's Paths type; the cast is
    ''' applied on every read.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region
#End Region

#Region "Methods"
#Region "Overrides"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
                'Vérifier qu'au moins un Powerpoint est installé
                Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
                ' A non-Ok state returns before the working folder is emptied or any settings are
                ' saved.
                If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return objReadyState
                End If
                'Vider le répertoire de travail
                PluginComponent.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
                'Verifier que la boite de dialogue Powerpoint n'est pas ouverte (Modale)
                objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
                If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return objReadyState
                End If
                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
                'sauvegarde des parametres proprement dit
                pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim f As PluginComponent.FileInfos
        Dim Dir As PluginComponent.FolderInfos
        Dim d As PluginComponent.FolderInfos
        Dim presUsed As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' One file is copied from the source folder to the working folder, renamed from
            ' File_SourceName_1 to File_DestinationName_1.
            Dir = New PluginComponent.FolderInfos
            Dir.SourceFolder = Paths.SourceFilePath
            Dir.DestinationFolder = Paths(Resources)
            f = New PluginComponent.FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            Dir.FileInfosList.Add(f)
            PluginComponent.FileSystem.FileCopy(Dir)
            'Ouverture de la présentation PPT avec l'application
                My.Component.ApplicationManager.Application.Activate()
                ' The copy is opened by its full path with ReadOnly and Untitled off and
                ' WithWindow on, so it opens as a writable presentation in a visible window.
                presUsed = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(IO.Path.Combine(Dir.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

                ' The window is maximized only when Open has returned a presentation.
                If Not (presUsed Is Nothing) Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
                End If

                ' Presentation settings are saved only after the file is open, and are then passed
                ' with the paths to the shared final tasks.
                My.Component.Init.SaveParamPresentation(pioUserParameters)

                My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch wex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU2x1318_Init_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException
        Finally
            Dir = Nothing
            f = Nothing
            d = Nothing
            presUsed = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region
#End Region
End Class
