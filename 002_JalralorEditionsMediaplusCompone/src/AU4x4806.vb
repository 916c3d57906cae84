Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common

''' <summary>
''' Each grading phase traces its entry and exit, converts unexpected exceptions to
''' WindowsApplicationException with a phase-specific number, and returns the base ReadyState
''' when it succeeds.
''' </summary>
Friend Class AU4x4806
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations des variables"

    ''' <summary>
    '''   Déclaration des variables
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Properties Component.Manager Interface"

    ''' <summary>
    '''   GUID de déclaration de l'unité affectée
    ''' </summary>
    ''' <value></value>
    Overrides ReadOnly Property [Guid]() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Work on Paths defined in Manager
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' This shadows the base Paths and casts the base field pioPaths. The CType throws
            ' if the field holds an object that is not a Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' The value is stored in the base field, so base class code sees the same Paths
            ' object.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes d'interface de ComponentManager"

    ''' <summary>
    '''   Phase de pré initialisation de l'AU
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' On an early non-Ok return, SaveParamUser is not called and pioUserParameters keeps
        ' its previous value. TestComplete later restores from this field.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        'Vérification de la validité de l'application
        Try

            'Test de la validité de l'application
            Dim prsState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            'Validation du test
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retour de la structure prsState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'Retour de la fonction avec la structure
                Return prsState
            End If

            'Lancement des tâches communes à tous les points
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName)

            'Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(MyBase.Resources, Paths.SourceFilePath)

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Exceptions already of type WindowsApplicationException are rethrown unchanged,
            ' which keeps their own ErrorNumber. Any other exception is wrapped here with the
            ' phase's number and traced.
            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_PreInit_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myExcept

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when validation returned Ok and no exception occurred.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    '''   Phase d'initialisation de l'AU
    '''   Copie des fichiers nécessaire à la réalisation du TP
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim fdiCopy As FileInfos = Nothing
        Dim DirInfo As FolderInfos = Nothing
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Init classe FolderInfos
            DirInfo = New FolderInfos
            DirInfo.SourceFolder = Paths.SourceFilePath
            DirInfo.DestinationFolder = Paths.TemplateFolder(Resources)
            fdiCopy = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), _
                            MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is copied, and Test looks for the copy under the
            ' File_DestinationName_1 name in the template folder.
            DirInfo.FileInfosList.Add(fdiCopy)

            'Copie des fichiers
            FileSystem.FileCopy(DirInfo)

            'Ajout d'un classeur dans le cas ou aucun classeur n'existe
            If My.Component.ApplicationManager.Application.Workbooks.Count = 0 Then
                ' A workbook is added only when none is open. oWorkBook therefore stays
                ' Nothing whenever a workbook already existed.
                oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Add()
                oWorkBook.Activate()
            End If

            'Initialisation
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            'Affichage
            If Not oWorkBook Is Nothing Then
                ' The window is maximised only when a workbook was added above, which has just
                ' been activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches obligatoires
            My.Component.Init.FinalTasks(MyBase.Resources, _
                                         Paths.SourceFilePath, _
                                         System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_Init_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Throw myExcept

        Finally

            oWorkBook = Nothing
            fdiCopy = Nothing
            DirInfo = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    '''   Phase de post initialisation de l'AU
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_InitComplete_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myExcept

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    '''   Phase de pré test de l'AU
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim prsState As Client.Plugin.Base.AssignedUnit.ReadyState = Nothing
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tâches communes de pré test sur les classeurs ouverts
            prsState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            'Validation du résultat
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retour de la structure ReadyState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsState
            End If
            'On active l'application
            My.Component.ApplicationManager.Activate()
            ' IsInEditMode is checked after the application is activated. Any non-Ok state is
            ' handed back without running the base PreTest.
            prsState = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            'Si necessaire de savoir si le document et en mode edition alors
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retour de la structure ReadyState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prsState
            End If

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_PreTest_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myExcept

        Finally

            oWorkBook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    '''   Phase de test de l'AU 
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' result is replaced before the Try, so the caller always receives a new Result, even
        ' when an exception is thrown.
        Dim blnOK As Boolean = False
        Dim docCreator As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim i As Integer = 0
        Dim strCreatorPath As String = ""

        'Initialisation du résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Chemin du document
            strCreatorPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.TemplateFolder(Resources), _
                                                                               MyBase.Resources.GetStringValue("File_DestinationName_1")))
            'On verifie si le classeur existe
            If Not System.IO.File.Exists(strCreatorPath) Then
                ' A failed check is a graded outcome and not an error. Each failing branch
                ' sets score 0 with its own message and still returns Ok, so the later checks
                ' are skipped.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                'Retour Normal
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Parcour de tous les classeurs ouverts 
            For i = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                'Test le chemin de chaque fichier
                If (My.Component.ApplicationManager.Application.Workbooks.Item(i).FullName.ToLower() = strCreatorPath.ToLower()) Then
                    ' Both paths are lowered before comparing, so the match ignores case.
                    ' GetFullPath has normalised the expected path. The Workbooks collection
                    ' is indexed from 1.
                    blnOK = True
                    'On recupere le classeur de l'exercice
                    docCreator = My.Component.ApplicationManager.Application.Workbooks.Item(i)
                    ' The first open workbook whose path matches is the one graded.
                    Exit For
                End If
            Next

            'Si le docCreator n'est pas trouver alors on envoit un message d'erreur        
            If blnOK = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                'Retour Normal
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test du nombre de feuilles 
            If docCreator.Sheets.Count <> 1 Then
                ' The sheet count is checked before the comment and fill checks. With exactly
                ' one sheet, ActiveSheet and Sheets(1) are the same worksheet, so the next two
                ' checks inspect the same sheet.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                'Retour Normal
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test si le commentaire a été modifié
            If DirectCast(DirectCast(docCreator.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Range("K50", Type.Missing), Microsoft.Office.Interop.Excel.Range).NoteText(Type.Missing, Type.Missing, Type.Missing) <> MyBase.Resources.GetStringValue("Comment_General") Then
                ' Reached when the note text read from K50 differs from the Comment_General
                ' resource. This case returns the same message as a wrong sheet count.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                'Retour Normal
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test les modifications
            If ModifOK(DirectCast(docCreator.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)) = False Then
                ' Reached when ModifOK finds a fill colour in C20:G24 that does not match.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                'Retour Normal
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tout est fait sans erreur, c'est donc un réussite
            result.Score = 100
            ' Score 100 is set only after every earlier check has passed in order: file
            ' exists, workbook open, one sheet, note unchanged, fills correct.
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_Test_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Throw myExcept

        Finally

            ' This drops only this method's reference to the workbook. The workbook itself
            ' stays open in Excel until TestComplete closes it.
            docCreator = Nothing

        End Try

        'Retour Normal
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    '''   Phase de post test de l'AU 
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Lancement des tâches communes à tous les points
            Dim prsState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            'Test le résultat
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermeture de tous les fichiers et dossiers de l'exercice dans le cas ou l'utilisateur est en mode édition
                If prsState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture des fichiers de l'exercice
                    Dim prsStateWork As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    'Test le résultat de la function de fermeture
                    If prsStateWork.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Retour de la structure ReadyState
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' When the common tasks report that the user is in edit mode, the
                        ' exercise files are closed first. A failure to close takes precedence
                        ' over the edit-mode state.
                        Return prsStateWork
                    End If
                End If
                'Retour de la structure ReadyState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok state from the common tasks ends the phase here, so none of the
                ' closing or restoring steps below run.
                Return prsState
            End If

            'Si necessaire de savoir si le document et en mode edition alors
            prsState = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retour de la structure ReadyState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The edit-mode check is repeated after the common tasks. A non-Ok result
                ' stops the phase before any file is closed.
                Return prsState
            End If

            'Fermeture du fichier courant
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            'Fermeture des nouveaux fichiers
            My.Component.TestComplete.CloseNewFiles()

            'Fermeture des fichiers non enregistrés
            prsState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            'Test le résultat de la function de fermeture
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retour de la structure ReadyState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' An early return here leaves the user parameters unrestored and the exercise
                ' folders open.
                Return prsState
            End If

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Fermeture de tous les fichiers et dossiers de l'exercice
            prsState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            'Test le résultat de la function de fermeture
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retour de la structure ReadyState
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The user parameters are restored only after the working, new and unsaved
                ' files have been closed. The exercise folders are closed last.
                Return prsState
            End If

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_TestComplete_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myExcept

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes privées"

    ''' <summary>
    '''   Vérfication de document 
    ''' </summary>
    ''' <param name="oSheet">Object feuille Excel </param>
    ''' <returns>True si c'est ok sinon False</returns>
    Private Function ModifOK(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean

        ' The method reads fill colours only and never changes the sheet.
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim intCpt1 As Integer
        Dim intCpt2 As Integer

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifOK")

        ' The block C20:G24 is five columns by five rows, so 25 cells are read. Row indices
        ' are relative to the block, so odd indices 1, 3 and 5 are sheet rows 20, 22 and 24,
        ' and even indices 2 and 4 are rows 21 and 23. Each cell's fill colour must equal the
        ' fixed value set for its row parity.
        Try

            'Plage contenant les cellules
            oRange = oSheet.Range("C20:G24")
            'Parcour des colonnes
            For intCpt1 = 1 To oRange.Columns.Count

                'Parcour des lignes
                For intCpt2 = 1 To oRange.Rows.Count

                    'Test si c'est une ligne impaire
                    If intCpt2 Mod 2 <> 0 Then
                        'Test si la cellule est remplie de la bonne couleur
                        If Convert.ToInt32(DirectCast(oRange.Cells.Item(intCpt2, intCpt1), Microsoft.Office.Interop.Excel.Range).Interior.Color) <> 15726063 Then
                            ' The check stops at the first cell whose colour differs. One
                            ' wrong cell fails the whole block, and the remaining cells are
                            ' not read.
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifOK", "False")
                            Return False
                        End If
                    Else
                        'Test si la cellule est remplie de la bonne couleur
                        If Convert.ToInt32(DirectCast(oRange.Cells.Item(intCpt2, intCpt1), Microsoft.Office.Interop.Excel.Range).Interior.Color) <> 14674911 Then
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifOK", "False")
                            Return False
                        End If
                    End If

                Next

            Next

        Catch ex As Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifOK")
            Throw

        Catch ex As Exception

            Dim myExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction ModifOK du point : " & Me.GetType.ToString, ex)

            myExcept.ErrorNumber = enuExceptionNumber.AU4x4806_ModifOK_Error

            Trace.TraceError("Error : " & myExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifOK")
            Throw myExcept

        Finally

            oRange = Nothing

        End Try

        ' True is reached only after all 25 cells match their expected colour.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifOK", "True")
        Return True

    End Function

#End Region

#Region "Enumération des erreurs"
    ''' <summary>
    '''   Enumération des erreurs
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The later members take consecutive values from this base: Init is 2005655,
        ''' InitComplete is 2005656, PreTest is 2005657, Test is 2005658, TestComplete is
        ''' 2005659 and ModifOK is 2005660. Inserting or reordering a member shifts every number
        ''' after it.
        ''' </summary>
        AU4x4806_PreInit_Error = 2005654
        AU4x4806_Init_Error
        AU4x4806_InitComplete_Error
        AU4x4806_PreTest_Error
        AU4x4806_Test_Error
        AU4x4806_TestComplete_Error
        AU4x4806_ModifOK_Error
    End Enum
#End Region


End Class
