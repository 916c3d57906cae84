#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports WordApp = Microsoft.Office.Interop.Word

#End Region

''' <summary>
''' Runs one theme exercise in order: PreInit saves the user's settings, Init copies and opens the
''' practice file, InitComplete records its theme, PreTest checks the document, Test scores it,
''' TestComplete restores the settings and closes the files.
''' </summary>
Friend Class AU3x4112
  Inherits V1.AssignedUnit.Manager

#Region " Variables "

  ''' <summary>
  ''' Indexed with a document theme, this gives the property array used for the before and after
  ''' comparison.
  ''' </summary>
  Private pioOfficeTheme As New Tools.OfficeTheme
  Private pioUserParameters As Tools.UserParameters ' Objet représentant les préférences de l'utilisateur

  ''' <summary>
  ''' Stays Nothing unless InitComplete ran with at least one document open. Test compares the
  ''' learner's theme against this array.
  ''' </summary>
  Private tPropertyThemeInit As System.Array = Nothing ' Tableau des propriétés du thème du document avant test

#End Region

#Region " Enumerations "

  ''' <summary>
  ''' Each value is set only by the method it names, and only when a
  ''' non-WindowsApplicationException is wrapped.
  ''' </summary>
  Friend Enum enuExceptionNumber
    ''' <summary>Exception : Erreur de numéro 2021241 dans la méthode PreInit de la classe AU3x4112</summary>
    ''' <remarks>Pré-initialisation : Erreur système lors du controle de la présence du modèle sur le disque.</remarks>
    AU3x4112_PreInit_Error = 2021241
    ''' <summary>Exception : Erreur de numéro 2021242 dans la méthode Init de la classe AU3x4112</summary>
    ''' <remarks>Initialisation : Erreur système lors de la copie des fichiers sources de composant WORD.</remarks>
    AU3x4112_Init_Error = 2021242
    ''' <summary>Exception : Erreur de numéro 2021243 dans la méthode InitComplete de la classe AU3x4112</summary>
    ''' <remarks>Initialisation terminée : Erreur système lors de la sauvegarde de l'état initial du document actif.</remarks>
    AU3x4112_InitComplete_Error = 2021243
    ''' <summary>Exception : Erreur de numéro 2021244 dans la méthode PreTest de la classe AU3x4112</summary>
    ''' <remarks>Pré-Test : Erreur système lors du listing et controle du document WORD.</remarks>
    AU3x4112_PreTest_Error = 2021244
    ''' <summary>Exception : Erreur de numéro 2021245 dans la méthode Test de la classe AU3x4112</summary>
    ''' <remarks>Test : Erreur système lors du controle dynamique du document WORD actif.</remarks>
    AU3x4112_Test_Error = 2021245
    ''' <summary>Exception : Erreur de numéro 2021246 dans la méthode TestComplete de la classe AU3x4112</summary>
    ''' <remarks>Test Terminé : Erreur système lors du nettoyage des fichiers utilisés par l'unité.</remarks>
    AU3x4112_TestComplete_Error = 2021246
  End Enum

#End Region

#Region " Properties "

  Public Overrides ReadOnly Property Guid() As System.Guid

    Get
      Return Nothing
    End Get

  End Property

  ''' <summary>
  ''' Shadows the base Paths so the typed members, such as SourceFilePath and FullTemplatePath,
  ''' can be reached. It reads and writes the same pioPaths field as the base.
  ''' </summary>
  Protected Shadows Property Paths() As Component.Paths
    Get
      Return CType(pioPaths, Component.Paths)
    End Get
    Set(ByVal Value As Component.Paths)
      pioPaths = Value
    End Set
  End Property

#End Region

#Region " Méthodes Publiques "

  ' PreInit
  ''' <summary>PreInit() des unités assignées (activation du composant, initialisation des données nécessaires à l'exécution de plusieurs méthodes de l'unité assignée)</summary>
  ''' <returns>Une structure ReadyState décrivant le résultat de l'initialisation de l'unité assignée</returns>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
    Try

      Dim ReadyState As AssignedUnit.ReadyState

      ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
      ' Returns the failing state without running the remaining preparation, so
      ' pioUserParameters is not set.
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return ReadyState
      End If

      ' Clears the template folder before Init copies into it.
      PluginComponent.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

      Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
      ' Saved before Init touches Word. TestComplete restores the user's settings from this
      ' object. If an earlier step returns early, it stays Nothing.
      pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

    Catch ExceptJalralorMedia As WindowsApplicationException
      ' Exceptions that are already wrapped pass through unchanged, so their own ErrorNumber is
      ' kept. Only other exceptions receive this method's number.
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
      Throw
    Catch Ex As Exception
      Dim JalralorMedia As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), Ex)
      JalralorMedia.ErrorNumber = enuExceptionNumber.AU3x4112_PreInit_Error
      Trace.TraceError(String.Concat("Error : ", JalralorMedia.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
      Throw JalralorMedia
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
    ' The base PreInit result is returned only after every step above succeeded.
    Return MyBase.PreInit()
  End Function ' PreInit

  ' Init
  ''' <summary>Init() des unités assignées (préparation de l'exercice)</summary>
  ''' <returns>Une structure ReadyState décrivant le résultat de l'initialisation de l'exercice</returns>
  Public Overrides Function Init() As AssignedUnit.ReadyState
    Dim iWordDocument As WordApp.Document = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
    Dim iFile As PluginComponent.FileInfos
    Dim iFolderInfos As PluginComponent.FolderInfos
    Dim iFolderModelInfos As PluginComponent.FolderInfos
    Try

      iFolderInfos = New PluginComponent.FolderInfos()
      iFolderInfos.SourceFolder = Me.Paths.SourceFilePath
      iFolderInfos.DestinationFolder = Me.Paths(Resources)
      iFile = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      iFolderInfos.FileInfosList.Add(iFile)

      PluginComponent.FileSystem.FileCopy(iFolderInfos)

      iFolderModelInfos = New PluginComponent.FolderInfos()
      iFolderModelInfos.SourceFolder = Me.Paths.SourceFilePath
      iFolderModelInfos.DestinationFolder = Me.Paths.FullTemplatePath(Resources)
      PluginComponent.FileSystem.FileCopy(iFolderModelInfos)

      With My.Component.ApplicationManager.Application.Documents

        ' Opens the copy, not the source. The path must match the one PreTest builds from
        ' Paths(Resources) and File_DestinationName_1, or PreTest will not find the learner's
        ' document.
        iWordDocument = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(iFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
        iWordDocument.Activate()

      End With

      If iWordDocument IsNot Nothing Then

        ' Applied only when Open returned a document.
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WordApp.WdWindowState.wdWindowStateMaximize

      End If

      'Ok tout est prêt, sauvegarde des paramètres du document
      My.Component.Init.SaveParamDocument(pioUserParameters)

      '----- Phase de finalisation de l'initialisation
      '-----------------------------------------------------------------------

      My.Component.Init.FinalTasks(Resources, Paths)

    Catch ExceptJalralorMedia As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw
    Catch Ex As Exception
      Dim JalralorMedia As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), Ex)
      JalralorMedia.ErrorNumber = enuExceptionNumber.AU3x4112_Init_Error
      Trace.TraceError(String.Concat("Error : ", JalralorMedia.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw JalralorMedia
    Finally
      ' Dropping these references does not close the document. It stays open for the learner.
      iFolderInfos = Nothing
      iFile = Nothing
      iFolderModelInfos = Nothing
      iWordDocument = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
    Return MyBase.Init()

  End Function ' Init

  ' InitComplete
  ''' <summary>InitComplete() des unités assignées (Initialisation terminée)</summary>
  ''' <returns>Une structure ReadyState décrivant le résultat de l'initialisation de l'exercice</returns>
  Public Overrides Function InitComplete() As AssignedUnit.ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
    Try

      ' With no document open, no baseline is recorded.
      If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
        'Sauvegarde de l'etat initial du theme du document
        tPropertyThemeInit = pioOfficeTheme(My.Component.ApplicationManager.Application.ActiveDocument.DocumentTheme)
        ' Saving right after the capture leaves the file on disk in the state the baseline
        ' describes.
        My.Component.ApplicationManager.Application.ActiveDocument.Save()
      End If

    Catch ExceptJalralorMedia As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
      Throw
    Catch Ex As Exception
      Dim JalralorMedia As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), Ex)
      JalralorMedia.ErrorNumber = enuExceptionNumber.AU3x4112_InitComplete_Error
      Trace.TraceError(String.Concat("Error : ", JalralorMedia.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
      Throw JalralorMedia
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
    Return MyBase.InitComplete()
  End Function ' InitComplete


  ' PreTest
  ''' <summary>PreTest() des unités assignées (vérification des données nécessaires à l'exécution du contrôle)</summary>
  ''' <returns>Une structure ReadyState décrivant le résultat de l'initialisation du contrôle</returns>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState

    Dim iOfficeDocument As WordApp.Document = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
    Dim ReadyState As AssignedUnit.ReadyState
    Dim Names() As String
    Try

      ' The checks run in order, and the first state other than Ok is returned. Each later check
      ' depends on the document found by GetDocument.
      ReadyState = My.Component.PreTest.CommonTasks(Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return ReadyState
      End If

      ' Word is brought forward before the learner's document is looked up.
      My.Component.ApplicationManager.Activate()

      ReadyState = My.Component.PreTest.GetDocument(Resources, iOfficeDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return ReadyState
      End If

      ReadyState = My.Component.PreTest.IsDocumentActive(Resources, iOfficeDocument)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return ReadyState
      End If

      ' Uses the user parameters saved in PreInit.
      ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, iOfficeDocument, pioUserParameters)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return ReadyState
      End If

      ' Upper bound 0 gives an array of exactly one name.
      Names = New String(0) {"e01"}
      ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, iOfficeDocument, Names)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return ReadyState
      End If

    Catch ExceptJalralorMedia As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
      Throw
    Catch Ex As Exception
      Dim JalralorMedia As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), Ex)
      JalralorMedia.ErrorNumber = enuExceptionNumber.AU3x4112_PreTest_Error
      Trace.TraceError(String.Concat("Error : ", JalralorMedia.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
      Throw JalralorMedia
    Finally
      iOfficeDocument = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
    Return MyBase.PreTest()

  End Function ' PreTest

  ' Test
  ''' <summary>Test() des unités assignées (vérification dynamique des résultats de l'apprenant)</summary>
  ''' <param name="result">Une structure Result renseignant le score de l'apprenant et un message de réponse associé au score</param>
  ''' <returns>Une structure ReadyState décrivant le résultat de l'initialisation du contrôle</returns>
  Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState


    Dim iOfficeDocument As WordApp.Document = Nothing
    Dim pProperty As System.Array = Nothing
    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
    ' A new Result is assigned before anything else, so the caller never sees a score from an
    ' earlier run.
    result = New AssignedUnit.Result

    ' This is read outside the Try. An exception here is not wrapped with the Test error number.
    ' It also relies on PreTest having found the learner's file active.
    iOfficeDocument = My.Component.ApplicationManager.Application.ActiveDocument

    Try

      '-----------------------------------------------------------------------

      pProperty = pioOfficeTheme(iOfficeDocument.DocumentTheme)

      'Verif du theme à l'aide des proprietés du theme du document
      'et du theme Opulent

      If pioOfficeTheme.isEqualArrayPropertiesTheme(tPropertyThemeInit, pProperty) Then
        'Si le theme du document n'a pas changé
        result.Score = 0
        ' The unchanged check runs first. A document left with its starting theme therefore
        ' scores 0 with response A, even if that theme would pass the Opulent check.
        result.Message = Resources.GetStringValue("Html_Response_A")
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

      Else
        '-----------------------------------------------------------------------

        'Si le theme du document a changé mais n'est pas le theme Opulent
        If pioOfficeTheme.isOpulentTheme(iOfficeDocument.DocumentTheme) = False Then
          result.Score = 0
          result.Message = Resources.GetStringValue("Html_Response_B")
          Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
          Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        End If
      End If

      ' Reached only when the theme changed and is Opulent. This is the only path that scores
      ' 100.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ExceptJalralorMedia As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw
    Catch Ex As Exception
      Dim JalralorMedia As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), Ex)
      JalralorMedia.ErrorNumber = enuExceptionNumber.AU3x4112_Test_Error
      Trace.TraceError(String.Concat("Error : ", JalralorMedia.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw JalralorMedia
    Finally
      iOfficeDocument = Nothing
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function ' Test


  ' TestComplete
  ''' <summary>TestComplete() des unités assignées (Rétablissement de l'application dans son état original)</summary>
  ''' <returns>Une structure ReadyState décrivant le résultat du contrôle</returns>
  Public Overrides Function TestComplete() As AssignedUnit.ReadyState

    Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
    Try

      Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
          ' On PartialOk only, files in the destination and template folders are closed. A
          ' failure here takes precedence over the PartialOk state.
          Dim FoldersReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
          If FoldersReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Return FoldersReadyState
          End If
        End If
        ' Any state other than Ok is returned as is, including PartialOk after a successful
        ' folder cleanup. The restore steps below are then skipped.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return ReadyState
      End If

      '----- Phase de finalisation du test
      '-----------------------------------------------------------------------

      'Restauration des paramètres du document
      My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

      'Fermeture Apprenant

      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      'Fermetures autres fichiers
      ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return ReadyState
      End If

      ' Application settings are restored only after the other files have closed successfully.
      My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

      ' Final cleanup of both the destination and template folders. Its state decides whether
      ' the base TestComplete runs.
      ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
      If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return ReadyState
      End If

    Catch ExceptJalralorMedia As WindowsApplicationException
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
      Throw
    Catch Ex As Exception
      Dim JalralorMedia As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), Ex)
      JalralorMedia.ErrorNumber = enuExceptionNumber.AU3x4112_TestComplete_Error
      Trace.TraceError(String.Concat("Error : ", JalralorMedia.ToString()))
      Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
      Throw JalralorMedia
    End Try
    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
    Return MyBase.TestComplete()

  End Function

#End Region


End Class
