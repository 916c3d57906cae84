' Runs one PowerPoint exercise through its lifecycle phases and grades whether the user attached
' the right sound file, correctly configured, to the one tagged shape. PreInit checks the
' environment, empties the template folder and saves the user's application settings into
' pioUserParameters. Init copies the exercise presentation and a sound file into the working
' folder, then opens the presentation. InitComplete tags shapes and saves, PreTest checks that the
' working presentation is still usable, and Test scores the tagged shape. TestComplete restores
' the saved settings and closes files. pioUserParameters links PreInit, Init and TestComplete, so
' PreInit must run first; each phase passes WindowsApplicationException through unchanged and
' wraps any other exception with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


''' -----------------------------------------------------------------------------
''' Project	 : Components
''' Class	 : Office.v2007.PowerPoint.AU2X4512
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Assigned unit "L'animation d'objet".
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class AU2x4512
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Application settings captured by PreInit; Init passes them to SaveParamPresentation and
    ''' FinalTasks, and TestComplete uses them to restore presentation and application settings. It
    ''' stays Nothing if PreInit returned early or failed.
    ''' </summary>
    Private pioUserParameters As UserParameters

#Region "Declaration des eénumerations"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each phase or helper throws when
    ''' it wraps an unexpected exception, so callers can tell which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4512_PreInit_Error = 2031910
        AU2x4512_Init_Error = 2031911
        AU2x4512_InitComplete_Error = 2031912
        AU2x4512_PreTest_Error = 2031913
        AU2x4512_Test_Error = 2031914
        AU2x4512_TestComplete_Error = 2031915
        AU2x4512_ObjectSound_Error = 2031916
        AU2x4512_IsValidSoundFile_Error = 2032107
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

#Region "Propriétés"
    ''' <summary>
    ''' Typed view of the inherited pioPaths field; the getter's CType throws InvalidCastException
    ''' if that field holds an object that is not a PowerPoint Paths instance.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region


