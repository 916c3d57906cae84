Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.IO
Imports System.Text.Encoding
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component

''' <summary>
''' Exercise in which the learner saves the copied deck as a web page with a new title and only
''' slides 2 and 3. Each phase returns a non-Ok state as soon as a check fails.
''' </summary>
Friend Class AU2x4604
    Inherits V1.AssignedUnit.Manager

#Region " Private Declarations "


#Region "Error Numbers"
    ''' <summary>
    ''' One number per method, set on the exception that method wraps around a
    ''' non-WindowsApplicationException failure.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4604_PreInit_Error = 2031958
        AU2x4604_Init_Error = 2031959
        AU2x4604_InitComplete_Error = 2031960
        AU2x4604_PreTest_Error = 2031961
        AU2x4604_Test_Error = 2031962
        AU2x4604_TestComplete_Error = 2031963
        AU2x4604_FindWebPage_Error = 2031964
        AU2x4604_AnalyseHTMLFile_Error = 2031965
        AU2x4604_AnalyseMHTFile_Error = 2031966
        AU2x4604_DeleteWebDirectory_Error = 2031967
    End Enum
#End Region

#End Region

    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Time of the forced save in InitComplete, compared in Test against the web page's last write
    ''' time.
    ''' </summary>
    Private oDateFileSave As Date

#Region " AssignedUnit Properties "

#Region " Property : Guid "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Get the Guid (assigned unit reference).
    ''' </summary>
    ''' <value>Un GUID</value>
    ''' <remarks>Do not modify this part of the code
    ''' </remarks>
    '''////////////////////////////////////////////////////////////////////
    Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Property : Paths "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Get or set the paths used by the assigned unit.
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Protected Property Paths() As Component.Paths
        Get
            ' The base field is cast to this component's Paths type; an object of another type
            ' makes CType throw InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region " Assigned Units Methods "

#Region " Method : PreInit "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Configure the AssignedUnit. It' s usually in this method that 
    ''' parameters of the class (the pioUserPagesList for example) are set.
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' On teste si les applications necessaires sont bien installées
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returns before the template folder is emptied, so nothing is removed when a required
            ' application is missing.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' On vide le dossier contenant les templates mémorisés
            Call Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' On teste si aucun dialogbox n'est ouvert
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' On fait taches techniques pour l'initialisation de cette classe
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            ' On mémorise les paramètres de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oExpt As WindowsApplicationException
            ' Exceptions already of type WindowsApplicationException pass through unchanged,
            ' keeping their error number. Any other exception is wrapped once and tagged with this
            ' method's number.
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExpt As Exception
            Dim oExptJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExpt)
            oExptJalralor.ErrorNumber = enuExceptionNumber.AU2x4604_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oExptJalralor.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExptJalralor
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every check above reported Ok.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Methode : Init "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Prepare the test itself. This is the part where we set the environment
    ''' for the student (open the templates, modify them ...).
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        'Déclaration des objets utilisés par la fonction
        Dim oFilesInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            ' --> Récupération des fichiers sources
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The copy target File_DestinationName_1 in Paths(Resources) is the same path Test
            ' expects the active presentation to have. Both places must use the same resource
            ' name.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Call Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)


            ' on active l'application aprés les ouvertures des fenetres de copie et autre.
            My.Component.ApplicationManager.Application.Activate()
            ' Ouverture de la présentation
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation.
            If Not (oPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' On sauvegarde les parametres de la presentation
            Call My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            ' On fait toutes les taches communes pour l'initialisation de cette méthode
            Call My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExpt As Exception
            Dim oExptJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExpt)
            oExptJalralor.ErrorNumber = enuExceptionNumber.AU2x4604_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & oExptJalralor.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExptJalralor
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFilesInfos = Nothing
            oPresentation = Nothing
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " Methode : InitComplete "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Called after the initialisation
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Try
            ' With no presentation open, nothing is saved and oDateFileSave keeps its default Date
            ' value. The age check in Test then never fails.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' On met la presentation active dans une variable
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
                ' On fait toutes les taches communes pour l'initialisation de cette méthode
                Call My.Component.InitComplete.CommonTasks(oPresentation)
                ' On active la premiere diapositive du document
                Call My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
                ' The working copy is saved through the ribbon command and the time is recorded
                ' right after. Test rejects any web page last written before this moment.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                oDateFileSave = Now
            End If
        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExpt As Exception
            Dim oExptJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExpt)
            oExptJalralor.ErrorNumber = enuExceptionNumber.AU2x4604_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oExptJalralor.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExptJalralor
        End Try
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Methode : PreTest "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' In this method, we will check if no window blocks and make 
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        '-----VARIABLES------
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        '--------------------

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' ETAPE 1 
            ' On fait les taches communes du PreTest
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            Else : My.Component.ApplicationManager.Activate()
            End If


        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExpt As Exception
            Dim oExptJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExpt)
            oExptJalralor.ErrorNumber = enuExceptionNumber.AU2x4604_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oExptJalralor.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExptJalralor
        Finally
            oPresentation = Nothing
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' All flags start False. Slide flags record which of the four slides appear in the export.
    ''' FileNotExist is set only by AnalyseHTMLFile when the slide folder is absent.
    ''' </summary>
    Private Structure AnalyseResult
        Dim TitleChanged As Boolean
        Dim Slide1Exist As Boolean
        Dim Slide2Exist As Boolean
        Dim Slide3Exist As Boolean
        Dim Slide4Exist As Boolean
        Dim FileNotExist As Boolean
    End Structure

