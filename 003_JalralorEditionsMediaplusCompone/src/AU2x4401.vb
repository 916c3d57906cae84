' Drives one PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each overriding the base manager and ending with the base result once its own
' steps succeed. PreInit checks that PowerPoint is installed and no dialog is open, restarts the
' application and captures its settings in pioUserParameters. Init then copies the exercise file
' into the working folder, opens it and records presentation settings in that same object, and
' TestComplete later restores both sets from it, so PreInit must run before Init and TestComplete.
' PreTest confirms that the opened copy is the active, tagged presentation, and Test grades it at
' 0 or 100 from the objects returned by GetGraphCount. Every phase passes a non-Ok ReadyState from
' a helper straight to the caller, rethrows WindowsApplicationException untouched and wraps any
' other exception in one carrying that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit


''' <summary>
''' Classe d’exercice 2.x.4401
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
Friend Class AU2x4401
    Inherits V1.AssignedUnit.Manager

    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
        End Get

    End Property


#Region "Exception"

    ''' <summary>
    ''' One error number per lifecycle phase; each phase's generic catch block copies its value into
    ''' ErrorNumber of the wrapping WindowsApplicationException, so a logged number identifies the
    ''' phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x4401_PreInit_Error = 2031718

        AU2x4401_Init_Error = 2031719

        AU2x4401_InitComplete_Error = 2031720

        AU2x4401_PreTest_Error = 2031721

        AU2x4401_Test_Error = 2031722

        AU2x4401_TestComplete_Error = 2031723

    End Enum

#End Region

    'Object qui permettra de sauvegarder les propriétés diverses de la présentation
    Private pioUserParameters As Tools.UserParameters


#Region "Chemins"

    ''' <summary>
    ''' Chemins de l'unité en cours
    ''' </summary>
    ''' <value>Object de type Component.Paths</value>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes pioPaths; because the property is declared Shadows, code that
            ' reaches it through a base-class reference gets the base member instead of this one.
            ' Elsewhere Me.Paths(Me.Resources) gives the working folder and FullTemplatePath gives
            ' the template folder.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region


