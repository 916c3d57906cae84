Imports System
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit


''' <summary>
''' Classe d'assignation dédiée à un document Word
''' </summary>
Friend Class AU3x4204

  Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

  ''' <summary>
  ''' Filled by SaveParamApplication at the end of PreInit and read by Init, PreTest and
  ''' TestComplete. It stays Nothing if PreInit returns or throws before that call.
  ''' </summary>
  Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

  ''' <summary>
  ''' Each phase tags the exception it wraps with its own number, so a logged error shows which
  ''' phase failed.
  ''' </summary>
  Friend Enum enuExceptionNumber As Integer

    ' Numéros d'erreur permettant de générer les exceptions.
    ' Une zone de	10000 est attribuée à chacune des dll d'assignation.

    AU3x4204_PreInit_Error = 2021336
    AU3x4204_Init_Error = 2021338
    AU3x4204_InitComplete_Error = 2021340
    AU3x4204_PreTest_Error = 2021342
    AU3x4204_Test_Error = 2021343
    AU3x4204_TestComplete_Error = 2021344

  End Enum

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      ' A Static local in an instance property is created once per instance, so every call returns
      ' the same Guid. The value must not change, because it identifies this unit.
      Static Dim soGuid As New Guid("D3815E40-6DF3-41d3-8A1C-800FC22EB190")

      Return soGuid
    End Get
  End Property


  Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
    Get
      ' This narrows the base pioPaths to the Word Paths type. CType throws if the base field
      ' holds another Paths type.
      Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
    End Get
    Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
      Me.pioPaths = Value
    End Set
  End Property

  ''' <summary>
  ''' Fonction de pré-initialisation
  ''' </summary>
  ''' <returns>Retourne un readystate</returns>
  Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    '	indique l'entré dans la fonction
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

    ' The order matters. The template folder is emptied only after the install check passes, and
    ' before Init copies the template into it. Parameters are saved last, so a failure before that
    ' leaves nothing to restore.
    Try

      Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      ' --> Contrôle que son application est installée
      loReadyState = My.Component.PreInit.isApplicationInstalled(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      ' Si cette vérification s'est mal passé, on renvoie le ReadyState généré
      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        ' Every exit must call FinTrace once to match DebutTrace. Any new early return needs the
        ' same call.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Returning early skips MyBase.PreInit, so the base runs only when all steps succeed.
        Return loReadyState

      End If

      'on vide le dossier template pour éviter les conflits de nom mediapus
      FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(CType(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)))

      ' --> Realise les taches communes
      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      ' --> Sauvegarde les paramètres de l'application
      pioUserParameters = My.Component.PreInit.SaveParamApplication(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

    Catch we As WindowsApplicationException
      ' Already-wrapped exceptions are rethrown unchanged to keep their error number. Only other
      ' exceptions get wrapped with this phase's number.
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      Dim we As WindowsApplicationException
      we = New WindowsApplicationException( _
        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      we.ErrorNumber = enuExceptionNumber.AU3x4204_PreInit_Error
      Trace.TraceError("Error : " & we.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw we

    End Try

    '	indique la sortie de la fonction
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return (MyBase.PreInit())

  End Function

  ''' <summary>
  ''' Fonction d'initialisation
  ''' </summary>
  Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

    ' These are declared outside Try so that Finally can clear them.
    Dim locFolderInfoInst As FolderInfos = Nothing
    Dim locFileInfosInst As FileInfos = Nothing
    Dim locFolderFullTemplateInfoInst As FolderInfos = Nothing
    Dim loDoc As Microsoft.Office.Interop.Word.Document = Nothing

    Try


      'crée une instance du gestionnaire de fichier
      locFolderInfoInst = New FolderInfos
      'on spécifie le dossier source du fichier que l'on veut créer
      locFolderInfoInst.SourceFolder = Me.Paths.SourceFilePath
      'on spécifie le dossier cible , où l'on veut créer ou dupliquer le fichier
      locFolderInfoInst.DestinationFolder = Me.Paths(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      'on créer une instance comportant les informations du fichier à copier
      locFileInfosInst = New FileInfos( _
      DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), _
        DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1") _
        )

      'et on ajoute une nouvelle instance à la collection d'instances 
      locFolderInfoInst.FileInfosList.Add(locFileInfosInst)

      'copie le fichier Work de la source vers la destination
      FileSystem.FileCopy(locFolderInfoInst)


      'création de l'instance comportant les informations du dossier du template mediaplus à copier
      locFolderFullTemplateInfoInst = New FolderInfos
      ' This uses the same source folder as the work file, but the destination is the template
      ' folder that PreInit emptied.
      locFolderFullTemplateInfoInst.SourceFolder = Me.Paths.SourceFilePath
      locFolderFullTemplateInfoInst.DestinationFolder = Me.Paths.FullTemplatePath(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      'copie le dossier du template mediaplus de la source vers la destination
      FileSystem.FileCopy(locFolderFullTemplateInfoInst)

      ' This path must stay identical to the one PreTest passes to GetDocument (FullInstallPath
      ' plus File_DestinationName_1). Otherwise the learner's document will not be found.
      loDoc = ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(locFolderInfoInst.DestinationFolder, DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
      loDoc.Activate()
      If loDoc IsNot Nothing Then
        ' This maximizes the window made active just above.
        ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
      End If

      ' --> Initialise les paramètres utilisateurs du document appelant
      My.Component.Init.SaveParamDocument(pioUserParameters)

      ' --> Realise les taches d'initialisation
      My.Component.Init.FinalTasks(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), Me.Paths)

    Catch we As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim we As WindowsApplicationException
      we = New WindowsApplicationException( _
        "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      we.ErrorNumber = enuExceptionNumber.AU3x4204_Init_Error
      Trace.TraceError("Error : " & we.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw we

    Finally
      'on nettoie les variables locales
      locFolderInfoInst = Nothing
      locFileInfosInst = Nothing
      locFolderFullTemplateInfoInst = Nothing
      ' This only drops the reference. The document stays open in Word for the learner to work in.
      loDoc = Nothing


    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    ' MyBase.Init is reached only when every step above succeeded.
    Return MyBase.Init()
  End Function

  ''' <summary>
  ''' Fonction de fin d'initialisation
  ''' </summary>
  Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

    Try
      ' Permet de sauvegarder le document pour que les formules soient prises en compte.		
      If ApplicationManager.Application.Documents.Count > 0 Then
        ' The Count check guards ActiveDocument, which Word refuses when no document is open. This
        ' saves whichever document is active, not necessarily the work file.
        ApplicationManager.Application.ActiveDocument.Save()
      End If

    Catch we As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim we As WindowsApplicationException
      we = New WindowsApplicationException( _
        "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      we.ErrorNumber = enuExceptionNumber.AU3x4204_InitComplete_Error
      Trace.TraceError("Error : " & we.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw we

    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()

  End Function

  ''' <summary>
  ''' Fonction de pré-test
  ''' </summary>
  Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    ' loDoc is Nothing until the GetDocument call. The checks after it use it, so they must stay
    ' after that call.
    Dim loDoc As Microsoft.Office.Interop.Word.Document = Nothing

    Try
      Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      ' --> Realise les taches communes
      loReadyState = My.Component.PreTest.CommonTasks(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      ' Si cette vérification c'est mal passé, on renvoie le ReadyState généré
      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return loReadyState

      End If

      ' --> Donne le focus sur l'applicationManager
      My.Component.ApplicationManager.Activate()

      ' --> Recupère le document portant le clientCode
      loReadyState = My.Component.PreTest.GetDocument(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), loDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return loReadyState

      End If

      ' --> Vérifie que le document ouvert est le bon
      loReadyState = My.Component.PreTest.IsDocumentActive(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), loDoc)

      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return loReadyState

      End If

      ' -->Vérifies que les pragraphes sont numéroter
      loReadyState = My.Component.PreTest.IsNumberparagraphOK(CType(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), loDoc, pioUserParameters)

      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return loReadyState

      End If

      ' --> Vérification que le bookmark existe
      Dim symbookmark() As String = {"e01", "s01"}
      ' The learner must place bookmarks with exactly these names.
      loReadyState = My.Component.PreTest.IsBookmarkOK(CType(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), loDoc, symbookmark)

      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return loReadyState
      End If

    Catch we As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim we As WindowsApplicationException
      we = New WindowsApplicationException( _
        "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      we.ErrorNumber = enuExceptionNumber.AU3x4204_PreTest_Error
      Trace.TraceError("Error : " & we.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw we

    Finally
      ' This releases the reference only and does not close the document.
      loDoc = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    ' The base PreTest runs only when every check passed.
    Return MyBase.PreTest

  End Function

  ''' <summary>
  ''' Fonction de test complete
  ''' </summary>
  Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

    Try
      Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      ' --> Appelle les taches communes
      loReadyState = My.Component.TestComplete.CommonTasks(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      ' Si cette vérification c'est mal passé, on renvoie le ReadyState généré
      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        ' Only ReadyStateFalse triggers the attempt to close the files. Other non-true states are
        ' returned without closing anything.
        If loReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
          'ici pas la peine de faire un throw 
          'on essaie de fermer tous les fichiers mediaplus ouvert avant de sortir en erreur de l'assigned
          Dim loReadyStateFalse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Me.Paths(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), String), CType(Me.Paths.FullTemplatePath(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), String), DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
          ' If closing fails, its ReadyState replaces the original one.
          If loReadyStateFalse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return loReadyStateFalse
          End If
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The original state is returned when closing succeeded or was not attempted.
        Return loReadyState

      End If

      ' --> Restaure les paramètres du document appelant
      My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

      ' --> Ferme le fichier de travail
      My.Component.TestComplete.CloseWorkingFile(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), 1)

      ' --> Ferme les fichiers annexes
      loReadyState = My.Component.TestComplete.CloseOtherFiles(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      ' Si cette vérification c'est mal passé, on renvoie le ReadyState généré
      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        ' A failure here returns before the application parameters are restored and before the
        ' folders are closed.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return loReadyState

      End If

      ' --> Restaure les paramètres de l'application
      My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

      ' --> Ferme tous les fichiers mediaplus pour pouvoir les écraser 
      loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Me.Paths(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), String), CType(Me.Paths.FullTemplatePath(DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), String), DirectCast(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

      ' Si cette vérification c'est mal passé, on renvoie le ReadyState généré
      If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return loReadyState

      End If

    Catch we As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As System.Exception
      Dim we As WindowsApplicationException
      we = New WindowsApplicationException( _
        "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      we.ErrorNumber = enuExceptionNumber.AU3x4204_TestComplete_Error
      Trace.TraceError("Error : " & we.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw we

    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

    ' The base TestComplete runs only when restoring and closing all succeeded.
    Return MyBase.TestComplete

  End Function

End Class
