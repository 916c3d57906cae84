Option Explicit On
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
'''    La classe ENIUNIT AU2X4119 , traite l'unité suivante : Présentation
'''    Cette unité permet au stagiaire d'apprendre à travailler avec des Diapositives
''' </summary>
''' <remarks></remarks>
Friend Class AU2x4119
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    Private sPresentationName As String
    Private sPresentationNameWithoutExt As String


    ''' <summary>
    ''' GUID de l'unité
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Paths is the object "Path" corresponding to the Component "Paths" which is in the Class "Manager" (the Object Paths extends Component.Path )
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds another type. Shadows hides
            ' the base member, so a call through a base reference does not reach this
            ' property.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "PreInit  "
    ''' <summary>
    ''' Le preinit valide l'environnement, sauvegarde les paramètres du stagiaire puis Modifie les besoins de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState 'Objet indiquant l'état de l'unité (Probleme d'environnement ...)
        Try
            oReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState
            End If
            'Suppression de tous les fichiers du dossier Template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'validation du fichier
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, MyBase.Resources)

            ' The printer check runs before the learner's settings are saved, so a missing
            ' printer returns without touching them.
            oReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState
            End If
            ' User settings are saved only after every environment check passed. An early
            ' return leaves pioUserParameters unset, and TestComplete restores from this
            ' object.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_PreInit_Error
            Trace.TraceError(String.Concat("Error : " & jalralorEx.ToString))
            'Ecriture dans les traces de la fin de la methode
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw jalralorEx
        End Try
        'Ecriture dans les traces de la fin de la methode
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every check above was Ok.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init  "
    ''' <summary>
    ''' Init copie puis ouvre la présentation de l'unité dans Powerpoint
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos As FolderInfos 'Infos des dossiers : source et destination 
        Dim oFileInfos As FileInfos 'infos du fichier
        Dim oEditorPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing 'infos du fichier editeur
        Try
            'Copier les fichiers de la présentation dans le dossier appropié
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Création d´infos des fichiers source + destination + ajout à la collection        
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Activation de l'application hôte, pour qu'elle soit réactive
            My.Component.ApplicationManager.Application.Activate()
            'Ouvrir le fichier editeur
            oEditorPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The newly opened presentation's window is assumed to be the active one when it
            ' is maximized.
            If Not oEditorPresentation Is Nothing Then
                'maximiser fenetre powerPoint
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Runs after the presentation is open. The same pioUserParameters object feeds
            ' RestoreParamPresentation in TestComplete.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Me.Paths, Me.pioUserParameters)
        Catch jalralorEx As WindowsApplicationException
            'Ecriture dans les traces de la fin de la methode
            TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw
        Catch ex As Exception
            'levée de l'exception  
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_Init_Error
            Trace.TraceError(String.Concat("Error : " & jalralorEx.ToString))
            'Ecriture dans les traces de la fin de la methode
            TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw jalralorEx
        Finally
            ' These lines only drop the local references.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oEditorPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete  "
    ''' <summary>
    ''' InitComplete affiche la diapositive 2 en mode normal puis sauvegarde la présentation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' When no presentation is open, the slide, save and name steps are all skipped.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Test depends on these two fields through CheckPreviewMode. They are set only
                ' here, and only when a presentation is open; otherwise they stay Nothing.
                sPresentationName = My.Component.ApplicationManager.Application.ActivePresentation.Name
                ' Replace is case-sensitive and removes ".pptx" anywhere in the name, so
                ' "Cours.pptx" gives "Cours". A name with another extension stays unchanged,
                ' and both searches in CheckPreviewMode then look for the same text.
                sPresentationNameWithoutExt = sPresentationName.Replace(".pptx", "")

                ' The ribbon's Save command acts on whichever presentation is active after the
                ' previous calls.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch jalralorEx As WindowsApplicationException

            'Ecriture dans les traces de la fin de la methode
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw
        Catch ex As Exception

            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            'Ecriture dans les traces de la fin de la methode
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest  "
    ''' <summary>
    ''' Verifie si le fichier editeur est ouvert et si il s'agit bien de la présentation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oEditor As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check returns as soon as one fails, so later checks can assume the earlier
            ' ones passed.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If
            My.Component.ApplicationManager.Activate()

            ' oEditor is assigned only through this call, and TagOk, IsPresentationActive and
            ' SlidesOk all read it, so this check must run before them.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oEditor, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oEditor)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, oEditor)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, oEditor, 5)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_PreTest_Error
            Trace.TraceError(String.Concat("Error : " & jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw jalralorEx
        Finally
            oEditor = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test  "
    ''' <summary>
    ''' Verifie que le stagiaire a affiché l'aperçu avant impression de toutes les diapositives en documents de 2 diapositives par page
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oAppPowerPoint As Microsoft.Office.Interop.PowerPoint.Application = Nothing
        Dim i As Integer
        Dim iPreviewCount_1 As Integer = 0
        Dim vTabPreviewWindows As String() = New String() {}
        Dim vTabPreviewSlides As String() = New String() {}
        Dim vPreviewWindowsExist As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result is created before the Try, so the caller receives a Result object even
        ' when the checks below throw.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oAppPowerPoint = My.Component.ApplicationManager.Application

        Try
            ' On vérifie que le stagiaire est bien passé par la fenêtre d'apperçu
            iPreviewCount_1 = CheckPreviewMode(vTabPreviewWindows)
            ' No print preview window of this presentation was found, so the learner scores 0.
            ' ReadyState is still Ok because it reports the environment, not the learner's
            ' answer.
            If iPreviewCount_1 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A") : Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On verifie  que les pages imprimées sont les bonnes
            iPreviewCount_1 = CheckPreviewSlides(vTabPreviewWindows, vTabPreviewSlides)
            ' Preview windows exist, but no window prints all slides.
            If iPreviewCount_1 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B") : Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Length - 2 skips the empty trailing slot left by CheckPreviewSlides. The caption
            ' match is a case-insensitive substring test, so a window whose caption contains
            ' the recorded caption also matches.
            For i = 0 To vTabPreviewSlides.Length - 2
                For iIndexWindowsPowerPoint As Integer = 1 To oAppPowerPoint.Windows.Count
                    If oAppPowerPoint.Windows(iIndexWindowsPowerPoint).Caption.ToLower.IndexOf(vTabPreviewSlides(i).ToLower) <> -1 Then
                        ' The window must also be set to print handouts with two slides per
                        ' page. Passing only the caption match is not enough.
                        If oAppPowerPoint.Windows(iIndexWindowsPowerPoint).View.PrintOptions.OutputType = Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputTwoSlideHandouts Then
                            ' Each qualifying window is activated in turn, so the last one
                            ' found is left in front.
                            oAppPowerPoint.Windows(iIndexWindowsPowerPoint).Activate()
                            vPreviewWindowsExist = True
                        End If
                    End If
                Next
            Next

            'on vérifie que la fenêtre a été activée, si elle n'a pas été activée c'est qu'elle ne doit pas exister, le fait 
            'qu'elle soit activée signifie qu'elle existe
            If vPreviewWindowsExist = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C") : Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' à la fin si tout est ok
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw jalralorEx
        Finally
            oAppPowerPoint = Nothing
            vTabPreviewWindows = Nothing
            vTabPreviewSlides = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok") : Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete  "
    ''' <summary>
    ''' Test complete restaure les paramètres powerpoint du stagiaire, referme tous les fichiers ouverts parl'unité, referme l'application si elle a été lancée pour valider le test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            oReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None the unit's folders are closed before the original state is
                ' returned. If closing fails, the closing state is returned instead.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            ' Application settings are restored only after the other files closed
            ' successfully. An early return above leaves them as the unit set them.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            ' Runs last, after every file the unit opened has been closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_TestComplete_Error
            Trace.TraceError(String.Concat("Error : " & jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Test : Fonctions publiques"
    '''<summary>Verifie qu'il existe des fenetres powerpoint en mode Aperçu avant impression
    '''retourne le nombre de fenetres AAI, elles sont actives
    ''' <code>
    ''' ByRef vTabPreview(Nombre de fenetres) contient un tableau contenant les caption(titre) des fenetres ayant passe les criteres de selection
    ''' </code>
    ''' </summary>
    ''' <param name="vTabPreview"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckPreviewMode(ByRef vTabPreview As String()) As Integer
        Dim i As Integer
        Dim iPreviewCount As Integer = 0
        Dim oAppPowerPoint As Microsoft.Office.Interop.PowerPoint.Application = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckPreviewMode")
        Try
            oAppPowerPoint = My.Component.ApplicationManager.Application

            ' vTabPreview always keeps one spare slot past the last match, and that slot stays
            ' Nothing. With two matching windows the array has length 3, indices 0 and 1 hold
            ' captions and index 2 is empty, so callers loop to Length - 2.
            ReDim vTabPreview(iPreviewCount)

            For i = 1 To oAppPowerPoint.Windows.Count
                ' Or evaluates both sides. A caption containing either the full file name or
                ' the name without ".pptx" matches, but only when the window is also in print
                ' preview.
                If (oAppPowerPoint.Windows(i).Caption.ToLower.IndexOf(sPresentationName.ToLower) <> -1 Or _
                oAppPowerPoint.Windows(i).Caption.ToLower.IndexOf(sPresentationNameWithoutExt.ToLower) <> -1) _
                AndAlso oAppPowerPoint.Windows(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview Then
                    vTabPreview(iPreviewCount) = oAppPowerPoint.Windows(i).Caption

                    ' Activating the window does not change the count. The last matching
                    ' window is simply left active.
                    oAppPowerPoint.Windows(i).Activate()
                    iPreviewCount += 1
                    ReDim Preserve vTabPreview(iPreviewCount)
                End If
            Next i
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewMode", "iPreviewCount")
            Return iPreviewCount
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewMode") : Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckPreview", ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_CheckPreviewMode_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewMode") : Throw jalralorEx
        Finally
            oAppPowerPoint = Nothing
        End Try
    End Function

    ''' <summary>Recherche les fenetres powerpoint dont l'impression porte sur toutes les diapositives
    ''' retourne le nombre de fenetres trouvees et retourne un tableau de chaine ByRef contenant leurs titres
    ''' </summary>
    ''' <param name="vTabWindows"></param>
    ''' <param name="vTabPreviewSlide"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckPreviewSlides(ByVal vTabWindows As String(), ByRef vTabPreviewSlide As String()) As Integer
        Dim i As Integer
        Dim iPreviewCount As Integer = 0
        Dim oAppPowerPoint As Microsoft.Office.Interop.PowerPoint.Application = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckPreviewSlides")

        Try
            oAppPowerPoint = My.Component.ApplicationManager.Application

            ' The array starts with one empty slot and grows by one after each hit. It
            ' therefore ends with a trailing Nothing, as in CheckPreviewMode, and Test relies
            ' on that when it stops at Length - 2.
            ReDim vTabPreviewSlide(iPreviewCount)

            ' The outer loop runs once per caption that CheckPreviewMode found, ignoring the
            ' spare trailing slot. The inner scan only records windows whose caption equals
            ' vTabWindows(i) and whose range is ppPrintAll.
            For i = 0 To vTabWindows.Length - 2
                For iIndexWindowsPowerPoint As Integer = 1 To oAppPowerPoint.Windows.Count
                    ' Only the preview window found for this caption counts, and only when
                    ' its print range covers all slides.
                    If oAppPowerPoint.Windows(iIndexWindowsPowerPoint).Caption = vTabWindows(i) AndAlso _
                    oAppPowerPoint.Windows(iIndexWindowsPowerPoint).View.PrintOptions.RangeType = Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll Then
                        vTabPreviewSlide(iPreviewCount) = oAppPowerPoint.Windows(iIndexWindowsPowerPoint).Caption
                        ' As in CheckPreviewMode, activation only changes which window is in
                        ' front.
                        oAppPowerPoint.Windows(iIndexWindowsPowerPoint).Activate()
                        iPreviewCount += 1
                        ReDim Preserve vTabPreviewSlide(iPreviewCount)
                    End If
                Next iIndexWindowsPowerPoint
            Next i
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewSlides", "iPreviewCount")
            Return iPreviewCount
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewSlides") : Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckPreview", ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4119_CheckPreviewSlides_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckPreviewSlides") : Throw jalralorEx
        Finally
            oAppPowerPoint = Nothing
        End Try
    End Function
#End Region

#Region "Déclarations des variables"

    ''' <summary>
    ''' Numéros d'erreur de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The members that follow take consecutive values: Init_Error is 2031432 and
        ''' CheckPreviewSlides_Error is 2031438. Inserting a member shifts every later number.
        ''' </summary>
        AU2x4119_PreInit_Error = 2031431
        AU2x4119_Init_Error
        AU2x4119_InitComplete_Error
        AU2x4119_PreTest_Error
        AU2x4119_Test_Error
        AU2x4119_TestComplete_Error
        AU2x4119_CheckPreviewMode_Error
        AU2x4119_CheckPreviewSlides_Error
    End Enum
#End Region

End Class
