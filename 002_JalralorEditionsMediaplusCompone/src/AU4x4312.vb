Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component


''' <summary>
''' One exercise step driven through PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. Each phase maps unexpected exceptions to its own number in enuExceptionNumber.
''' </summary>
Friend Class AU4x4312
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "
    ''' <summary>
    ''' Enumération des codes d'exception.
    ''' </summary>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Erreur durant le PreInit de la classe AU4x4312.
        ''' </summary>
        AU4x4312_PreInit_Error = 2005186

        ''' <summary>
        ''' Erreur durant le Init de la classe AU4x4312.
        ''' </summary>
        AU4x4312_Init_Error = 2005187

        ''' <summary>
        ''' Erreur durant le InitComplete de la classe AU4x4312.
        ''' </summary>
        AU4x4312_InitComplete_Error = 2005188

        ''' <summary>
        ''' Erreur durant le PreTest de la classe AU4x4312.
        ''' </summary>
        AU4x4312_PreTest_Error = 2005189

        ''' <summary>
        ''' Erreur durant le Test de la classe AU4x4312.
        ''' </summary>
        AU4x4312_Test_Error = 2005190

        ''' <summary>
        ''' Erreur durant le TestComplete de la classe AU4x4312.
        ''' </summary>
        AU4x4312_TestComplete_Error = 2005191

    End Enum
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Propriété présente dans toutes les classes qui permet d'identifier l'AU
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Filled in PreInit by SaveParamUser and handed back in TestComplete to RestoreParamUser.
    ''' It stays Nothing if PreInit returned early on the version check or failed before
    ''' SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Declared Shadows rather than Overrides, so code holding a base-class reference binds to
    ''' the base member, not this property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Méthodes "
    ''' <summary>
    ''' The version check comes first, and a non-Yes result is returned as is. In that case the
    ''' user settings are not saved and MyBase.PreInit is not called. The settings are saved
    ''' here, before Init changes DisplayCommentIndicator.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Débutde la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '*********************************************************
            'Vérification de la version
            '*********************************************************
            Dim ioResultVersion As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            'Si ce n'est pas oui, on sort 
            If ioResultVersion.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioResultVersion
            End If
            '*********************************************************

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde options utilisateur excel
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged and keeps its own
            ' ErrorNumber. Only other exceptions are wrapped with AU4x4312_PreInit_Error.
            ' Every phase of this class follows the same rule.
            Throw
        Catch ex As Exception
            Dim ioWinAppEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            ioWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4312_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", ioWinAppEx.ToString()))

            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioWinAppEx
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the version check returned Yes and no exception occurred.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the destination folder, opens and activates the copy, then
    ''' runs FinalTasks with the exercise folder under the personal folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioFi As FileInfos
        Dim ioFis As FolderInfos
        Dim ioBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ioFis = New FolderInfos
            ioFis.SourceFolder = Paths.SourceFilePath
            ' PreTest looks for the workbook at Paths.Item(Resources) combined with
            ' File_DestinationName_1. That folder and name must stay the same in both places,
            ' or PreTest will not find the copy.
            ioFis.DestinationFolder = Paths.Item(Resources)
            ioFi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFis.FileInfosList.Add(ioFi)
            ' The copy is made before Open, so the learner works on the copy in the
            ' destination folder and the source file is left as is.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFis)
            ioBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(ioFis.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes this copy the ActiveWorkbook that InitComplete saves and that
            ' Test reads its first sheet from.
            ioBook.Activate()
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not ioBook Is Nothing Then
                ' ActiveWindow here is the window of the workbook activated above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches Communes de fin
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ioWinAppEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ioWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4312_Init_Error
            Trace.TraceError(String.Concat("Error : ", ioWinAppEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioWinAppEx
        Finally
            ' These references are cleared on every exit path, including after an exception.
            ioBook = Nothing
            ioFi = Nothing
            ioFis = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Saves whichever workbook is active, expected to be the copy opened in Init. The Count
    ''' guard avoids calling Save when no workbook is open, since ActiveWorkbook is then
    ''' Nothing.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Sauvegarder s'il n'y a pas de blocage
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            ' Fin de trace en cas d'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ioWinAppEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ioWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4312_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", ioWinAppEx.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioWinAppEx
        End Try
        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioResultState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order, and the first non-Yes state is returned, skipping
        ' MyBase.PreTest. GetWorkBook fills ioBook by reference, so the checks that take
        ' ioBook must stay after it.
        Try

            '*********************************************************
            'Vérification de la version
            '*********************************************************
            ioResultState = My.Component.PreTest.CommonTasks(Resources)

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************


            My.Component.ApplicationManager.Activate()


            '*********************************************************
            'Vérifie si on est en mode modif ou simulation
            '*********************************************************
            ioResultState = My.Component.PreTest.IsInEditMode(Resources)

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************


            '*********************************************************
            'Récupère le bon Workbook
            '*********************************************************
            ioResultState = My.Component.PreTest.GetWorkBook(Resources, ioBook, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' ioBook is only guaranteed to be set once GetWorkBook has returned Yes.
                Return ioResultState
            End If
            '*********************************************************


            '*********************************************************
            'Vérifie si on est bien en mode hide
            '*********************************************************
            ioResultState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************


            '*********************************************************
            'Vérifie si le workbook est actif
            '*********************************************************
            ioResultState = My.Component.PreTest.IsWorkBookActive(Resources, ioBook)

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************


            '*********************************************************
            'Vérifie le nombre de feuille du fichier excel
            '*********************************************************
            ioResultState = My.Component.PreTest.IsSheetNumberOK(Resources, ioBook)

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************


            '*********************************************************
            'Vérifie le nom des feuilles du fichier excel
            '*********************************************************
            ioResultState = My.Component.PreTest.IsSheetsNameOK(Resources, ioBook, 0)

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************


            '*********************************************************
            'Vérifie le bon champs de saisie 
            '*********************************************************
            ioResultState = My.Component.PreTest.IsCommentOK(Resources, ioBook, 1, "N22")

            'Si ce n'est pas oui, on sort 
            If ioResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioResultState
            End If
            '*********************************************************

        Catch ex As WindowsApplicationException
            ' Fin de trace en cas d'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ioWinAppEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            ioWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4312_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ioWinAppEx.ToString()))

            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioWinAppEx
        Finally
            ' Clears the workbook reference on every exit, including the early returns above.
            ioBook = Nothing
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Always returns Yes when it finishes normally, whether the answer is right or wrong. The
    ''' grade travels only in result.Score and result.Message. result is replaced with a new
    ''' Result before anything else runs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioWSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This line runs before the Try, so a failure here is not wrapped with
        ' AU4x4312_Test_Error. It relies on the exercise copy being the active workbook, which
        ' PreTest checked with IsWorkBookActive.
        ioWB = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'attention il a des zones nommées avec le signe des seconds donc pour l'instant utilise du hard codé.
            ioWSheet = ioWB.Sheets(1)
            ' The empty print area is checked first so that a learner who set no print area
            ' gets response A rather than the generic wrong-range response B.
            If ioWSheet.PageSetup.PrintArea = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Returning from inside the Try still runs the Finally block, but it skips the
                ' final "Ok" trace.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The comparison is an exact string match against the absolute address
            ' "$A$1:$G$18". Any other text scores 0 with response B, including the same range
            ' written without dollar signs or a print area with extra ranges.
            If ioWSheet.PageSetup.PrintArea <> "$A$1:$G$18" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 only when both checks above pass, otherwise 0. No
            ' partial score exists.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' Fin de trace en cas d'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ioWinAppEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            ioWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4312_Test_Error
            Trace.TraceError(String.Concat("Error : ", ioWinAppEx.ToString()))

            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ioWinAppEx
        Finally
            'Fermeture des objets
            ioWB = Nothing
            ioWSheet = Nothing
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' The order is common tasks, edit-mode check, closing the working file, closing the other
    ''' files, restoring settings, then the final folder sweep. Each step that returns a state
    ''' ends the method when that state is not Yes.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '*********************************************************
            'Tâches Communes
            '*********************************************************
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'Si ce n'est pas oui, on sort 
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a No from CommonTasks triggers closing all files in the exercise
                ' folders. Any other non-Yes state is returned without closing anything.
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioReadyStateCloseAllFiles As Client.Plugin.Base.AssignedUnit.ReadyState

                    ioReadyStateCloseAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)

                    'Si ce n'est pas oui, on sort 
                    If ioReadyStateCloseAllFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin de la trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' If the closing fails, its own state is returned instead of the No
                        ' from CommonTasks.
                        Return ioReadyStateCloseAllFiles
                    End If
                End If


                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' After a successful close, the original No state is still returned, so
                ' MyBase.TestComplete is not reached.
                Return ioReadyState
            End If

            '*********************************************************
            'Vérifie si on est en mode modif ou simulation
            '*********************************************************
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)

            'Si ce n'est pas oui, on sort 
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returning here skips closing the files and restoring the user settings.
                Return ioReadyState

            End If

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '********************************************************
            'Fermetures des fichiers restants (s'il y en a)
            '********************************************************
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            'Si ce n'est pas oui, on sort 
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState

            End If

            'Restauration des paramètres utilisateurs (excel)
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' A last pass over the exercise and template folders runs after the restore. Its
            ' non-Yes state is returned in place of MyBase.TestComplete.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)

            'Si ce n'est pas oui, on sort 
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If


        Catch ex As WindowsApplicationException
            ' Fin de trace en cas d'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ioWinAppEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            ioWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4312_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", ioWinAppEx.ToString()))
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioWinAppEx

        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every step above returned Yes.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