#Region "Pré - Initialisation"

    ''' <summary>
    ''' The checks below run in order and stop at the first ReadyState that is not Ok, returning it
    ''' unchanged, so in that case later steps such as restarting PowerPoint and saving its settings
    ''' are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Const THIS_METHODNAME As String = "PreInit"

        TraceHelp.DebutTrace(Me.GetType.ToString, THIS_METHODNAME)

        Try


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Controle que powerpoint est bien installé sur le poste
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim rdystate As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returning here leaves the template folder untouched, since it is emptied only after
            ' PowerPoint is known to be installed.
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Contrôle qu'aucun autre template n'est ouvert : isTemplateOpen
            'Vide le dossier template
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            '''''''''''''''''''''''''''''''''''''''''
            'Controle que d'autres fenêtres sont fermée : isDialogBoxClosed
            '''''''''''''''''''''''''''''''''''''''''
            rdystate = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' The dialog-box check comes after the template folder is emptied, so a non-Ok result
            ' here still leaves that folder empty but PowerPoint not restarted.
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Fermer toutes les instances des applications 
            'Lancer l'application
            'Récupérer l'instance Propre de Powerpoint
            'Désactiver la fenêtre Principlale
            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            '''''''''''''''''''''''''''''''''''''''''''''
            'Enrengistrer les variables de l'application
            '''''''''''''''''''''''''''''''''''''''''''''
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            ' A bare Throw keeps the number, message and stack trace of an exception that already
            ' has the custom type, instead of wrapping it a second time.
            Throw

        Catch ex As Exception

            Dim pioE As WindowsApplicationException

            'On crée une instance de l'exception personnalisée 
            pioE = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            ' The original exception stays as the inner exception; the phase number lets a caller
            ' tell a pre-initialisation failure from failures in the other phases.
            pioE.ErrorNumber = CType(enuExceptionNumber.AU2x4401_PreInit_Error, Integer)

            Trace.TraceError("Error : " & pioE.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw pioE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
        ' Reached only when both checks returned Ok and nothing threw; pioUserParameters has then
        ' been filled by SaveParamApplication, which runs after CommonTasks has set up the
        ' application instance, and Init and TestComplete rely on that object.
        Return MyBase.PreInit

    End Function

#End Region


#Region "Initialisation"

    ''' <summary>
    ''' Copies File_SourceName_1 from SourceFilePath into the working folder under the name
    ''' File_DestinationName_1, then opens that copy; PreTest rebuilds the same combined path, so
    ''' both phases must use the same resource key to refer to one file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Const THIS_METHODNAME As String = "Init"
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos As FolderInfos
        Dim pioPreTempFolderInfos As FolderInfos
        Dim pioPresenattion As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, THIS_METHODNAME)


        Try

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'copy des fichiers dans le répertoire working k
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim pioFolders As FolderInfos


            ' FolderInfos bundles a source folder, a destination folder and a list of file name
            ' pairs so that one FileCopy call handles them all; only one pair is added here.
            pioFolders = New FolderInfos
            pioFolders.SourceFolder = Me.Paths.SourceFilePath
            pioFolders.DestinationFolder = Me.Paths(Me.Resources)

            pioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            pioFolders.FileInfosList.Add(pioFileInfos)

            FileSystem.FileCopy(pioFolders)

            'ouverture de la presentation dans l'application powerpoint
            My.Component.ApplicationManager.Application.Activate()

            ' Open receives the full path of the copied file with ReadOnly and Untitled false and
            ' WithWindow true, so the user edits the working copy itself in a visible window and
            ' saving writes back to that file.
            pioPresenattion = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolders.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'la fenetre peut avoir été crée sous une forme reduit
            If Not pioPresenattion Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '''''''''''''''''''''''''''''''''''''''''''
            'Enrengistrer les variables de la présentation
            '''''''''''''''''''''''''''''''''''''''''''
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Tanches communes de fin de la phase d'initialisation
            '''''''''''''''''''''''''''''''''''''''''''''''''''''
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw

        Catch ex As Exception

            Dim pioE As WindowsApplicationException

            'On crée une instance de l'exception personnalisée 
            pioE = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pioE.ErrorNumber = CType(enuExceptionNumber.AU2x4401_Init_Error, Integer)

            Trace.TraceError("Error : " & pioE.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw pioE

        Finally

            ' Only local references are cleared here; the presentation stays open in PowerPoint
            ' for the later phases, which find it again through ActivePresentation or
            ' GetPresentation.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioPreTempFolderInfos = Nothing
            pioPresenattion = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
        ' As in PreInit, the result comes from the base Init only after every local step has
        ' succeeded.
        Return MyBase.Init

    End Function

#End Region


#Region "Init complete"

    ''' <summary>
    ''' When PowerPoint has no presentation open this phase does nothing and just returns the base
    ''' result; otherwise it works on whatever ActivePresentation is at that moment.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Const THIS_METHODNAME As String = "InitComplete"


        TraceHelp.DebutTrace(Me.GetType.ToString, THIS_METHODNAME)

        Try

            'Controle si des documents sont ouvert dans l'application
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

                ' This reference is only handed to CommonTasks; the view change and the FileSave
                ' that follow act on the application's active window and presentation, and the
                ' save runs last so it records whatever the earlier calls changed.
                pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                '''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Taches Communes avant la méthode InitComplete
                '''''''''''''''''''''''''''''''''''''''''''''''''''''
                My.Component.InitComplete.CommonTasks(pioPresentation)

                '''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Mise a jour de la vue endy
                '''''''''''''''''''''''''''''''''''''''''''''''''''''
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

                ''''''''''''''''''''''''''''''''''''''''''
                'Efface le flag de modificcation
                'Evite de dire que la présentation a 
                'été créé a plusieurs reprises
                ''''''''''''''''''''''''''''''''''''''''''
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw

        Catch ex As Exception

            Dim objEX As WindowsApplicationException

            objEX = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' This handler reuses the initialisation wording of the Init message, so only the
            ' InitComplete number separates its errors from Init failures.
            objEX.ErrorNumber = CType(enuExceptionNumber.AU2x4401_InitComplete_Error, Integer)

            Trace.TraceError("Error : " & objEX.ToString)

            Throw objEX

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
        Return MyBase.InitComplete

    End Function

