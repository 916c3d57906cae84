#Region "Imports"

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO

#End Region

''' <summary>
''' Définit la classe de gestion des unités affectées 2.x.410#.
''' </summary>
Friend Class AU2x4102 : INHERITS Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Fields "

  ' Classe de stockage des propriétés du produit
  Private pioUserParameters As Tools.UserParameters
  ' premier tag saisi
  Private iStartTag As Integer
  ' liste des noms complets des presentations avant activités
  Private oListPresentation As New List(Of String)

#End Region

#Region " Enumeration"

  ' Enumération pour gérer les numéros d'erreurs
  Friend Enum enuExceptionNumber
    ''' <summary>
    ''' There is one number per phase, used only when a non-WindowsApplicationException is
    ''' wrapped.
    ''' </summary>
    AU2x4102_PreInit_Error = 2031322
    AU2x4102_Init_Error = 2031323
    AU2x4102_InitComplete_Error = 2031324
    AU2x4102_PreTest_Error = 2031325
    AU2x4102_Test_Error = 2031326
    AU2x4102_TestComplete_Error = 2031327
  End Enum

#End Region

#Region " Properties"

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
  End Property

  Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
    Get
      ' Shadows hides the base Paths with the PowerPoint type. CType throws InvalidCastException
      ' if pioPaths holds another type.
      Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
    End Get
    Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
      pioPaths = value
    End Set
  End Property

#End Region

#Region " Methodes"

  ''' <summary>
  ''' Pre-initialise l'unité
  ''' </summary>
  Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

    Try

      ' Effectuons les taches communes
      Dim result As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
      ' Si ce n'est pas la valeur par defaut
      If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' This returns before the template folder is emptied and before settings are saved, so
        ' pioUserParameters stays Nothing on this path.
        Return result
      End If

      ' Vidons le répertoire Template
      Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

      ' Vérifie que dialog box n'est pas visible
      result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
      ' Si ce n'est pas la valeur par defaut
      If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The application settings are saved last, after every check has reported Ok.
        Return result
      End If

      ' CommonTasks 
      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

      ' Sauvegarde des paramètres de l'application
      pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      ' A WindowsApplicationException is rethrown unchanged and keeps its own ErrorNumber.
      Throw
    Catch ex As Exception
      ' Any other exception is wrapped with this phase's number, so the error number shows which
      ' phase failed.
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
      e.ErrorNumber = enuExceptionNumber.AU2x4102_PreInit_Error
      Trace.TraceError("Error : " + e.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw e
    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

    ' The base PreInit runs only when every check above reported Ok.
    Return MyBase.PreInit()

  End Function

  ''' <summary>
  ''' Initialise l'unité
  ''' </summary>
  Public Overrides Function Init() As Base.AssignedUnit.ReadyState

    ' Description des paramètres de copies
    Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
    Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
    Dim sDefaultFolder As Client.Plugin.Base.Component.FolderInfos
    Dim oNewPres As Presentation = Nothing

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

    Try

      oFolderInfos = New Client.Plugin.Base.Component.FolderInfos

      oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
      ' Destination is the working folder, the folder Test combines with the expected name.
      oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

      ' The copy is saved under File_DestinationName_1, the same key Test uses for the expected
      ' name and path.
      oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                              Me.Resources.GetStringValue("File_DestinationName_1"))
      oFolderInfos.FileInfosList.Add(oFileInfos)

      ' Copie le fichier dans le dossier de travail
      Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

      ' En appel à une fonction pour ajouter les noms des présentations ouvertes dans la listes
      For Each oPowerPoint As Presentation In My.Component.ApplicationManager.Application.Presentations
        ' This records the full names of the presentations open before the exercise creates its
        ' own. TestComplete hands this list to CloseNewFilesCreated, so it must be filled before
        ' Presentations.Add.
        oListPresentation.Add(oPowerPoint.FullName)
      Next

      My.Component.ApplicationManager.Application.Activate()

      ' Création d'une nouvelle présentation 
      oNewPres = My.Component.ApplicationManager.Application.Presentations.Add(MsoTriState.msoTrue)

      If Not oNewPres Is Nothing Then
        ' Presentations.Add with msoTrue opens the presentation in a window, so ActiveWindow
        ' here is the new presentation's window.
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
      End If

      ' Sauvegarde des paramètres de la présentation
      My.Component.Init.SaveParamPresentation(pioUserParameters)

      ' Taches communes
      My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
      e.ErrorNumber = enuExceptionNumber.AU2x4102_Init_Error
      Trace.TraceError("Error : " + e.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw e
    Finally
      ' Clears the local references on every exit, including the rethrow paths.
      oFolderInfos = Nothing
      oFileInfos = Nothing
      sDefaultFolder = Nothing
      oNewPres = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

    Return MyBase.Init()

  End Function

  ''' <summary>
  ''' Initialisation complète
  ''' </summary>
  Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

    ' Declaration variables
    Dim oMastLayout As CustomLayout

    Dim oPres As Presentation = Nothing

    TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

    Try

      ' La présentation d'exercice doit être ouverte
      If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

        ' This step is skipped when no presentation is open, and iStartTag keeps its previous
        ' value.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        ' Ajoutons une diapo contenant la zone de texte défini par l'utilisateur
        oMastLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(PpSlideLayout.ppLayoutTitle)
        ' The slide is inserted at position 1, so existing slides move down one. CommonTasks
        ' then runs after this slide exists.
        My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, oMastLayout)

        ' Deroulement des tâches communes 
        iStartTag = My.Component.InitComplete.CommonTasks(oPres)

      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
      e.ErrorNumber = enuExceptionNumber.AU2x4102_InitComplete_Error
      Trace.TraceError("Error : " + e.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw e
    Finally
      oPres = Nothing
      oMastLayout = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

    Return MyBase.InitComplete()

  End Function

  ''' <summary>
  ''' Fonction de pre-test
  ''' </summary>
  Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

    Dim oPres As Presentation = Nothing

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

    Try

      ' Taches communes 
      Dim result As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
      ' Si ce n'est pas la valeur par defaut
      If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return result
      End If

      My.Component.ApplicationManager.Activate()

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
      e.ErrorNumber = enuExceptionNumber.AU2x4102_PreTest_Error
      Trace.TraceError("Error : " + e.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw e
    Finally
      oPres = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

    Return MyBase.PreTest()

  End Function

  ''' <summary>
  ''' Fonction de test
  ''' </summary>
  Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

    ' declaration variables
    Dim oTag As New Tag
    Dim bFound As Boolean = False
    Dim bFoundPath As Boolean = False
    Dim bisActive As Boolean = False

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

    ' result is replaced before the Try, so when an exception is thrown the caller's result
    ' holds a fresh Result, not the previous one.
    result = New Interfaces.AssignedUnit.Result

    Try

      ' Si aucune presentation n'est ouvert 
      If Not My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
        ' Missing presentations count as a wrong answer with score 0, not as an error. The phase
        ' still returns Ok.
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Boucle travail des présentations ouvertes
      For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count

        ' si le nom est egale a celui attendu 
        If (My.Component.ApplicationManager.Application.Presentations(i).Name & ".pptx").ToLower = Me.Resources.GetStringValue("File_DestinationName_1").ToLower Or _
        My.Component.ApplicationManager.Application.Presentations(i).Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_1").ToLower Then
          ' The expected name is matched case-insensitively, either as is or with ".pptx"
          ' appended. So a Name of "Report" matches an expected "report.pptx" as well as a Name
          ' of "Report.pptx".
          bFound = True
        End If

        ' si le nom avec fullpath 
        If My.Component.ApplicationManager.Application.Presentations(i).FullName.ToLower = Path.GetFullPath _
          (Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))).ToLower Then
          ' The full name must equal the working folder combined with the expected file name,
          ' after Path.GetFullPath normalisation and lowercasing, so the same name in another
          ' folder does not count.
          bFoundPath = True
          ' verification si c'est la presentation active 
          If My.Component.ApplicationManager.Application.Presentations(i) Is My.Component.ApplicationManager.Application.ActivePresentation Then
            ' The active check runs only inside the path match, so bisActive can be True only
            ' when bFoundPath is True.
            bisActive = True
          End If
        End If
      Next

      ' Si le fichier n'existe pas 
      If Not bFound Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Si le fichier n'est pas au bon emplacement 
      If Not bFoundPath Then
        ' The checks run from broadest to narrowest: name, then folder, then active, then slide
        ' count. Each failure returns its own message, so the order decides which message the
        ' learner sees.
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_D")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' si ce n'est pas le fichier utilisé pour le travail 
      If Not bisActive Then
        ' Reached only when the file sits in the right folder but another presentation is
        ' active.
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_C")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Teste si le nombre de diapo est correct
      If Not ((iStartTag = oTag.TagPresentationSlides(My.Component.ApplicationManager.Application.ActivePresentation)) Or _
              (My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count = Me.Resources.GetStringValue("Var_SlideCount"))) Then
        ' The slide count passes if either the tag count equals iStartTag or Slides.Count equals
        ' Var_SlideCount. iStartTag stays 0 when InitComplete found no open presentation.
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_E")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Note Ok
      result.Score = 100
      ' The score of 100 is reached only after all four checks pass.
      result.Message = MyBase.Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
      e.ErrorNumber = enuExceptionNumber.AU2x4102_Test_Error
      Trace.TraceError("Error : " + e.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw e
    Finally
      ' Releases the tag helper on every exit, including the early returns.
      oTag = Nothing
    End Try

    ' This trace marks the success path; every failure path has already returned with its
    ' response key.
    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function

  ''' <summary>
  ''' Fonction de post test
  ''' </summary>
  Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

    Try

      'Taches communes
      Dim result As Base.AssignedUnit.ReadyState
      result = My.Component.TestComplete.CommonTasks(Me.Resources)

      ' Pas OK Alors
      If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        ' Si None 
        If result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

          ' Supprimons tous les fichiers présents dans les dossiers _Mediaplus.
          Dim resultComplement As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
          ' Si ce n'est pas la valeur par defaut
          If resultComplement.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            ' The cleanup result replaces the state only when the cleanup itself is not Ok.
            Return resultComplement
          End If

        End If

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Any non-Ok result ends here, None included, so neither presentation nor
        ' application settings are restored on this path.
        Return result

      End If

      ' Restoration des registres utilisateurs 
      My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

      ' fermeture des presentations creer par l'utilisateur 
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

      ' supression des fichiers supplementaires
      My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

      ' Fermeture des autres présentations
      result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      ' Pas OK Alors
      If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Returning here leaves application settings unrestored and the working folders
        ' uncleaned, since those steps come later.
        Return result
      End If

      ' Restoration des registres utilisateurs 
      My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

      ' Supprimons tous les fichiers présents dans les dossiers _Mediaplus.
      Dim resultComplement2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
      ' Pas OK Alors
      If resultComplement2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The settings have already been restored at this point; only the folder cleanup and the
        ' final quit are skipped.
        Return resultComplement2
      End If

      ' Ferme l'application si elle est masquée (la présentation aussi)
      My.Component.TestComplete.QuitAppForHiddenPresentation()

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw
    Catch ex As Exception
      Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
      e.ErrorNumber = enuExceptionNumber.AU2x4102_TestComplete_Error
      Trace.TraceError("Error : " + e.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw e
    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

    ' The base TestComplete runs only after every cleanup step reported Ok.
    Return MyBase.TestComplete()

  End Function

#End Region


End Class
