''' <summary>
'''     AssignedUnit n° 3.4801.
''' </summary>
Class AU3x4801
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "ExceptionNumber Enum"

    ''' <summary>
    ''' Error codes attached to the WindowsApplicationException that a phase raises when it wraps an
    ''' unexpected exception. The values are consecutive and each catch block below uses the one for
    ''' its own phase, so a logged number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4801_PreInit_Error = 2021732
        AU3x4801_Init_Error = 2021733
        AU3x4801_InitComplete_Error = 2021734
        AU3x4801_PreTest_Error = 2021735
        AU3x4801_Test_Error = 2021736
        AU3x4801_TestComplete_Error = 2021737
    End Enum

#End Region

#Region "Proptiétés Privé"

    ''' <summary>
    ''' Holds the user options captured by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamDocument, and TestComplete hands them back to RestoreParamDocument and
    ''' RestoreParamApplication. PreInit must therefore run before those phases, or they receive
    ''' Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' The view type Test expects. The test scores zero unless the active window's view type equals
    ''' this print-layout value.
    ''' </summary>
    Dim lView As Microsoft.Office.Interop.Word.WdViewType = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

    ''' <summary>
    ''' Typed access to the base-class field pioPaths. The getter casts with CType, so if another
    ''' type was stored there, reading the property throws an InvalidCastException. The setter
    ''' writes the same shared field.
    ''' </summary>
    Protected Property Paths() As Word.Component.Paths
        Get
            Return CType(pioPaths, Word.Component.Paths)
        End Get
        Set(ByVal value As Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes Publiques"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Méthodes Friend"

    ''' <summary>
    ''' Réalise le contrôle de prérequis permettant de déterminer 
    ''' si les ressources requises pour le test sont disponibles sur le poste ou si
    ''' l'utilisateur à les droits suffisants pour permettre l'exécution du test.
    ''' </summary>
    ''' <returns>
    ''' Un enum EnuReadyState permettant d'identifier l'état de
    ''' préparation de la machine à tester.
    ''' </returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from each phase calls FinTrace before leaving: a normal return, an early
        ' not-ready return and a rethrow. Each DebutTrace is therefore paired with exactly one end
        ' trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Si l'application Word n'est pas installée --> arret du test
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A state other than Ok is returned as it is, before the template folder is emptied or
            ' the options are saved. Nothing on the machine is touched when this check fails.
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            'suppression du contenu du dossier Template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Appel de tâches effectuées à l'ouverture de chaque AU dans 
            '  l'application testée.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Récupération des options utilisateurs actuelles 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown without
            ' wrapping. It keeps its own error number and stack trace; any other exception falls
            ' through to the next handler.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception and tagged
            ' with this phase's error number. It is logged through Trace and then thrown, so
            ' callers see a single exception type.
            Dim lex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU3x4801_PreInit_Error
            Trace.TraceError("Error : " & lex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the final ready state then comes from the base
        ' class implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialise l'environement de l'AU.
    ''' </summary>
    ''' <returns>
    ''' Un enum EnuReadyState permettant d'identifier l'état de
    ''' préparation de la machine à tester.
    ''' </returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside the Try so the Finally block can clear the reference whether or not the
        ' document was opened.
        Dim lDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim lFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim lsourceFile As Client.Plugin.Base.Component.FolderInfos
        Dim lTemplateFile As Client.Plugin.Base.Component.FolderInfos
        Try

            ' The first copy takes the file named by the resource File_SourceName_1 from the
            ' source folder into the working folder given by Paths(Resources), under the name
            ' File_DestinationName_1.
            lsourceFile = New Client.Plugin.Base.Component.FolderInfos
            lsourceFile.SourceFolder = Paths.SourceFilePath
            lsourceFile.DestinationFolder = Paths(Resources)
            lFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            lsourceFile.FileInfosList.Add(lFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(lsourceFile)

            ' Unlike the first copy, no entry is added to FileInfosList before copying. It uses
            ' the same source folder and targets the template folder that PreInit emptied.
            lTemplateFile = New Client.Plugin.Base.Component.FolderInfos
            lTemplateFile.SourceFolder = Paths.SourceFilePath
            lTemplateFile.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(lTemplateFile)

            ' The copy in the working folder is opened, not the source file. It uses the same
            ' folder and destination name as the first copy, and PreTest rebuilds that same path
            ' to find the document again.
            With My.Component.ApplicationManager.Application.Documents
                lDocument = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lsourceFile.DestinationFolder, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            End With
            lDocument.Activate()
            If Not lDocument Is Nothing Then
                '... agrandissement de la fenètre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            ' Runs after the document is open, with the options saved in PreInit.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU3x4801_Init_Error
            Trace.TraceError("Error : " & lex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lex
        Finally
            ' Clearing the locals in Finally drops the references to the Word document and to the
            ' copy descriptors on every exit path, including after an exception.
            lsourceFile = Nothing
            lFileInfos = Nothing
            lTemplateFile = Nothing
            lDocument = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Confirms the working copy is still usable before scoring. In order it runs the common tasks,
    ''' fetches the document at the working path built as in Init, checks that the document is
    ''' active, and then checks its bookmarks. The first non-Ok state is returned at once and the
    ''' later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Activation de l'application testée
            My.Component.ApplicationManager.Activate()

            'Récupération du document
            lReadyState = My.Component.PreTest.GetDocument(Resources, lDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            lReadyState = My.Component.PreTest.IsDocumentActive(Resources, lDocument)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' The three bookmark names passed to IsBookmarkOK with the document fetched above.
            Dim lBookmarks() As String = New String() {"e01", "e02", "e03"}

            lReadyState = My.Component.PreTest.IsBookmarkOK(Resources, lDocument, lBookmarks)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU3x4801_PreTest_Error
            Trace.TraceError("Error : " & lex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lex
        Finally
            lDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Réalise le test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' When no exception occurs, Test returns an Ok state even if the user failed. The outcome
        ' travels in result.Score, either 0 or 100, and in result.Message, which holds the
        ' resource text to display.
        Dim lDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result replaces whatever the caller passed in ByRef, so the caller's original
        ' object is left untouched.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        lDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' The checks run in a fixed order and the first one that fails sets the message. An
            ' open print preview gives Html_Response_B and hidden page boundaries give
            ' Html_Response_A. A view other than print layout, or a zoom showing several pages,
            ' gives Html_Response_B.
            If My.Component.ApplicationManager.Application.PrintPreview = True Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test sur quelque points sur ce type d'AU (à faire selon les cas d'AU)
            If My.Component.ApplicationManager.Application.ActiveWindow.View.DisplayPageBoundaries = False Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Compares against the field lView. Any layout other than print layout fails here,
            ' even if page boundaries are shown.
            If My.Component.ApplicationManager.Application.ActiveWindow.View.Type <> lView Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' VB evaluates And before Or, so the condition reads (PageColumns > 1 And PageColumns
            ' <> 99) Or (PageRows > 1 And PageRows <> 99). All four comparisons run, because And
            ' and Or do not short-circuit. For example, columns 2 with rows 1 makes the left side
            ' true and fails. Columns 1 with rows 1, or columns 99 with rows 1, leaves both sides
            ' false and passes.
            If My.Component.ApplicationManager.Application.ActiveWindow.View.Zoom.PageColumns > 1 And My.Component.ApplicationManager.Application.ActiveWindow.View.Zoom.PageColumns <> 99 Or My.Component.ApplicationManager.Application.ActiveWindow.View.Zoom.PageRows > 1 And My.Component.ApplicationManager.Application.ActiveWindow.View.Zoom.PageRows <> 99 Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when none of the four checks above returned, which is the single path
            ' to a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU3x4801_Test_Error
            Trace.TraceError("Error : " & lex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lex
        Finally
            lDocument = Nothing
        End Try

        ' Only the success path traces "Ok". The failing branches trace the name of the response
        ' resource they used instead.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Nettoyage des objets en mémoire, des droits créés
    ''' , ...etc lors du test.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Undoes the test in a set order. It restores the document options and closes the tested
        ' file, then closes any other documents. It then restores the application options saved in
        ' PreInit and finally closes the files in the working and template folders.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Appel de tâches effectuées à l'ouverture de chaque AU dans 
            '  l'application testée.
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from the common tasks ends the cleanup early, so the user's options
            ' are not restored. Only when that state is None are the files in the working and
            ' template folders closed first. A failure from that closing is returned in place of
            ' None.
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture des fichiers créés par l'utilisateur pendant le test (dans le dossier Jalralor ou Template)
                    'Récup numero erreur
                    Dim lReadyStateInter As Client.Plugin.Base.AssignedUnit.ReadyState
                    lReadyStateInter = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If lReadyStateInter.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lReadyStateInter
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            'Restitution des options utilisateurs antérieures au Test 
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)


            'Fermeture du document testé
            My.Component.TestComplete.CloseWorkingFile(Resources, 1) 'le 1 correspond à la position indiquée dans le fichier xml des Files si 2 fichier différents

            'fermeture de tous les autres documents
            lReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the other documents fails, the method returns before
            ' RestoreParamApplication runs. The application-level options then stay as the test
            ' left them, and the folders are not cleaned.
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            'Restitution des options utilisateurs antérieures au Test 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Supression des fichier du dossier Jalralor et template
            lReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Last cleanup step. Its failure state is returned to the caller, and on success the
            ' base class supplies the result.
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU3x4801_TestComplete_Error
            Trace.TraceError("Error : " & lex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every restore and close step above succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