#End Region


#Region "Pre - Test"

    ''' <summary>
    ''' Runs common tasks, activates PowerPoint, locates the working copy, then checks that it is
    ''' active, carries the tag and passes SlidesOk, returning the first state that is not Ok;
    ''' pioPresentation is only meaningful after GetPresentation.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Const THIS_METHODNAME As String = "PreTest"
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, THIS_METHODNAME)

        Try

            '''''''''''''''''''''''''''''
            'Taches communes de pré Test
            '''''''''''''''''''''''''''''
            Dim rdystate As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            ''''''''''''''''''''''''''''''''''''''
            'Active la fenêtre PowerPoint
            ''''''''''''''''''''''''''''''''''''''
            My.Component.ApplicationManager.Activate()

            ''''''''''''''''''''''''''
            'Récupére la présentation
            ''''''''''''''''''''''''''
            rdystate = My.Component.PreTest.GetPresentation(Me.Resources, pioPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path given to GetPresentation is built exactly as in Init, working folder plus
            ' File_DestinationName_1, so the presentation checked is the copy Init opened; every
            ' check below receives pioPresentation after this call.
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            ''''''''''''''''''''''''''''
            'Controle que la présentation
            'à tester est active
            ''''''''''''''''''''''''''''
            rdystate = My.Component.PreTest.IsPresentationActive(Me.Resources, pioPresentation)
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            ''''''''''''''''''''''''''''
            'teste la présence du Tag
            ''''''''''''''''''''''''''''
            rdystate = My.Component.PreTest.TagOk(Me.Resources, pioPresentation)
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            ''''''''''''''''''''''''''''''''''
            'On verifie les ids ou plutot les slide
            '''''''''''''''''''''''''''''''''
            rdystate = My.Component.PreTest.SlidesOk(Me.Resources, pioPresentation, 5)
            ' SlidesOk receives the value 5 along with the presentation; any result other than Ok
            ' ends PreTest before the base PreTest runs.
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw

        Catch ex As Exception

            Dim pioE As WindowsApplicationException

            'On crée une instance de l'exception personnalisée 
            pioE = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            pioE.ErrorNumber = CType(enuExceptionNumber.AU2x4401_PreTest_Error, Integer)

            Trace.TraceError("Error : " & pioE.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw pioE

        Finally

            ' Clears only the local reference; the presentation stays open for Test, which reads
            ' ActivePresentation rather than this variable.
            pioPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
        Return MyBase.PreTest

    End Function

#End Region


#Region "Test"

#Region "Code correcteur"

    ''' <summary>
    ''' Test de l'unité 2.4.4401
    ''' </summary>
    ''' <param name="Result"></param>
    ''' <returns></returns>
    ''' <remarks>01.10.07</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' The score goes into result, which is replaced by a new object on every call; the
        ' returned ReadyState is Ok on every path that does not throw, so callers must read
        ' result.Score, 0 or 100, to learn the outcome.
        Const THIS_METHODNAME As String = "Test"

        Dim myResults As Tools.Common.GraphResult
        Dim oCommon As Tools.Common
        Dim bIsIFCagarder As Boolean
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim arioResults As List(Of Tools.Common.GraphResult)

        oCommon = New Tools.Common
        arioResults = Nothing
        ' bIsIFCagarder becomes True as soon as one item from GetGraphCount is not a tag item, and
        ' it alone decides between the two scores below.
        bIsIFCagarder = False

        TraceHelp.DebutTrace(Me.GetType.ToString, THIS_METHODNAME)

        'Initialisation de l'obet result
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' This is read before the Try, so a failure while getting ActivePresentation leaves the
        ' method without the Test error number and without the closing trace call.
        pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' GetGraphCount receives the same value 4 that InitComplete passes to ActiveSlide; an
            ' empty list is scored 0 at once with the Html_Response_A message.
            arioResults = oCommon.GetGraphCount(pioPresentation, 4)
            If arioResults.Count = 0 Then
                'Aucun shape on met le score à 0
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME, "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                'on parcours tous les objets s'il y en a d'autre
                'que le titre ça veut dire que c'est bien
                'Flag pour savoir si l'utilisateur a insererm des cadres
                For Each myResults In arioResults
                    ' Only the IsTag flag of each item is examined. Example: items flagged True,
                    ' True never exit the loop and lead to a score of 0; True then False stops the
                    ' loop at the second item and leads to 100.
                    If Not myResults.IsTag Then
                        bIsIFCagarder = True
                        Exit For
                    End If
                Next
            End If

            ' Reached only with a non-empty list, so this branch covers the case where every item
            ' is a tag item, which is scored the same as an empty list.
            If Not bIsIFCagarder Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME, "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                'Finalement l'utilisateur a bien inséré un cadre
                result.Score = 100
                ' Leaving the Try here falls through to the final trace call tagged "Ok" and the
                ' Ok state below; the paths that score 0 return earlier with their own trace tag.
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw

        Catch ex As Exception

            Dim pioE As WindowsApplicationException

            'On crée une instance de l'exception personnalisée 
            pioE = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            pioE.ErrorNumber = CType(enuExceptionNumber.AU2x4401_Test_Error, Integer)

            Trace.TraceError("Error : " & pioE.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw pioE

        Finally

            ' Runs on every exit, including the early returns that score 0.
            pioPresentation = Nothing
            oCommon = Nothing
            arioResults = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME, "Ok")
        Return New ReadyState(ReadyState.enuReadyState.Ok)

    End Function

#End Region


#End Region


#Region "Test Complet"

    ''' <summary>
    ''' Undoes what the earlier phases set up, restoring settings from pioUserParameters and closing
    ''' files, and finally quits the application; any step returning a non-Ok state stops the
    ''' sequence and that state goes back to the caller.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Const THIS_METHODNAME As String = "TestComplete"

        TraceHelp.DebutTrace(Me.GetType.ToString, THIS_METHODNAME)

        Try

            ''''''''''''''''''''''''
            'Tâches de test complet
            ''''''''''''''''''''''''
            Dim rdystate As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' and template folders; if that closing fails its own state is returned, otherwise
                ' the original None is returned. Any other non-Ok state returns at once with
                ' nothing closed.
                If rdystate.ReadyState = ReadyState.enuReadyState.None Then
                    Dim rdystateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If rdystateClose.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                        Return rdystateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            '''''''''''''''''''''''''''''''''''''
            'Reactive les variables du fichier
            '''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ''''''''''''''''''''''''''''''''''''''''''
            'Ferme le document OF_ii_AA_MM_PP.pptx
            ''''''''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            ''''''''''''''''''''''''''''''''''''''
            'Controle si une autre présentation
            'est ouverte
            ''''''''''''''''''''''''''''''''''''''
            rdystate = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The steps keep this order: presentation settings are restored while the working file
            ' is still open, then the working file is closed, and application settings are
            ' restored only after CloseOtherFiles returns Ok, so a non-Ok result here leaves the
            ' application settings unrestored.
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            '''''''''''''''''''''''''''''''''''''
            'Reactive les variables de l'application
            '''''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ''''''''''''''''''''''''''''''''''''
            'Ferme les fichiers du dossier template
            'Ferme les fichiers du dossier output
            ''''''''''''''''''''''''''''''''''''
            rdystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This is the same closing call used in the None branch above; on success the
            ' application is quit through QuitAppForHiddenPresentation before the base
            ' TestComplete result is returned.
            If rdystate.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
                Return rdystate
            End If

            '''''''''''''''''''''''''''''''''
            'Quitte l'application 
            '''''''''''''''''''''''''''''''''
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw

        Catch ex As Exception

            Dim pioE As WindowsApplicationException

            'On crée une instance de l'exception personnalisée 
            pioE = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            pioE.ErrorNumber = CType(enuExceptionNumber.AU2x4401_TestComplete_Error, Integer)

            Trace.TraceError("Error : " & pioE.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)

            Throw pioE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, THIS_METHODNAME)
        Return MyBase.TestComplete

    End Function

#End Region


End Class
