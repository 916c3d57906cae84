' Runs one Word-based unit through the lifecycle stages its base manager defines: PreInit, Init,
' InitComplete, PreTest and TestComplete, each overriding the base version and ending by returning
' the base result. PreInit checks that Word is installed, empties the template folder and stores
' the application settings in pioUserParameters. Init copies the source file into the working and
' template folders, opens the working copy in Word and records the document settings. PreTest
' checks that document and its bookmark, and TestComplete restores both sets of settings and
' closes files. Because the shared pioUserParameters field is filled in PreInit, that stage must
' run before Init and TestComplete.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports System.IO

Friend Class AU3x4215
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each value becomes the ErrorNumber of the wrapper exception built in the catch-all block of
    ''' the matching stage, so a caller can tell which stage failed from the number alone.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4215_PreInit_Error = 2021490
        AU3x4215_Init_Error = 2021492
        AU3x4215_InitComplete_Error = 2021494
        AU3x4215_PreTest_Error = 2021495
        AU3x4215_Test_Error = 2021496
        AU3x4215_TestComplete_Error = 2021497
    End Enum

    ''' <summary>
    ''' Set by SaveParamApplication in PreInit, passed to SaveParamDocument in Init, then read by
    ''' RestoreParamDocument and RestoreParamApplication in TestComplete; it stays Nothing if
    ''' PreInit returns early because Word is missing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#End Region

#Region "Traitements"

#Region "Constructeur"

#End Region

    ''' <summary>
    ''' Shadows the base member with a type from the Word component; the object it returns gives the
    ''' working folder through Paths(Me.Resources) and the template folder through FullTemplatePath.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Etape 1 - Préinit"

    ''' <summary>
    ''' Etape 1 - Préinit : 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit from this method, whether an early return, a rethrow or normal completion,
        ' calls FinTrace once to match this DebutTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim leRetour As AssignedUnit.ReadyState

            'Vérification que les applications nécessaires à la bonne marche de la PU sont installées (Word)
            leRetour = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Any state other than Ok is handed back unchanged, so the template folder is not
            ' emptied, no settings are saved and the base PreInit is skipped.
            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si une application est manquante 
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return leRetour

            End If

            'Vide le répertoire du template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            'Traitements communs
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException

            ' A WindowsApplicationException is rethrown with a bare Throw, which keeps its stack
            ' trace and the error number it already carries.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the original as inner exception, tagged with the
            ' PreInit number and written to the trace before it is thrown.
            Dim Out As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            Out.ErrorNumber = enuExceptionNumber.AU3x4215_PreInit_Error
            Trace.TraceError("Error : " & Out.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw Out

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Etape 2 - Init"

    ''' <summary>
    ''' Etape 2 - Init : Copie du fichier fourni
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Declared outside the outer Try so the Finally block can clear them on every path.
        Dim theFolderInfos As FolderInfos
        Dim theFileInfos As FileInfos
        Dim theFolderInfos2 As FolderInfos
        Dim theDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Try

                ' The first copy lists one file, so it copies File_SourceName_1 from the source
                ' folder into the working folder under the name File_DestinationName_1.
                theFolderInfos = New FolderInfos()
                theFolderInfos.SourceFolder = Paths.SourceFilePath()
                theFolderInfos.DestinationFolder = Paths(Me.Resources)
                theFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

                theFolderInfos.FileInfosList.Add(theFileInfos)
                FileSystem.FileCopy(theFolderInfos)

                ' The second copy targets the template folder and adds no FileInfos entry, unlike
                ' the first.
                theFolderInfos2 = New FolderInfos()
                theFolderInfos2.SourceFolder = Paths.SourceFilePath()
                theFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Me.Resources)

                FileSystem.FileCopy(theFolderInfos2)

                'Ouverture du document contenant le texte a modifier

                theDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(theFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

                ' The document opened just above is the working copy; its path uses the same
                ' DestinationFolder and File_DestinationName_1 as the first copy, not the source
                ' file.
                theDocument.Activate()

                If Not theDocument Is Nothing Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                'Sauvegarde des paramètres utilisateur du document
                My.Component.Init.SaveParamDocument(pioUserParameters)

                'Traitements communs
                My.Component.Init.FinalTasks(Me.Resources, Paths)

            Catch ex As Common.Exceptions.WindowsApplicationException

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw

            Catch ex As Exception

                Dim Out As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                Out.ErrorNumber = enuExceptionNumber.AU3x4215_Init_Error
                Trace.TraceError("Error : " & Out.ToString())

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw Out

            End Try

        Finally

            ' Only the local references are released here; the document stays open in Word for
            ' PreTest and TestComplete to use.
            theFolderInfos = Nothing
            theFileInfos = Nothing
            theFolderInfos2 = Nothing
            theDocument = Nothing

        End Try

        ' Reached only when no exception escaped, because both catch blocks rethrow.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "Etape 2a - InitComplete" 'Réservé à l'environnement de Test

    ''' <summary>
    ''' Etape 2b - InitComplete : Tasks specific to the execution environment
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The save must stay the only work done in this stage, as the existing comment requires.
        Try

            'Sauvegarde du document avant pré-test
            'Cela permet de corriger certains bugs de mises en passe 
            'Aucun autre traitement ne doit avoir lieu ICI

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The Count check matters because Word raises an error when ActiveDocument is read
                ' while no document is open; with zero documents nothing is saved.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim Out As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            Out.ErrorNumber = enuExceptionNumber.AU3x4215_InitComplete_Error
            Trace.TraceError("Error : " & Out.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw Out

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Etape 3 - Pretest"

    ''' <summary>
    ''' Etape 3 - Pretest : 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Starts as Nothing and is passed to GetDocument with the working-copy path; the same
        ' variable is then given to IsDocumentActive and IsBookmarkOK.
        Dim theDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim leRetour As AssignedUnit.ReadyState

            'Tasks common to the activities of Intialization and Test
            leRetour = My.Component.PreTest.CommonTasks(Me.Resources())

            ' The checks run in a fixed order (common tasks, Word activation, document lookup,
            ' active check, bookmark check), and the first state that is not Ok is returned at
            ' once, skipping the checks after it and the base PreTest.
            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return leRetour
            End If

            'Activates the Word Application
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as the Init open path, from the working folder and
            ' File_DestinationName_1, so it points to the same copy that Init opened.
            leRetour = My.Component.PreTest.GetDocument(Me.Resources, theDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return leRetour
            End If

            'Check if the document is active
            leRetour = My.Component.PreTest.IsDocumentActive(Me.Resources(), theDocument)

            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return leRetour
            End If

            'Récupérabilité
            Dim aTabBookMarkToCheck(0) As String
            ' The array holds exactly one element, index 0, so only bookmark e01 is checked; to
            ' check more names, enlarge the array and fill the new slots.
            aTabBookMarkToCheck(0) = "e01"

            'BOOKMARK

            leRetour = My.Component.PreTest.IsBookmarkOK(Me.Resources, theDocument, aTabBookMarkToCheck)

            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return leRetour
            End If

            'BOOKMARK
            'Fin récupérabilité
        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim Out As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            Out.ErrorNumber = enuExceptionNumber.AU3x4215_PreTest_Error
            Trace.TraceError("Error : " & Out.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw Out

        Finally

            ' Only the reference is cleared; the document is left open in Word.
            theDocument = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "Etape 4 - TestComplete"

    ''' <summary>
    ''' Etape 4 - TestComplete
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim leRetour As AssignedUnit.ReadyState

            'Ferme les documents ouverts par la PU et enregistre les modifications
            leRetour = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' When CommonTasks is not Ok, a None state also closes files in the working and
            ' template folders. For example, if CommonTasks gives None and the close step gives
            ' Ok, the method returns None; if the close step fails, its state is returned instead.
            ' In both cases the settings are not restored.
            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If leRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Ferme les documents ouverts dans les répertoires de travail
                    Dim leRetourFermeture As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If leRetourFermeture.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return leRetourFermeture
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return leRetour

            End If

            'Restauration des paramètres utilisateur du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Ferme le fichier utilisé
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme les documents créés si le fichier oublié
            leRetour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Up to here, document settings were restored before the working file (index 1) was
            ' closed; application settings are restored only after CloseOtherFiles reports Ok.
            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return leRetour
            End If

            'Restauration des paramètres utilisateur de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme les documents ouverts dans les répertoires de travail
            leRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)

            ' The final close of working and template folder files happens after both restores,
            ' and a state other than Ok here still skips the base TestComplete.
            If leRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return leRetour
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            ' Other exceptions are wrapped with the TestComplete number, so a failure during
            ' restore or close shows up as this stage's error.
            Dim Out As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            Out.ErrorNumber = enuExceptionNumber.AU3x4215_TestComplete_Error
            Trace.TraceError("Error : " & Out.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw Out

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete runs only after every close and restore step above has succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Etape 5 - UnInit"

#End Region

#End Region

End Class