#End Region

#Region " Methode : Test "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Now we test what the student did.
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        '----- Variables --------
        Dim oResult As AnalyseResult
        Dim oFindWebPageResult As FindWebPageResult
        Dim sFileWebPage As String = ""
        '-----------------------

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces anything the caller passed in by reference, so every exit path
        ' fills this object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'ETAPE1
            'Donner le temps au fichier d'etre analiser
            ' On test s'il y'a un presentation ouverte
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_F")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On test que le bon fichier est utilisé (si l'éditeur n'est pas tombé sur une autre presentation)
            If (My.Component.ApplicationManager.Application.ActivePresentation.FullName <> Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))) _
                Or (My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count <> 4) Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_G")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE2
            'Tester si le fichier Web existe
            oFindWebPageResult = FindWebPage(sFileWebPage)
            ' Checks run in a fixed order: no page (A), stale page (B), title unchanged (C),
            ' missing slides (E), extra slides (D). The first failure sets score 0 with its
            ' message. Only a page passing all of them scores 100.
            If oFindWebPageResult = FindWebPageResult.None Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_A")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'ETAPE3
            'Analyser le fichier Web
            If oFindWebPageResult = FindWebPageResult.HTML Then oResult = AnalyseHTMLFile(sFileWebPage)
            If oFindWebPageResult = FindWebPageResult.MHT Then oResult = AnalyseMHTFile(sFileWebPage)

            ' Tester si le fichier a été enregistré aprés le dernier enrégistrement 
            If oDateFileSave > File.GetLastWriteTime(sFileWebPage) Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_B")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tester si le titre a été modifié
            If oResult.TitleChanged = False Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_C")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tester si les slides de la sousection existent
            If (oResult.Slide2Exist = False) Or (oResult.Slide3Exist = False) Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_E")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tester si les slides de la sousection n'existent pas
            If ((oResult.Slide1Exist = True) And (oResult.Slide4Exist = True)) OrElse ((oResult.Slide1Exist = True) Or (oResult.Slide4Exist)) Then
                ' Mise a zero du score
                result.Score = 0
                ' Récupération du message d'erreur
                result.Message = Me.Resources().GetStringValue("Html_Response_D")
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Mettre le score à 100                     
            result.Score = 100
            ' Récupération du message de réussite
            result.Message = Me.Resources.HtmlWellDone

        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oExpt As Exception
            Dim oExptJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExpt)
            oExptJalralor.ErrorNumber = enuExceptionNumber.AU2x4604_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oExptJalralor.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExptJalralor
        Finally
            ' Initialisation de la structure de données
            oResult = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Private Enum FindWebPageResult
        None
        HTML
        MHT
    End Enum

#End Region