#Region "Initialisation de l'Unité"

    ''' <summary>
    ''' Steps run in a fixed order and stop at the first non-Ok state; settings are saved only when
    ''' every check has passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState

            'InitPowerpoint s'il n'est pas installée, on retourne une erreur
            oState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here happens before the template folder is emptied, so a missing
            ' application leaves the folder untouched.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oState

            'Suppression de tous les fichiers du dossier Modeles
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Test si une boite de dialogue d'erreur est ouverte
            oState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' A non-Ok state here is returned after the template folder has already been emptied
            ' but before settings are saved, leaving pioUserParameters unset.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oState

            'Appelle les tâches communes à tous les preinit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde les paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException keep their own error number
            ' and stack trace because they are rethrown with a bare Throw; only other exceptions
            ' are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_PreInit_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ohException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok, so the base class has the final say on the
        ' ready state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the exercise files into the working folder, opens the copied presentation in
    ''' PowerPoint and applies the saved settings; PreInit must have filled pioUserParameters first.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPPTP As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the working folder; PreTest and IsValidSoundFile build their
            ' expected paths from the same expression, so every phase refers to the same copies.
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Copie du fichier Son
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))                                            'Definition des chemins et noms de fichiers source et destination
            ' Pair 1 is the presentation that is opened below; Test and IsValidSoundFile later
            ' compare against the destination name of pair 2.
            oFolderInfos.FileInfosList.Add(oFileInfos)                                      'Ajout au tableau

            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))                                            'Definition des chemins et noms de fichiers source et destination
            oFolderInfos.FileInfosList.Add(oFileInfos)                                      'Ajout au tableau

            ' Both files are copied in one call before anything is opened, so the presentation
            ' opened next is the fresh copy.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Rend la fenetre Powerpoint active
            My.Component.ApplicationManager.Application.Activate()

            ' Presentations.Open arguments are ReadOnly = false, Untitled = false and WithWindow =
            ' true: the copy opens editable under its own file name, and the window it opens in is
            ' the ActiveWindow that is maximised next.
            oPPTP = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Maximising happens only when Open returned a presentation.
            If Not oPPTP Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Appelle les tâches communes à tous les Init
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ' FinalTasks gets the same settings object that PreInit filled.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_Init_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ohException
        Finally
            ' Clears only the local references, even after an exception; the opened presentation
            ' stays open in PowerPoint.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
            oPPTP = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Prepares the opened presentation for the user. If no presentation is open, nothing is tagged
    ''' or saved, yet the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Common tasks run against ActivePresentation, which depends on Init having made
                ' the copied file the active one.
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                'Réglage de l'affichage de la fenêtre d'édition
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                'Taggage du point 2
                'Tagge la forme à l'aide du nom de l'objet à sélectionner et cela dans toutes les diapositives
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' The FileSave ribbon command writes the tags into the file on disk before the
                ' user starts working.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_InitComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ohException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region


#Region "Pre-test"

    ''' <summary>
    ''' Runs five checks on the working presentation and returns the first non-Ok state, tracing
    ''' before each early return. pptp2 starts as Nothing and goes to GetPresentation, and the later
    ''' checks receive the same variable.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim pptp2 As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            Dim oState As ReadyState

            oState = My.Component.PreTest.CommonTasks(Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            My.Component.ApplicationManager.Activate()

            ' The expected path is the working folder combined with the presentation's destination
            ' name, normalised with GetFullPath, which matches the path Init opened.
            oState = My.Component.PreTest.GetPresentation(Resources, pptp2, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsPresentationActive(Resources, pptp2)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.TagOk(Resources, pptp2)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.SlidesOk(Resources, pptp2, 7)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_PreTest_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ohException

        Finally
            ' Clears only the local reference; the presentation is not closed here.
            pptp2 = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the user's work. Each failed check sets Score to 0 with its own message key and still
    ''' returns an Ok ready state, so Ok means the test ran and the score shows whether the user
    ''' passed. Checks run in order, so the first failing one picks the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's Result is replaced with a new instance, so nothing from an earlier run
        ' remains.
        result = New Result     'Instanciation du résultat

        Dim pptpTest As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tag
        Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape
        Dim lngNumberTag As Integer

        'initialise l'objet Shape et le "compteur" lngNumberTag
        oShape = Nothing
        lngNumberTag = 0

        pptpTest = My.Component.ApplicationManager.Application.ActivePresentation
        Try


            ' Counts tagged shapes on slide 1 and sets oShape to the tagged shape found; the
            ' checks below read oShape only once the count is exactly 1. For example, a count of 0
            ' gives response A, a count of 2 gives response B, and a count of 1 continues with
            ' oShape.
            lngNumberTag = oTag.CountTagShape(pptpTest, 1, "", oShape)

            'Aucune shape n'est taggée
            If lngNumberTag = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Plus d'une Shape est taggée
            If lngNumberTag > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'oShape est un objet OLE
            If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject Or oShape.Type = Microsoft.Office.Core.MsoShapeType.msoOLEControlObject Or oShape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedOLEObject Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérification que l'objet taggé n'est pas un bouton d'action son
            If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape AndAlso oShape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonSound Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que l'objet taggé est bien compatible son
            If Not ObjectSound(oShape) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que le fichier son est le bon
            If oShape.Name <> Resources.GetStringValue("File_DestinationName_2") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la validité du fichier son
            If Not IsValidSoundFile(oShape) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification du l'activation du démarrage automatique
            If oShape.AnimationSettings.PlaySettings.PlayOnEntry = Microsoft.Office.Core.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_Test_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ohException

        Finally
            ' Clears the local references; the active presentation stays open.
            pptpTest = Nothing
            oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region


#Region "Post-test"

    ''' <summary>
    ''' Cleans up after the test. CommonTasks goes first; if it fails with state None, every file in
    ''' the working and template folders is closed before returning, and a failure of that close is
    ''' returned instead of the original state. Otherwise settings are restored and files closed in
    ''' a fixed order.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oState As ReadyState

            oState = My.Component.TestComplete.CommonTasks(Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'if the post-test failed, we need to close all the files.
                If oState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' Presentation settings saved during Init are restored while the working file is still
            ' open; it is closed on the next line.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture de la présentation si c'est la seule à être ouverte dans PowerPoint
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Restaure les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Appel aux taches communes à tous les post-test
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'si la présentation cashée est la seule présentation ouverte on quitte l'application
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_TestComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ohException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region


#Region "Fonctions Privées"
    ''' <summary>
    ''' Returns True only for a media shape whose media type is sound. For example, an autoshape
    ''' returns False in the first branch, a picture in the second and a video in the third.
    ''' Unexpected errors are wrapped with the ObjectSound error number.
    ''' </summary>
    Private Function ObjectSound(ByVal oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "ObjectSound")

        Try

            'Test si le type de la shape est celui attendu
            If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound", "False")
                Return False

            ElseIf oShape.Type <> Microsoft.Office.Core.MsoShapeType.msoMedia Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound", "False")
                Return False

                'Test si le média est un son
            ElseIf oShape.MediaType <> Microsoft.Office.Interop.PowerPoint.PpMediaType.ppMediaTypeSound Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ObjectSound")
            Throw
        Catch ex As Exception
            Dim otmpException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ObjectSound du point : " & Me.GetType.ToString, ex)
            otmpException.ErrorNumber = enuExceptionNumber.AU2x4512_ObjectSound_Error

            System.Diagnostics.Trace.TraceError("Error : " & otmpException.ToString)

            Throw otmpException
        End Try

    End Function

    ''' <summary>
    ''' Decides whether the shape's sound comes from the copy Init placed in the working folder. It
    ''' checks, in order, that the parent folder's name matches, accepts an exact path match at
    ''' once, and otherwise requires both files to exist, have equal last write times and share the
    ''' expected file name.
    ''' </summary>
    Private Function IsValidSoundFile(ByVal oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsValidSoundFile")

        Try
            Dim sFileName As String
            Dim sFileToCompareName As String

            ' SourceFullName is normalised with GetFullPath, but the expected path below is only
            ' combined, so the shortcut comparison further down matches only when the
            ' working-folder path is already in the same full form.
            sFileName = System.IO.Path.GetFullPath(oShape.SoundFormat.SourceFullName)
            sFileToCompareName = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))

            Dim pioFileInfo As New System.IO.FileInfo(sFileName)

            'Vérification que le fichier du média est situé dans le dossier "JalralorExercices"
            If pioFileInfo.Directory.Name <> Resources.GetStringValue("JalralorExercise_Folder") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile", "False")
                Return False
            End If

            'Dans le cas où l'on compare le fichier situé dans le dossier JalralorExercices avec ce même fichier
            'Les 2 fichiers étant identiques, l'assigned unit est faite, on retourne donc True
            If sFileName = sFileToCompareName Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile", "True")
                Return True
            End If

            'Vérfication que les 2 fichiers existent bien
            If Not System.IO.File.Exists(sFileName) Or Not System.IO.File.Exists(sFileToCompareName) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile", "False")
                Return False
            End If

            'Comparaison des dates de publication
            'Si les dates sont égales, on retourne true
            If System.IO.File.GetLastWriteTime(sFileName) <> System.IO.File.GetLastWriteTime(sFileToCompareName) Then
                Trace.TraceInformation("Retour : False")
                Return False
            End If

            'Comparaison des noms de fichiers
            pioFileInfo = New System.IO.FileInfo(sFileName)
            ' Compares only the file name, without its folder, with the expected destination name;
            ' the earlier checks have already covered the folder and write time.
            If pioFileInfo.Name <> Resources.GetStringValue("File_DestinationName_2") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile", "False")
                Return False
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile", "True")
                Return True
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile")
            Throw
        Catch ex As Exception
            Dim ohException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsValidSoundFile du point : " & Me.GetType.ToString, ex)
            ohException.ErrorNumber = enuExceptionNumber.AU2x4512_IsValidSoundFile_Error

            System.Diagnostics.Trace.TraceError("Error : " & ohException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsValidSoundFile")

            Throw ohException

        End Try

    End Function

#End Region

End Class
