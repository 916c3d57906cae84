' Drives one assigned unit built on an Excel workbook through the plugin base class's lifecycle
' stages. Each override does its own work and then returns the base implementation's state.
' PreInit saves the user's parameters into a field, Init copies the source workbook into a working
' folder and opens the copy, and InitComplete saves it. PreTest runs a chain of checks that stops
' at the first non-ok ReadyState, Test awards full marks, and TestComplete closes files and
' restores the saved parameters. Every stage rethrows WindowsApplicationException unchanged and
' wraps any other exception in one that names the concrete type.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports CompMPOffice = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports CompMPOfficePath = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
Imports OExcel = Microsoft.Office.Interop.Excel
Imports ExcelApp = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager
Imports System.IO
Imports mdl = Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Exceptions


Friend Class _AUModel
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' PreInit fills this field and TestComplete hands it to RestoreParamUser, so PreInit must run
    ''' on the same instance first; otherwise Nothing is passed.
    ''' </summary>
    Dim pioUserParameters As UserParameters
    ''' <summary>
    ''' Shadows the base Paths with a typed view of the same pioPaths field. The getter uses CType,
    ''' so if pioPaths holds an object that is not a CompMPOfficePath, every read throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As CompMPOfficePath
        Get
            Return CType(pioPaths, CompMPOfficePath)
        End Get
        Set(ByVal Value As CompMPOfficePath)
            pioPaths = Value
        End Set
    End Property
    Friend Enum enuExceptionNumber
        A_Supprimer = &H1
    End Enum

    Sub New()
    End Sub
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' The common tasks and the parameter save both sit inside the Try, so a failure in either ends
    ''' the stage before MyBase.PreInit is reached.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Tache pre initialisation classique (fermeture des instance, des autorisation ...)
            CompMPOffice.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Sauvegarde du paramétrage de l'utilisateur
            pioUserParameters = CompMPOffice.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As mdl.WindowsApplicationException
            ' An exception that is already the application's own type is rethrown with Throw,
            ' keeping its stack trace, instead of being wrapped a second time by the general
            ' handler below.
            Throw
        Catch ex As Exception
            Throw New mdl.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
        End Try
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' The file is copied first and then opened from the destination folder, so later stages work
    ''' on the copy and never on the source file.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim WorkBook As OExcel.Workbook = Nothing
        Dim FilesInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            'Instanciation des classes FileInfos et FolderrInfos
            FoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            'Copie du fichier dans le lieu de travail
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder. PreTest and TestComplete build their paths
            ' with the same expression, so all three agree on where the copy lands.
            FoldersInfos.DestinationFolder = Paths(Resources)
            ' The source and destination names come from separate resource keys, so the copy can
            ' carry a different name. The open call below and PreTest both rebuild the path from
            ' File_DestinationName_1.
            FilesInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FilesInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)
            'Ouverture du classeur 
            WorkBook = ExcelApp.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the workbook makes it the ActiveWorkbook. The maximise step uses
            ' ActiveWindow and InitComplete saves ActiveWorkbook, so both depend on this call.
            WorkBook.Activate()
            ' On desactive l'affichage des commentaires
            ExcelApp.Application.DisplayCommentIndicator = OExcel.XlCommentDisplayMode.xlNoIndicator
            'Le classeur est agrandi 
            If WorkBook IsNot Nothing Then
                ExcelApp.Application.ActiveWindow.WindowState = OExcel.XlWindowState.xlMaximized
            End If
            'Taches finales d'initialisation
            CompMPOffice.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As mdl.WindowsApplicationException
            Throw
        Catch ex As Exception
            Throw New mdl.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
        Finally
            ' This only drops the local references. Nothing is closed here, so the workbook stays
            ' open in Excel for the later stages.
            WorkBook = Nothing
            FilesInfos = Nothing
            FoldersInfos = Nothing
        End Try

        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Saves whichever workbook is active, which right after Init is the copied one. If no workbook
    ''' is open, the save is skipped and the base state is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Enregistrement du classeur
            If ExcelApp.Application.Workbooks.Count > 0 Then
                ExcelApp.Application.ActiveWorkbook.Save()
            End If
        Catch ex As mdl.WindowsApplicationException
            Throw
        Catch ex As Exception
            Throw New mdl.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
        End Try
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' The checks run in a fixed order and each returns a ReadyState. The first one that isn't ok
    ''' is returned at once and the later checks never run. For example, if IsInEditMode fails,
    ''' GetWorkBook is never called.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim WorkBook As OExcel.Workbook = Nothing
        Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            'Tache pre test classique (vérification de la présence d.office, de la version d.office, du mode encapsulé ...)
            ReadyState = CompMPOffice.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ' Excel is activated only after the common checks pass, and before the edit-mode and
            ' workbook checks.
            ExcelApp.Activate()
            ReadyState = CompMPOffice.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ' The path is the same working copy that Init opened. WorkBook is Nothing before this
            ' call, and the checks below pass whatever it holds afterwards.
            ReadyState = CompMPOffice.PreTest.GetWorkBook(Resources, WorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ReadyState = CompMPOffice.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ReadyState = CompMPOffice.PreTest.IsWorkBookActive(Resources, WorkBook)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ReadyState = CompMPOffice.PreTest.IsSheetNumberOK(Resources, WorkBook)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ReadyState = CompMPOffice.PreTest.IsSheetsNameOK(Resources, WorkBook, 0)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            ReadyState = CompMPOffice.PreTest.IsCommentOK(Resources, WorkBook, 1, "A1")
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
        Catch ex As mdl.WindowsApplicationException
            Throw
        Catch ex As Exception
            Throw New mdl.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
        Finally
            WorkBook = Nothing
        End Try

        ' This line is reached only when every check above returned ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Any call that gets this far sets Score to 100 and the HtmlWellDone message. A fresh Result
    ''' replaces whatever the caller passed in through ByRef, and a new ok state is returned instead
    ''' of the base result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wb As OExcel.Workbook = Nothing

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        wb = ExcelApp.Application.ActiveWorkbook
        Try
            ' Toast de réussite
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As mdl.WindowsApplicationException
            Throw
        Catch ex As Exception
            Throw New mdl.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
        Finally
            wb = Nothing
        End Try
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok)
    End Function
    ''' <summary>
    ''' Cleanup runs in order: common tasks, edit-mode check, closing the working file, closing
    ''' other files, restoring user parameters, then closing everything in the working and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            'Tache test complete classique (fermeture des autres instance office, remise en état du paramétrage utilisateur...)
            ReadyState = CompMPOffice.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                ' A None state from the common tasks still triggers a close of every file in the
                ' working and template folders. If that close fails, its own state is returned;
                ' otherwise the original None is returned.
                If ReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    ReadyState2 = CompMPOffice.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                        Return ReadyState2
                    End If
                End If
                ' Any other non-ok state from the common tasks is returned without closing or
                ' restoring anything.
                Return ReadyState
            End If
            ' No file is closed while this edit-mode check fails.
            ReadyState = CompMPOffice.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            'Fermeture de la feuille de travail  du classeur modèle
            CompMPOffice.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermeture des autre fichiers ouvert
            ReadyState = CompMPOffice.TestComplete.CloseOtherFiles(Resources)
            ' Parameters are restored only after the other files close successfully, so a failure
            ' here leaves the user's settings as the unit left them.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If
            'Remise en etat du paramétrage utilisateur
            CompMPOffice.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'Fermeture des fichiers ouvert
            ReadyState = CompMPOffice.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' The final folder-wide close is the last gate before the base class produces the
            ' completed state.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ok Then
                Return ReadyState
            End If

        Catch ex As mdl.WindowsApplicationException
            Throw
        Catch ex As Exception
            Throw New mdl.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
        End Try

        Return MyBase.TestComplete()
    End Function
End Class
