' Runs one Word exercise unit through its lifecycle phases, each overriding the base manager.
' PreInit checks that the application is installed, empties the template folder and takes a
' snapshot of the application settings. Init copies the working file and templates, opens the
' working file and saves document settings, and InitComplete saves it. PreTest validates that
' document, and TestComplete restores settings and closes files. pioUserParameters is filled in
' PreInit and then read by Init, PreTest and TestComplete, so PreInit must run first. Every phase
' traces its entry and exit and rethrows WindowsApplicationException as it is; any other exception
' is wrapped with that phase's error number.
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Class AU3x4405
   Inherits V1.AssignedUnit.Manager

   '--------------------------------------------------------------------------
   '------------ Déclaration des constantes
   '--------------------------------------------------------------------------

#Region "Constantes"

#End Region

   '--------------------------------------------------------------------------
   '------------ Déclaration des variables 
   '--------------------------------------------------------------------------

#Region "Variables internes"

   '//  Déclarer les variables propres à cette unité d'assemblage (avec un préfixe pio)
   Private pioUserParameters As UserParameters

#End Region

   Public Sub New()
   End Sub

   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
         Return Nothing
      End Get
   End Property

   ''' <summary>
   ''' Views the inherited pioPaths as Component.Paths; the getter throws InvalidCastException if
   ''' pioPaths holds an incompatible type.
   ''' </summary>
   Protected Property Paths() As Component.Paths
      Get
         Return CType(pioPaths, Component.Paths)
      End Get
      Set(ByVal value As Component.Paths)
         pioPaths = value
      End Set
   End Property

   Public Overrides Function PreInit() As ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
      Try
         ' A non-Ok state here returns before any folder is emptied or any setting is saved.
         Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Return oReadyState
         End If
         ' Clears the template folder so that Init's template copy starts from an empty folder.
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
         My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
         ' Taken before Init changes anything, so TestComplete can restore these settings through
         ' RestoreParamApplication.
         pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
         Throw
      Catch ex As Exception
         ' Any other failure is wrapped, keeping the original as inner exception and tagging it
         ' with this phase's number.
         Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
         oException.ErrorNumber = enuExceptionNumber.AU3x4405_PreInit_Error
         TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
         Throw oException
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      ' The base result is reached only when every step above succeeded without an early return.
      Return MyBase.PreInit()
   End Function

   Public Overrides Function Init() As ReadyState
      Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
      TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
      Dim oFileInfos As FileInfos
      Dim oFolderInfos As FolderInfos
      Dim oTemplateFolderInfos As FolderInfos
      Try
         ' First copy: one named file goes from the source folder to the destination folder,
         ' renamed according to the File_DestinationName_1 resource.
         oFolderInfos = New FolderInfos()
         oFolderInfos.SourceFolder = Paths.SourceFilePath
         oFolderInfos.DestinationFolder = Paths(Resources)
         oFileInfos = New FileInfos(CType(Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
         oFolderInfos.FileInfosList.Add(oFileInfos)
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
         ' Second copy, from the same source folder to the template path; unlike the first copy,
         ' FileInfosList is left empty here.
         oTemplateFolderInfos = New FolderInfos()
         oTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
         oTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplateFolderInfos)
         ' Opens the destination folder combined with the destination name, the path the first
         ' copy wrote to. PreTest rebuilds this same path, so both must keep using the
         ' File_DestinationName_1 key.
         oDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
         oDocument.Activate()
         If oDocument IsNot Nothing Then
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
         End If
         ' Depends on pioUserParameters from PreInit.
         My.Component.Init.SaveParamDocument(pioUserParameters)
         My.Component.Init.FinalTasks(Resources, Paths)
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
         Throw
      Catch ex As Exception
         Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
         oException.ErrorNumber = enuExceptionNumber.AU3x4405_Init_Error
         TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
         Throw oException
      Finally
         ' Only drops the local references; the opened document stays open in Word.
         oFolderInfos = Nothing
         oFileInfos = Nothing
         oTemplateFolderInfos = Nothing
         oDocument = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Return MyBase.Init()
   End Function

   Public Overrides Function InitComplete() As ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
      Try
         ' Word has no ActiveDocument when no document is open, so the save is skipped in that
         ' case.
         If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
            My.Component.ApplicationManager.Application.ActiveDocument.Save()
         End If
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
         Throw
      Catch ex As Exception
         Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
         oException.ErrorNumber = enuExceptionNumber.AU3x4405_InitComplete_Error
         TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
         Throw oException
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Return MyBase.InitComplete()
   End Function

   Public Overrides Function PreTest() As ReadyState
      Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
      TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
      Dim oReadyState As ReadyState
      Try
         ' The checks run in order and the first non-Ok state is returned, so each later check can
         ' rely on the earlier ones having passed.
         oReadyState = My.Component.PreTest.CommonTasks(Resources)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Return oReadyState
         End If
         ' Brings Word forward before looking up the working document.
         My.Component.ApplicationManager.Activate()
         ' Looks up the document at the same path Init opened, and the checks that follow use
         ' oDocument.
         oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Return oReadyState
         End If
         oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Return oReadyState
         End If
         ' Checks paragraph numbering against the user settings saved in PreInit.
         oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Return oReadyState
         End If
         ' Bookmark names the working document must contain for the check to pass.
         Dim tabBookmarks As String() = {"e01", "s01", "s02"}
         oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, tabBookmarks)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Return oReadyState
         End If
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
         Throw
      Catch ex As Exception
         Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
         oException.ErrorNumber = enuExceptionNumber.AU3x4405_PreTest_Error
         TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
         Throw oException
      Finally
         ' Drops the local reference; the document stays open.
         oDocument = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Return MyBase.PreTest()
   End Function

   Public Overrides Function TestComplete() As ReadyState
      TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
      Try
         Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            ' A None state still triggers the folder cleanup. For example, if CommonTasks gives
            ' None and the cleanup gives Ok, None is returned. A non-Ok cleanup result is returned
            ' instead, and any other non-Ok state returns at once with no cleanup.
            If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
               Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
               If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                  Return oCloseReadyState
               End If
            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Return oReadyState
         End If
         ' Document settings are restored while the working file is still open, before the next
         ' line closes it.
         My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
         My.Component.TestComplete.CloseWorkingFile(Resources, 1)
         oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Return oReadyState
         End If
         ' Application settings are restored only once the working and other files have been
         ' closed.
         My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
         ' Final sweep over both the destination folder and the template folder; a non-Ok result
         ' is returned in place of the base TestComplete.
         oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
         If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Return oReadyState
         End If
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
         Throw
      Catch ex As Exception
         Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
         oException.ErrorNumber = enuExceptionNumber.AU3x4405_TestComplete_Error
         TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
         Throw oException
      End Try
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Return MyBase.TestComplete()
   End Function

   '--------------------------------------------------------------------------
   '------------- Definition des codes d'erreur
   '--------------------------------------------------------------------------

#Region "Numero unique d'erreur"
   ''' <summary>
   ''' Distinct numbers, one per phase and consecutive, that the phases set as ErrorNumber on the
   ''' exceptions they wrap.
   ''' </summary>
   Friend Enum enuExceptionNumber As Integer
      AU3x4405_PreInit_Error = 2021164
      AU3x4405_Init_Error = 2021165
      AU3x4405_InitComplete_Error = 2021166
      AU3x4405_PreTest_Error = 2021167
      AU3x4405_Test_Error = 2021168
      AU3x4405_TestComplete_Error = 2021169
   End Enum
#End Region

End Class
