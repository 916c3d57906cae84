' Runs one PowerPoint exercise in five phases: PreInit checks that the application is installed,
' empties the template folder and saves the user's settings; Init copies and opens two files, tags
' the second one and closes it; InitComplete prepares the view; PreTest checks that file 1 is
' open, active and tagged; Test grades the result; TestComplete restores the settings and closes
' everything. The phases must run in that order because pioUserParameters is filled by PreInit and
' then read by Init and TestComplete. In every phase a WindowsApplicationException is rethrown
' unchanged. Any other exception is wrapped in one that carries that phase's number from
' enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports PoApplication = Microsoft.Office.Interop.PowerPoint.Application
Imports PoPresentation = Microsoft.Office.Interop.PowerPoint.Presentation
Imports PpViewType = Microsoft.Office.Interop.PowerPoint.PpViewType
Imports MsoTriState = Microsoft.Office.Core.MsoTriState
Imports PoWindowType = Microsoft.Office.Interop.PowerPoint.PpWindowType
Imports PoWindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState
Imports PoArrangeStyle = Microsoft.Office.Interop.PowerPoint.PpArrangeStyle

''' <summary>
''' Classe utilisée pour gérer l'unité affectée 
''' </summary>
''' <remarks></remarks>
Friend Class AU2x4511
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enum "
    ''' <summary>
    ''' Numbers run upward by one from 2032055, so PreInit_Error is 2032055, Init_Error is 2032056,
    ''' and so on up to TestComplete_Error at 2032060. Each number marks the phase that wrapped the
    ''' exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4511_PreInit_Error = 2032055
        AU2x4511_Init_Error
        AU2x4511_InitComplete_Error
        AU2x4511_PreTest_Error
        AU2x4511_Test_Error
        AU2x4511_TestComplete_Error
    End Enum
#End Region

