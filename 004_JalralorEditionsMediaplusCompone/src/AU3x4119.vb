Imports System.Reflection

Imports System.Xml.XPath

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.ModuleTraining

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces


Friend Class AU3x4119
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Gestion des exceptions "
    ' 
    '       ccc = Composant Client = 000
    '       AAA = Assigned unit    = 201, 202, etc.
    '       E   = Exception        = 1
    '       XX  = sous-module      = 00                                                    

    '
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each lifecycle phase has its own number, from 2021300 for PreInit to 2021305 for
        ''' TestComplete. Each number is set only in that phase's generic catch, so the number
        ''' alone tells which phase failed.
        ''' </summary>
        AU3x4119_PreInit_Error = 2021300
        AU3x4119_Init_Error = 2021301
        AU3x4119_InitComplete_Error = 2021302
        AU3x4119_PreTest_Error = 2021303
        AU3x4119_Test_Error = 2021304
        AU3x4119_TestComplete_Error = 2021305
    End Enum

#End Region

    Private pioUserParameters As Tools.UserParameters

#Region " Déclaration des champs issus du fichier ini spécifique à l'unité assignée "
    ' Module AU3x4119
    Public Overrides ReadOnly Property Guid() As System.Guid
#Disable Warning BC40001 ' Type ou un membre référencé n'est pas conforme CLS.
        Get
        End Get
#Enable Warning BC40001 ' Type ou un membre référencé n'est pas conforme CLS.
    End Property

    ''' <summary>
    ''' Chemin d'accès aux répertoires nécessaires au composant
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Paths shadows the base member but uses the same base field pioPaths. DirectCast
            ' throws InvalidCastException if that field holds any other type.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region


#Region " Méthodes "

#Region " Transition de la pré-configuration à l'initialisation "

    ''' <summary>
    ''' Cette méthode est exécutée lors de la transition de la pré-configuration à l'initialisation.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            '   Vérifie si l'application nécessaire au composant est installée sur le poste de travail
            Dim oRet As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Nothing else runs unless the required application is reported installed. The
            ' temp folder is not emptied, Word processes are not stopped and user settings are
            ' not saved.
            If Not oRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oRet
            End If

            ' Vide le dossier temporaire
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Lance la procédure de pré - initialisation avec les paramètres sources suivants :
            '   . Arrêt des processus Word 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' These saved settings are the baseline for the whole unit. SaveParamDocument in
            ' Init, IsNumberparagraphOK in PreTest and both Restore calls in TestComplete read
            ' this field. It is set only here. If PreInit returns early at the installation
            ' check, the field stays Nothing for every later phase.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU3x4119_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw appEx

        End Try
        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Transition de l'intialisation à la pré-visualisation "

    ''' <summary>
    ''' Cette méthode est exécutée lors de la transition de l'Initialisation à la pré-visualisation.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oSrcFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oSrcFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Dim oDestFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            ' Copie le fichier de réponse du dossier source vers dossier de sauvegarde
            oSrcFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oSrcFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oSrcFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The file is copied under a new name, from File_SourceName_1 to
            ' File_DestinationName_1. Document.Open below and GetDocument in PreTest both
            ' build their path from File_DestinationName_1 in this destination folder. All
            ' three must stay in sync.
            oSrcFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oSrcFolderInfos.FileInfosList.Add(oSrcFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSrcFolderInfos)

            ' Copie le fichier à charger dans le dossier temporaire
            oDestFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' No FileInfos entry is added here, unlike the first copy. What gets copied
            ' therefore depends on FileCopy's handling of an empty list.
            oDestFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oDestFolderInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oDestFolderInfos)

            ' Ouvre le fichier dans l'application et le place au premier plan
            ' Puis agrandit la fenetre
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(oSrcFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()
            If oDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Ecriture de notre propre fichier de paramètres pour le fichier actif
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            ' Toutes tâches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU3x4119_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw appEx

        Finally

            ' These assignments only drop the local references. The document opened above
            ' stays open in Word for the later phases.
            oSrcFolderInfos = Nothing
            oSrcFileInfos = Nothing

            oDestFolderInfos = Nothing

            oDocument = Nothing

        End Try
        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function

#End Region

#Region " Exécuter une ou plusieurs tâches à la fin de la phase d'initialisation avant que le composant client ne soit part "

    ''' <summary>
    ''' Exécuter une ou plusieurs tâches à la fin de la phase d'initialisation avant que le composant client ne soit part effectuer la phase de pré - test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            ' Enregistre le document
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU3x4119_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw appEx
        End Try
        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Pré - initialisation avant que le document apprenant initialisé ne soit soumis à test"

    ''' <summary>
    ''' Cette méthode est exécutée avant que le document apprenant initialisé ne soit soumis à test.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim sBookmarkArray() As String
        Dim oRet As ReadyState
        DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            '   Lance la procédure de pré-test

            oRet = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not oRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oRet
            End If

            ' Vérifie si l'application est en avant - plan
            My.Component.ApplicationManager.Activate()

            ' Récupère le document actif
            oRet = My.Component.PreTest.GetDocument(Me.Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not oRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oRet
            End If

            ' Vérifie si le document est actif dans l'application
            oRet = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If Not oRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oRet
            End If

            ' Vérifie si le document Word contient des numéros de paragraphes autre que calculé
            oRet = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oDocument, Me.pioUserParameters)
            If Not oRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oRet
            End If

            ' Vérifie la présence des signets obligatoires
            sBookmarkArray = New String(0) {"e01"}
            oRet = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, sBookmarkArray)
            If Not oRet.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oRet
            End If

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU3x4119_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw appEx

        Finally
            oDocument = Nothing
        End Try
        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Evaluer la réponse de l'apprenant sur son document et mesurer sa compétence"

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' The learner's document is not inspected. The score depends only on whether Word's
        ' PrintPreview is on.
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' On teste si l'application est en mode prévisualisation
            If Not My.Component.ApplicationManager.Application.PrintPreview Then

                ' L'application n'est pas en mode prévisualisation, on retourne le message comme quoi il faut y aller
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' L'application est en mode prévisualisation, ON RETOURNE UN SCORE de 100
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU3x4119_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw appEx
        Finally
            oDocument = Nothing
        End Try
        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Executer une ou plusieurs tâches à la fin de la phase de test avant que le composant client ne soit part "

    ''' <summary>
    ''' Cette méthode est exécutée à la fin de la phase du testcomplet avant que le composant ne soit replié.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            ' Lance la procédure de test complémentaire
            Dim oResponse As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A None state from CommonTasks closes every file in the working and template
            ' folders before that None is returned. If the close fails, the close response is
            ' returned instead. Any other state that is not True returns at once with no
            ' cleanup, and settings are not restored.
            If Not oResponse.ReadyState = ReadyState.EnuReadyState.Ok Then
                If oResponse.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseResponse As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not oCloseResponse.ReadyState = ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                        Return oCloseResponse
                    End If
                End If

                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oResponse
            End If

            ' Restaure les paramètres d'options de Word pour le fichier 1 
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' Ferme le document actif sans enregistrer
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme les fichiers autres que le fichier traité lors de test
            oResponse = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not oResponse.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oResponse
            End If

            ' Restaure les paramètres d'options de Word 
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Ferme les documents JALRALOR et les documents temporaires
            oResponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If Not oResponse.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return oResponse
            End If

        Catch ex As Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU3x4119_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw appEx

        End Try
        FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' The base result is reached only when every cleanup step has reported True.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
