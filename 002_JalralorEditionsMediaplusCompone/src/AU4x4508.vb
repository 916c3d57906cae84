' Drives one Excel exercise through the plugin lifecycle. The host calls PreInit, Init,
' InitComplete, PreTest, Test and TestComplete in turn, and each returns a ReadyState the caller
' checks before going on. PreInit checks the application and saves the user's Excel settings into
' a field that TestComplete later restores, so both must run on the same instance. Init copies the
' exercise file into the working folder and opens it; PreTest runs ordered checks on that copy;
' Test reads three check boxes and scores 0 or 100; TestComplete closes files and restores
' settings. Each phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Microsoft.Office.Interop.Excel


''' <summary>
''' Relies on the base manager for Resources and the pioPaths field. Each phase returns the base
''' class's result for that phase once its own steps have passed.
''' </summary>
Friend Class AU4x4508
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Excel settings captured by PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays unset if PreInit returns early on a non-Ok version check.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim mGuid As System.Guid
            Return mGuid
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with the component-specific type by casting the shared pioPaths field.
    ''' DirectCast throws InvalidCastException if that field holds another Paths type. The setter
    ''' writes the same field the base class reads.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Enumération"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per lifecycle phase, so a logged failure
    ''' shows which phase raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4508_PreInit_Error = 2005407
        AU4x4508_Init_Error = 2005408
        AU4x4508_InitComplete_Error = 2005409
        AU4x4508_PreTest_Error = 2005410
        AU4x4508_Test_Error = 2005411
        AU4x4508_TestComplete_Error = 2005412
    End Enum
#End Region

#Region "Méthodes générales"

#Region "PreInit"
    ''' <summary>
    ''' Returns the first non-Ok state from the version check at once, without running the common
    ''' tasks or saving settings. Otherwise it runs the common tasks for the Excel process, saves
    ''' settings and defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lobjReadyState As ReadyState

            'Test si la version est compatible
            lobjReadyState = My.[Component].PreInit.IsValidApplication(Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lobjReadyState
            End If

            'Test si Excel est installé
            My.[Component].PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Runs before Init changes Excel's display, such as the comment indicator, so what is
            ' saved reflects Excel as it was before the exercise opened. TestComplete needs this
            ' value later.
            pioUserParameters = My.[Component].PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4508_PreInit_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lobjWindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies one file, named by the resource keys File_SourceName_1 and File_DestinationName_1,
    ''' from the source folder into the folder returned by Paths(Resources). It then opens the copy,
    ''' so the user works on it and not on the original.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim lobjFileInfos As FileInfos
        Dim lobjFolderInfos As FolderInfos
        Dim lobjWorkbook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '-------------------------------------------------------------
            ' Préparation du dossier de travail
            '-------------------------------------------------------------
            lobjFolderInfos = New FolderInfos
            lobjFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            lobjFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            lobjFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            lobjFolderInfos.FileInfosList.Add(lobjFileInfos)
            ' The copy must exist before the Open call below, which builds its path from the same
            ' destination folder and destination name.
            FileSystem.FileCopy(lobjFolderInfos)

            '-------------------------------------------------------------
            ' Ouverture du fichier résultat et activation
            '-------------------------------------------------------------
            lobjWorkbook = My.[Component].ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lobjFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            lobjWorkbook.Activate()
            ' This setting belongs to the Excel application, not to this workbook, so comment
            ' indicators disappear in every open workbook until something sets it back.
            My.[Component].ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator
            If lobjWorkbook IsNot Nothing Then
                My.[Component].ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Tache finales
            ' ----------------
            ' j'enregistre le fichier work pour démerder le cas de plusieurs fichiers ouverts dans plusieurs instance d'excel
            My.[Component].Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4508_Init_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lobjWindowsApplicationException
        Finally
            lobjWorkbook = Nothing
            lobjFileInfos = Nothing
            lobjFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Saves whichever workbook is active, which after Init is normally the working copy. If no
    ''' workbook is open, nothing is saved and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.[Component].ApplicationManager.Application.Workbooks.Count > 0 Then
                My.[Component].ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4508_InitComplete_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lobjWindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state unchanged, so the user
    ''' hears only of the earliest problem. The base PreTest result is returned only when every
    ''' check passes.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim lobjReadyState As ReadyState
        Dim lobjWorkbook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Test si Excel est installé
            lobjReadyState = My.[Component].PreTest.CommonTasks(Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '---------------------------------------------------------
            ' Activation de la fenêtre d'Excel
            '---------------------------------------------------------
            My.[Component].ApplicationManager.Activate()

            '---------------------------------------------------------
            ' Test si l'éditeur de code est ouvert 
            '---------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsInEditMode(Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '---------------------------------------------------------
            ' Test si le classeur Travail existe
            '---------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.GetWorkBook(Me.Resources, lobjWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '------------------------------------------------------------------------------------------
            ' Test si le classeur de Travail possede l'attribut Window.Visible à False
            '------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '------------------------------------------------------------------------------------------
            ' Test si le classeur de Travail est actif
            '------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsWorkBookActive(Me.Resources, lobjWorkbook)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '------------------------------------------------------------------------------------------
            ' Test si le classeur a le bon nombre de feuille
            '------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsSheetNumberOK(Me.Resources, lobjWorkbook)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '------------------------------------------------------------------------------------------
            ' Test le nom de la 1ère feuille 
            '------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsSheetsNameOK(Me.Resources, lobjWorkbook, 0)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '------------------------------------------------------------------------------------------
            ' Test si la case à cocher a était ajoutée et a le bon type
            '------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsCheckBoxOK(Me.Resources, lobjWorkbook, 2, 3)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If

            '------------------------------------------------------------------------------------------
            ' Test si le commentaire a été ajouté
            '------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsCommentOK(Me.Resources, lobjWorkbook, 1, "H24")
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lobjReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4508_PreTest_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lobjWindowsApplicationException
        Finally
            lobjWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Always replaces the caller's result object, even if scoring later throws. It scores the
    ''' active workbook, not the one PreTest located, so it relies on the working copy still being
    ''' active. The score is 100 for the expected answer and 0 otherwise, each with its own message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim lintCodeRetour1 As Integer
        Dim lintCodeRetour2 As Integer
        Dim lintCodeRetour3 As Integer
        Dim lobjExcelWorkBook As Workbook = Nothing
        Dim lobjExcelWorksheet As Worksheet = Nothing
        Dim lobjExcelControlFormat1 As ControlFormat = Nothing
        Dim lobjExcelControlFormat2 As ControlFormat = Nothing
        Dim lobjExcelControlFormat3 As ControlFormat = Nothing

        result = New Interfaces.AssignedUnit.Result()
        ' Read before the Try, so any exception from this call escapes without the Test error
        ' number and without closing the trace.
        lobjExcelWorkBook = My.[Component].ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            '---------------------------------------------------------
            ' Test si la case à cocher est cochée avec le bon nombre
            '---------------------------------------------------------
            lobjExcelWorksheet = CType(lobjExcelWorkBook.Worksheets(2), Worksheet)
            lobjExcelControlFormat1 = lobjExcelWorksheet.Shapes.Item(Me.Resources.GetStringValue("QCMCheckBox") + "1").ControlFormat
            ' A form check box reports xlOn (1) when ticked and xlOff (-4146) when clear. A mixed
            ' state gives another value, which matches neither branch below as expected.
            lintCodeRetour1 = lobjExcelControlFormat1.Value
            lobjExcelControlFormat2 = lobjExcelWorksheet.Shapes.Item(Me.Resources.GetStringValue("QCMCheckBox") + "2").ControlFormat
            lintCodeRetour2 = lobjExcelControlFormat2.Value
            lobjExcelControlFormat3 = lobjExcelWorksheet.Shapes.Item(Me.Resources.GetStringValue("QCMCheckBox") + "3").ControlFormat
            lintCodeRetour3 = lobjExcelControlFormat3.Value

            ' All three boxes clear means no answer was given. The score is 0 and the message is
            ' Html_Response_A. The And here does not short-circuit, but all three values are
            ' already read.
            If lintCodeRetour1 = Microsoft.Office.Interop.Excel.Constants.xlOff And lintCodeRetour2 = Microsoft.Office.Interop.Excel.Constants.xlOff And lintCodeRetour3 = Microsoft.Office.Interop.Excel.Constants.xlOff Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf Not (lintCodeRetour1 = Microsoft.Office.Interop.Excel.Constants.xlOn And lintCodeRetour2 = Microsoft.Office.Interop.Excel.Constants.xlOff And lintCodeRetour3 = Microsoft.Office.Interop.Excel.Constants.xlOn) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only for exactly 1 on, 2 off, 3 on.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4508_Test_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lobjWindowsApplicationException
        Finally
            lobjExcelWorkBook = Nothing
            lobjExcelWorksheet = Nothing
            lobjExcelControlFormat1 = Nothing
            lobjExcelControlFormat2 = Nothing
            lobjExcelControlFormat3 = Nothing
        End Try
        ' The early returns above close the trace with the response key instead of Ok, so the log
        ' shows which answer was given.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after the exercise: it closes the working file and other files, restores the
    ''' settings PreInit saved, then closes anything left open in the exercise and template folders.
    ''' The base result is returned only when every step reports Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lobjReadyState As ReadyState

            'Test si Excel est installé
            lobjReadyState = My.[Component].TestComplete.CommonTasks(Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Only a None state gets cleanup before returning. Files in the exercise and
                ' template folders are closed, and if that fails its state is returned in place of
                ' the original one. Any other non-Ok state is returned with no cleanup.
                If lobjReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    Dim lobjCloseReadyState As ReadyState = My.[Component].TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If lobjCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lobjCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lobjReadyState
            End If

            '---------------------------------------------------------------------------------------
            ' Test si l'éditeur de code est ouvert 
            '---------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].PreTest.IsInEditMode(Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lobjReadyState
            End If

            '---------------------------------------------------------------------------------------
            ' Fermeture du fichier de travail
            '---------------------------------------------------------------------------------------
            My.[Component].TestComplete.CloseWorkingFile(Me.Resources, 1)

            '---------------------------------------------------------------------------------------
            ' Fermeture des autres fichiers
            '---------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].TestComplete.CloseOtherFiles(Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lobjReadyState
            End If

            '---------------------------------------------------------------------------------------
            ' Restoration des parametres utilisateur
            '---------------------------------------------------------------------------------------
            My.[Component].TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            '--------------------------------------------------------------------------------------------------------------
            ' Fermeture des fichiers ouverts dans les dossier Enis
            '--------------------------------------------------------------------------------------------------------------
            lobjReadyState = My.[Component].TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lobjReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4508_TestComplete_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lobjWindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

End Class
