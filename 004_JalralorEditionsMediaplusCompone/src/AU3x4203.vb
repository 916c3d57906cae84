Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Partial Class AU3x4203

    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    'Déclaration des variables

    ''' <summary>
    ''' Dictionnaire des paramètres utilisateur Application
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Retourne le Guid de l’unité d’affectation.
    ''' </summary>
    ''' <value>Guid de l’unité d’affectation.</value>
    ''' <returns>Le Guid de l’unité d’affectation.</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths with the Word component type. Code that reaches Paths
    ''' through a base-class reference gets the base member, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Traitements à effectuer avant l’initialisation.
    ''' </summary>
    ''' <returns>Rend comme résultat un ReadyState avec Ready = Faux pour indiquer que l’application cible n’est pas encoure prête.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Vérifie si l'application est installée
            Dim Temp_ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' There is no Finally for the trace, so each exit path closes the trace opened
                ' by DebutTrace itself. A new early return needs the same call.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Temp_ReadyState
            End If

            'Vide le dossier jalralor
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Lancement des actions communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Récupère les paramètres utilisateurs de l'appli
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ExcWindows As WindowsApplicationException

            ' A WindowsApplicationException is rethrown as is, keeping its stack and error
            ' number. This clause must stay before the general one, or the exception would be
            ' wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Exc As Exception

            ' Any other failure is wrapped so the caller gets an error number for this class
            ' and phase, with the original kept as the inner exception.
            Dim newExc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, Exc)

            newExc.ErrorNumber = enuExceptionNumber.AU3x4203_PreInit_Error
            Trace.TraceError("Error : " & newExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when the application is installed.
        ' pioUserParameters, saved here, is later read by Init, PreTest and TestComplete.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Traitements à effectuer pendant l’initialisation.
    ''' </summary>
    ''' <returns>Rend comme résultat un ReadyState avec Ready = Faux pour indiquer que l’application cible n’est pas encoure prête.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FileInfo As FileInfos
        Dim foldInfo As FolderInfos ' pour stocker les informations sur les dossiers source et destination du répertoire jalralor.
        Dim foldInfo2 As FolderInfos ' pour stocker les informations sur les dossiers source et destination du répertoire template.

        Try

            'Copie le dossier jalralor et son contenu
            foldInfo = New FolderInfos
            foldInfo.SourceFolder = Paths.SourceFilePath
            ' The working document is opened from this destination in Init and looked up again
            ' in PreTest through Paths(Resources), so both must name the same folder.
            foldInfo.DestinationFolder = Paths(Resources)

            ' Only one file is listed for the jalralor folder. Its destination name is reused
            ' to open and to find the working document.
            FileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldInfo.FileInfosList.Add(FileInfo)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldInfo)

            'Copie le dossier template et son contenu
            foldInfo2 = New FolderInfos
            ' No file is listed for this copy. The template folder was emptied in PreInit
            ' before it is filled here.
            foldInfo2.SourceFolder = Paths.SourceFilePath
            foldInfo2.DestinationFolder = Paths.FullTemplatePath(Resources)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldInfo2)

            'Open document
            doc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(foldInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            doc.Activate()

            ' Redimensionnement de la fenetre si besoin
            If Not doc Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateNormal

            'Enregistre les parametres utilisateur spécifiques du document 
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Taches finales
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ExcWindows As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Exc As Exception

            Dim NewExc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, Exc)

            NewExc.ErrorNumber = enuExceptionNumber.AU3x4203_Init_Error
            Trace.TraceError("Error : " & NewExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewExc

        Finally

            ' Only the references are dropped. The document stays open in Word for
            ' InitComplete and PreTest.
            foldInfo = Nothing
            FileInfo = Nothing
            foldInfo2 = Nothing
            doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Traitements à effectuer après l’initialisation.
    ''' </summary>
    ''' <returns>Rend comme résultat un ReadyState avec Ready = Faux pour indiquer que l’application cible n’est pas encoure prête.</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Enregistre le document sous
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' ActiveDocument raises an error when no document is open, hence the count
                ' check. The active document is expected to be the one activated in Init.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch ExcWindows As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Exc As Exception

            Dim NewExc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, Exc)

            NewExc.ErrorNumber = enuExceptionNumber.AU3x4203_InitComplete_Error
            Trace.TraceError("Error : " & NewExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Traitements à effectuer avant le test.
    ''' </summary>
    ''' <returns>Rend comme résultat un ReadyState avec Ready = Faux pour indiquer que l’application cible n’est pas encoure prête.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Execute les actions communes
            Dim Temp_ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first non-Ready state, so later checks never run on a
            ' document that failed an earlier one. GetDocument must come before any check that
            ' uses doc.
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Temp_ReadyState
            End If

            'Met en focus l'application Word
            My.Component.ApplicationManager.Activate()

            'Récupère le document de travail
            Temp_ReadyState = My.Component.PreTest.GetDocument(Resources, doc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Temp_ReadyState
            End If

            'Vérifie si le document de travail est actif
            Temp_ReadyState = My.Component.PreTest.IsDocumentActive(Resources, doc)
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Temp_ReadyState
            End If

            'Vérifie si les numéros des paragraphes dans le document sont OK
            Temp_ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, doc, pioUserParameters)
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Temp_ReadyState
            End If

            'Vérifie si les favoris pour l'OLE sont OK
            Dim oleNames() As String = New String(1) {"e01", "s01"}
            ' The array is declared with upper bound 1, so it holds exactly the two bookmark
            ' names e01 and s01.
            Temp_ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, doc, oleNames)
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Temp_ReadyState
            End If

            'Vérifie si les numéros des paragraphes dans le sous-document sont OK
            Temp_ReadyState = IsNumberparagraphOKInS01(Resources, doc, pioUserParameters)
            ' The sub-document numbering check runs only after the bookmarks, s01 included,
            ' have passed.
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Temp_ReadyState
            End If

        Catch excwindows As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exc As Exception

            Dim NewExc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString, exc)

            NewExc.ErrorNumber = enuExceptionNumber.AU3x4203_PreTest_Error
            Trace.TraceError("Error : " & NewExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewExc

        Finally

            ' This clears the local reference only; the document stays open for the test.
            doc = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()


    End Function

    ''' <summary>
    ''' Document parameters are restored while the working file is still open. Application
    ''' parameters are restored only after the other files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Exécute les actions communes
            Dim Temp_ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only a NotReady result closes the files in the jalralor folders before
                ' returning; if that close fails, its state is returned instead. Other
                ' non-Ready states return with the files and user settings left as they are.
                If Temp_ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme les instances des fichiers dans les répertoires jalralor
                    Dim Close_ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Close_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Close_ReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Temp_ReadyState

            End If

            'Restaure les paramètres utilisateur du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Ferme le document de Travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres documents
            Temp_ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Temp_ReadyState
            End If

            'Restaure les paramètres utilisateur de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme toutes les instances des fichiers dans les répertoires jalralor
            Temp_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Temp_ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Temp_ReadyState
            End If

        Catch ExcWindows As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Exc As Exception

            Dim NewExc As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString, Exc)

            NewExc.ErrorNumber = enuExceptionNumber.AU3x4203_TestComplete_Error
            Trace.TraceError("Error : " & NewExc.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewExc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only three members have explicit values; the others count up by one from the member
        ''' above. So Init is 2021321, InitComplete 2021322, PreTest 2021323 and Test 2021324.
        ''' Inserting a member before Test would shift those codes.
        ''' </summary>
        AU3x4203_PreInit_Error = 2021320
        AU3x4203_Init_Error
        AU3x4203_InitComplete_Error
        AU3x4203_PreTest_Error
        AU3x4203_Test_Error
        ''' <summary>
        ''' This value is set explicitly, so it does not follow from Test above it, and 2021325
        ''' is not used by this enum.
        ''' </summary>
        AU3x4203_TestComplete_Error = 2021326
        ''' <summary>
        ''' This value is also explicit, so adding members above it leaves it unchanged.
        ''' </summary>
        AU3x4203_IsNumberparagraphOKInS01_Error = 2021330
    End Enum

End Class