#Region " Déclaration de share "
    ''' <summary>
    ''' Snapshot of the user's settings, taken by SaveParamApplication at the end of a successful
    ''' PreInit. Init passes it to SaveParamPresentation and FinalTasks, and TestComplete restores
    ''' both presentation and application settings from it. If PreInit returned early, it keeps
    ''' whatever value it held before.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Constructeur "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gives the folders used by every phase: Me.Paths(Me.Resources) is the working folder where
    ''' the exercise files are copied and opened, and FullTemplatePath(Me.Resources) is the template
    ''' folder that PreInit empties and TestComplete closes files in.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return [pioPaths]
        End Get
        Set(ByVal value As Component.Paths)
            [pioPaths] = value
        End Set
    End Property
#End Region

#Region " Attribut "
    ''' <summary>
    ''' Identifiant de l'unité affectée
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region " Méthodes "

#Region "PréInit"
    ''' <summary>
    ''' Cette Méthode permet de vérifier que préalablement à l'exécution de la phase
    ''' <c>Init</c>, le poste Candidat possède bien l'application Microsoft&REG; Office.Powerpoint <c>2007</c>
    ''' Elle vérifie ensuite que la boite de dialogue indiquant que le poste ne possède pas l'application a bien été fermée
    ''' </summary>
    ''' <returns>Le statut retourné par l'unité affectée</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path, including the early returns and both catches, calls FinTrace exactly
        ' once, so each DebutTrace stays paired with one closing trace.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Vérification de l'installation de l'application
            Dim reponse As New Client.Plugin.Base.AssignedUnit.ReadyState
            ' The installation check comes first, so a machine without the application returns its
            ' non-Ok state before any folder is emptied or any setting is saved.
            reponse = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return reponse
            End If

            'Récupération et vidage du répertoire JalralorTemp
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'On vérifie que la boite de dialogue n a pas été ouverte avant le lancement de l'unité affectée
            reponse = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' The dialog check runs after the template folder has been emptied, so an early return
            ' here still leaves that folder empty.
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return reponse
            End If

            ' Reached only when both checks returned Ok. The settings snapshot below is taken
            ' after these common tasks, so a failure in either check leaves pioUserParameters
            ' untouched.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'On sauvegarde les paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception already typed by the helpers keeps its own error number. Only foreign
            ' exceptions are wrapped below with PreInit_Error.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch Ex As Exception
            Dim New_Ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), Ex)
            New_Ex.ErrorNumber = enuExceptionNumber.AU2x4511_PreInit_Error
            Trace.TraceError("Error : " & New_Ex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw New_Ex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the state returned is whatever the base class's PreInit returns, not the
        ' local reponse.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Cette Méthode permet de démarrer Powerpoint, de copier les plugs-ins de démarrage
    ''' </summary>
    ''' <returns>Le statut retourné par l'unité affectée</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos, oFolder As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation1 As PoPresentation = Nothing
        Dim oPresentation2 As PoPresentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Builds the copy job: two source/destination pairs whose names come from resource
            ' keys, both copied from SourceFilePath into the working folder.
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            'Traitement des fichiers
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the Open calls below, because they open the destination
            ' copies and not the sources.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Démarrage de l'application
            My.Component.ApplicationManager.Application.Activate()
            ' In Presentations.Open the arguments are ReadOnly false, Untitled false and
            ' WithWindow true, so both files open editable in visible windows. GetFullPath turns
            ' the combined path into an absolute one.
            oPresentation1 = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            oPresentation2 = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_2"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            'Modification de la présentation 2
            oPresentation2.Slides(1).Tags.Add("Identite", Resources.GetStringValue("Var_TagSlide1File2"))
            ' Init tags slides 1 and 2 of file 2 here. Test later looks for these same tags at
            ' slides 3 and 4 of a seven-slide presentation, with file 1's tags at slides 1, 2, 5,
            ' 6 and 7. File 2 needs at least two slides; otherwise Slides(2) throws and the error
            ' surfaces as Init_Error.
            oPresentation2.Slides(2).Tags.Add("Identite", Resources.GetStringValue("Var_TagSlide2File2"))
            ' Saving before closing writes the tags to disk. Closing leaves only file 1 in a
            ' window, which is the state Test expects for file 2.
            oPresentation2.Save()
            oPresentation2.Close()

            If TypeOf oPresentation1 Is Object Then
                ' After file 2 closes, the active window maximized here is the one showing file 1.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PoWindowState.ppWindowMaximized
            End If

            'On sauvegarde les paramètres de présentation Powerpoint
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'On exécute les dernieres tâches avant init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Ex As Exception
            Dim New_Ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Ex)
            New_Ex.ErrorNumber = enuExceptionNumber.AU2x4511_Init_Error
            Trace.TraceError("Error : " & New_Ex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw New_Ex
        Finally
            ' Runs on success and on failure alike, dropping the local references to the COM
            ' presentations and copy descriptors.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolder = Nothing
            oPresentation1 = Nothing
            oPresentation2 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Cette Méthode permet de ré-initialiser, les paramètres de Powerpoint modifiés dus à l'utilisation de l'unité affectée et d'afficher la diapositive N° 1 de la présentation
    ''' </summary>
    ''' <returns>Le statut retourné par l'unité affectée</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            ' With no presentation open, nothing is changed and the base InitComplete result is
            ' returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oPresentation)
                ' Shows slide 1 in slide sorter view.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter, 1, False)
                ' GetPressedMso reports whether the Reuse Slides toggle is currently pressed, and
                ' ExecuteMso on the same control toggles it. The pane is therefore switched only
                ' when it is on, and never switched on.
                If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("SlidesReuseSlides") = True Then
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("SlidesReuseSlides")
                End If
                ' Runs the ribbon's Save command on the active presentation after the view changes
                ' above.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch Ex As Exception
            Dim New_Ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Ex)
            New_Ex.ErrorNumber = enuExceptionNumber.AU2x4511_InitComplete_Error
            Trace.TraceError("Error : " & New_Ex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw New_Ex
        Finally
            oFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PréTest"
    ''' <summary>
    ''' Cette Méthode permet de s'assurer de l'existence de la présentation à tester et de son focus
    ''' </summary>
    ''' <returns>Le statut retourné par l'unité affectée</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As PoPresentation = Nothing
        Dim reponse As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        ' Four checks run in order, and the first non-Ok response is returned as is. The
        ' application is activated only after the common tasks succeed.
        Try

            'Mise au premier plan de toutes les integrités du visual
            reponse = My.Component.PreTest.CommonTasks(Me.Resources)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            My.Component.ApplicationManager.Activate()

            'Affectation du document de travail à la variable
            reponse = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            'On vérifie que la présentation est active
            reponse = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If

            'Avant de lancer le test, on vérifie l'intégrité des tags de la présentation
            reponse = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return reponse
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch Ex As Exception
            Dim New_Ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), Ex)
            New_Ex.ErrorNumber = enuExceptionNumber.AU2x4511_PreTest_Error
            Trace.TraceError("Error : " & New_Ex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw New_Ex
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' When all four checks pass, the state returned is the base class's PreTest result.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Cette Méthode permet de tester que l'utilisateur a fait correctement toutes les manipulations demandées dans l'énoncé
    ''' </summary>
    ''' <returns>Le statut retourné par l'unité affectée et le résultat du test </returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As PoPresentation = Nothing
        Dim oTags As New Tools.Tag
        Dim NomPres As String = ""
        Dim OComm As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' result is replaced on every call, so nothing from an earlier grading carries over.
        ' Grading always uses the presentation that is active at this moment.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            'vérification du nombre de Slides
            If oPresentation.Slides.Count <> 7 Then
                result.Score = 0
                ' Every failure branch returns ReadyState Ok with Score 0: the state says the
                ' phase ran, while Score and Message carry the grade. For example, with 6 slides
                ' the message is Html_Response_A with "#1" replaced by "6". Requiring exactly 7
                ' slides first also guarantees that Item(3) through Item(7) exist below.
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", oPresentation.Slides.Count.ToString())
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'On vérifie que les tags sont intacts 
            If oTags.CheckTag(oPresentation.Slides.Item(3), Resources.GetStringValue("Var_TagSlide1File2")) = False Then
                ' Slide 3 must carry the tag that Init put on slide 1 of file 2.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Slide 4 must carry the tag that Init put on slide 2 of file 2.
            If oTags.CheckTag(oPresentation.Slides.Item(4), Resources.GetStringValue("Var_TagSlide2File2")) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'On vérifie que le fichier 2 n'est plus ouvert dans une fenêtre
            For i = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' Only presentations with at least one window are compared, so a windowless
                ' presentation, even one named like file 2, does not fail the test. For example,
                ' with a destination name of length 10 and an AppExt of length 5, the second
                ' comparison uses the first 5 characters.
                If My.Component.ApplicationManager.Application.Presentations(i).Windows.Count <> 0 Then
                    NomPres = Resources.GetStringValue("File_DestinationName_2")
                    ' A presentation counts as file 2 when its name equals the destination
                    ' name, or that name without its AppExt extension.
                    If My.Component.ApplicationManager.Application.Presentations(i).Name = NomPres Or My.Component.ApplicationManager.Application.Presentations(i).Name = OComm.safeSubstring(NomPres, 0, NomPres.Length - Resources.GetStringValue("AppExt").Length) Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next

            'On vérifie que les tags sont intacts 
            If oTags.CheckTag(oPresentation.Slides.Item(1), Resources.GetStringValue("Var_TagSlide1File1")) = False Or oTags.CheckTag(oPresentation.Slides.Item(2), Resources.GetStringValue("Var_TagSlide2File1")) = False Or oTags.CheckTag(oPresentation.Slides.Item(5), Resources.GetStringValue("Var_TagSlide3File1")) = False Or oTags.CheckTag(oPresentation.Slides.Item(6), Resources.GetStringValue("Var_TagSlide4File1")) = False Or oTags.CheckTag(oPresentation.Slides.Item(7), Resources.GetStringValue("Var_TagSlide5File1")) = False Then
                ' Or does not short-circuit, so all five CheckTag calls run even when the first
                ' one fails. Any single false gives Html_Response_F.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the slide count, all seven tags and the window check all passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch Ex As Exception
            Dim New_Ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), Ex)
            New_Ex.ErrorNumber = enuExceptionNumber.AU2x4511_Test_Error
            Trace.TraceError("Error : " & New_Ex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw New_Ex
        Finally
            oPresentation = Nothing
            ' Clears the local references whether grading returned, succeeded or threw.
            oTags = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' A successful grade returns a new Ok state instead of the base Test result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cette Méthode permet de fermer tous les documents Powerpoint ouverts, de détruire les objets runtime, de restaurer l'état des systèmes tels qu'il était avant l'utilisation de l'unité affectée
    ''' </summary>
    ''' <returns>Le statut retourné par l'unité affectée</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim reponse As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When CommonTasks returns anything but Ok, none of the restore or close steps below
            ' run. That non-Ok state, or the cleanup's own failure in the None case, is returned
            ' instead.
            reponse = My.Component.TestComplete.CommonTasks(Me.Resources)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If reponse.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On None, the files in the working and template folders are closed
                    ' anyway. If that cleanup also fails, its own response replaces the
                    ' original one.
                    Dim reponse1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If reponse1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return reponse1
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Even after a successful cleanup in the None case, the original None response is
                ' what is returned.
                Return reponse
            End If

            ' Presentation settings are restored from the PreInit snapshot before the working file
            ' is closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)
            ' The result of CloseWorkingFile is not checked, while a non-Ok state from
            ' CloseOtherFiles stops the phase before application settings are restored.
            reponse = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return reponse
            End If

            ' Application settings are restored before the files in the working and template
            ' folders are closed. A failure in that closing therefore still leaves the settings
            ' restored.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)
            reponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If reponse.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return reponse
            End If

            ' Called only after every earlier step returned Ok. Afterwards the phase returns the
            ' base TestComplete result.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Ex As Exception
            Dim New_Ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), Ex)
            New_Ex.ErrorNumber = enuExceptionNumber.AU2x4511_TestComplete_Error
            Trace.TraceError("Error : " & New_Ex.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw New_Ex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