#Region " Methode : TestComplete "

    '''////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Called after the test.
    ''' </summary>
    '''////////////////////////////////////////////////////////////////////
    Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' --> Fermeture des fichiers de la méthode
            Dim oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On a Nothing state, files left open in the work and template folders are closed
                ' first. A failure there is returned instead of the original state. Any other
                ' non-Ok state is returned with no cleanup.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On ferme les fichiers ouverts dans style Jalralor
                    Dim oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On ferme la présentation de travail
            Call My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            ' On ferme le fichier
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' On ferme les autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On restore les parametres de l'application
            Call My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Si l'utilisateur a enregistré son document sous un autre nom avec le dossier Jalralor
            ' On le ferme
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Effacer le dossier contenant le fichier web/index_r.htm et autres fichiers
            DeleteWebDirectory()

            ' On ferme l'application powerpoint lorsque l'on est en mode caché
            ' Permet de tuer toutes les applications powerpoint ouverte par Mediaplus
            Call My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExpt As Exception
            Dim oExptJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExpt)
            oExptJalralor.ErrorNumber = enuExceptionNumber.AU2x4604_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oExptJalralor.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExptJalralor
        End Try

        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region


#Region " Private Methods "

    'Trouver le fichier web dans le dossier de destination
    Private Function FindWebPage(ByRef sFileWebPage As String) As FindWebPageResult
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "FindWebPage")
        Dim oFilesList() As String
        Dim sFile As String

        Try
            ' S'il n'y a aucun fichier résultat dans le dossier
            oFilesList = Directory.GetFiles(Me.Paths(Me.Resources))
            If oFilesList.Length = 0 Then
                ' On met à None la valeur de retour
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindWebPage", "None")
                Return FindWebPageResult.None
            End If

            ' On cherche le fichier web parmi les fichiers du dossier
            For Each sFile In oFilesList
                If ((New FileInfo(sFile)).Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_3").ToLower) Or ((New FileInfo(sFile)).Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_4").ToLower) Then
                    sFileWebPage = sFile
                    Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindWebPage", "HTML")
                    Return FindWebPageResult.HTML
                ElseIf ((New FileInfo(sFile)).Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_5").ToLower) Or ((New FileInfo(sFile)).Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_6").ToLower) Then
                    sFileWebPage = sFile
                    Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindWebPage", "MHT")
                    Return FindWebPageResult.MHT
                End If
            Next sFile
        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindWebPage")
            Throw
        Catch oExpt As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction FindWebPage de la classe : " & Me.GetType.ToString, oExpt)
            oException.ErrorNumber = enuExceptionNumber.AU2x4604_FindWebPage_Error
            Trace.TraceError("Error : " & oException.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindWebPage")
            Throw oException
        End Try

        ' On met à None la valeur de retour
        Return FindWebPageResult.None
    End Function

    'Analyser le fichier index.htm
    Private Function AnalyseHTMLFile(ByVal sHTMFile As String) As AnalyseResult
        '-----VARIABLES------
        Dim sString1 As String
        Dim sString2 As String
        Dim sLigne As String
        Dim oResult As New AnalyseResult
        Dim asFilesList() As String
        Dim asFileNameList() As String
        '--------------------

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseHTMLFile")

        Try
            ' Le titre est-il correctement changé dans le PowerPoint vers HTML?
            sString1 = "<title>" & Me.Resources.GetStringValue("Var_HtmlTitle").ToLower & "</title>"
            sString2 = "<title>" & Me.Resources.GetStringValue("Var_HtmlTitleFormatted").ToLower & "</title>"
            asFilesList = File.ReadAllLines(sHTMFile, System.Text.ASCIIEncoding.UTF7)
            oResult.TitleChanged = True
            For Each sLigne In asFilesList
                ' The whole line must equal the title element once lowered. Any line holding the
                ' original or formatted title means the title was not changed, and the scan stops
                ' at the first one.
                If (sLigne.ToLower = sString1.ToLower) Or (sLigne.ToLower = sString2.ToLower) Then
                    oResult.TitleChanged = False
                    Exit For
                End If
            Next

            ' Est-ce qu'il y a 4 diapos qui ne commencant pas par le n° 2.

            If Directory.Exists(Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_NameFolder")))) Then
                ' In the HTML export, each slide is looked for as a Var_FileN.htm file in the
                ' Var_NameFolder subfolder. Names are compared in lower case, so the case of the
                ' saved files does not matter.
                asFileNameList = Directory.GetFiles(Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_NameFolder"))))
                For Each sFile As String In asFileNameList
                    If (New FileInfo(sFile)).Name.ToLower = (Me.Resources.GetStringValue("Var_File1") & ".htm").ToLower Then oResult.Slide1Exist = True
                    If (New FileInfo(sFile)).Name.ToLower = (Me.Resources.GetStringValue("Var_File2") & ".htm").ToLower Then oResult.Slide2Exist = True
                    If (New FileInfo(sFile)).Name.ToLower = (Me.Resources.GetStringValue("Var_File3") & ".htm").ToLower Then oResult.Slide3Exist = True
                    If (New FileInfo(sFile)).Name.ToLower = (Me.Resources.GetStringValue("Var_File4") & ".htm").ToLower Then oResult.Slide4Exist = True
                Next

            Else
                ' Without the subfolder, every slide flag stays False, so Test reports a missing
                ' subsection slide (Html_Response_E) as long as the title was changed.
                oResult.FileNotExist = True
                Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseHTMLFile", "oResult")
                Return oResult
            End If

            Return oResult
        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseHTMLFile")
            Throw
        Catch oExpt As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction AnalyseHTMLFile de la classe : " & Me.GetType.ToString, oExpt)
            oException.ErrorNumber = enuExceptionNumber.AU2x4604_AnalyseHTMLFile_Error
            Trace.TraceError("Error : " & oException.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseHTMLFile")
            Throw oException
        Finally
            asFilesList = Nothing
            asFileNameList = Nothing
        End Try

    End Function

    'Analyser le fichier index.mht
    Private Function AnalyseMHTFile(ByVal sMHTFile As String) As AnalyseResult

        '-----VARIABLES------
        Dim sString1 As String
        Dim sString2 As String
        Dim sString3 As String
        Dim sString4 As String
        Dim sString5 As String
        Dim sString6 As String
        Dim asFilesList() As String
        Dim sLigne As String
        Dim oResult As New AnalyseResult
        '--------------------

        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseMHTFile")

        Try
            sString1 = "<title>" & Me.Resources.GetStringValue("Var_HtmlTitle") & "</title>"

            sString2 = "<title>" & Me.Resources.GetStringValue("Var_HtmlTitleFormatted") & "</title>"

            ' Quoted-printable encoding in an MHT file writes "=" as "=3D", so links appear as
            ' HRef=3D"<name>.htm"/>. For a Var_File1 value v, a line must contain HRef=3D"v.htm"/>
            ' for slide 1 to count. IndexOf here is case-sensitive, unlike the title test.
            sString3 = "HRef=3D""" & Me.Resources.GetStringValue("Var_File1") & ".htm""/>"

            sString4 = "HRef=3D""" & Me.Resources.GetStringValue("Var_File2") & ".htm""/>"

            sString5 = "HRef=3D""" & Me.Resources.GetStringValue("Var_File3") & ".htm""/>"

            sString6 = "HRef=3D""" & Me.Resources.GetStringValue("Var_File4") & ".htm""/>"

            ' Le titre est-il correctement changé dans le PowerPoint vers HTML?
            oResult.TitleChanged = True

            ' Lecture du fichier Html
            asFilesList = File.ReadAllLines(sMHTFile, System.Text.ASCIIEncoding.UTF7)
            For Each sLigne In asFilesList
                ' Analyse de chaque ligne du fichier HTML
                If (sLigne.ToLower = sString1.ToLower) Or (sLigne.ToLower = sString2.ToLower) Then oResult.TitleChanged = False

                ' Y a t'il 4 slides?
                If sLigne.IndexOf(sString3) <> -1 Then oResult.Slide1Exist = True
                If sLigne.IndexOf(sString4) <> -1 Then oResult.Slide2Exist = True
                If sLigne.IndexOf(sString5) <> -1 Then oResult.Slide3Exist = True
                If sLigne.IndexOf(sString6) <> -1 Then oResult.Slide4Exist = True
            Next
            ' Renvoi du resultat
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseMHTFile", "oResult")
            Return oResult
        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseMHTFile")
            Throw
        Catch oExpt As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction AnalyseMHTFile de la classe : " & Me.GetType.ToString, oExpt)
            oException.ErrorNumber = enuExceptionNumber.AU2x4604_AnalyseMHTFile_Error
            Trace.TraceError("Error : " & oException.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseMHTFile")
            Throw oException
        Finally
            asFilesList = Nothing
        End Try

    End Function

    'Effacer le dossier contenant le fichier web/index.htm et autres fichiers
    Private Sub DeleteWebDirectory()
        Call Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteWebDirectory")
        Try
            ' Si le dossier web existe
            If Directory.Exists(Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_NameFolder")))) Then
                ' Supprime le dossier web et fichier associés
                Directory.Delete(Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_NameFolder"))), True)
            End If
        Catch oExpt As WindowsApplicationException
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteWebDirectory")
            Throw
        Catch oExpt As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction DeleteWebDirectory de la classe : " & Me.GetType.ToString, oExpt)
            oException.ErrorNumber = enuExceptionNumber.AU2x4604_DeleteWebDirectory_Error
            Trace.TraceError("Error : " & oException.ToString())
            Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteWebDirectory")
            Throw oException
        End Try
        Call Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteWebDirectory")
    End Sub

#End Region

#End Region

End Class
