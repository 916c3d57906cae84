' Runs one graded Word exercise through the plugin lifecycle, in this order: PreInit, Init,
' InitComplete, PreTest, Test, TestComplete. PreInit checks that Word is installed, empties the
' template folder and snapshots Word settings into pioUserParameters. Init copies the exercise
' file into the working and template folders and opens the working copy. PreTest makes sure the
' first table can be graded, Test scores its column widths and row heights against resource
' values, and TestComplete restores the snapshot and closes files. Each phase returns a non-Ok
' ReadyState as soon as it gets one, and defers to the base class only when it succeeds.
Imports System.Windows.Forms

''' <summary>
''' Each overridden phase follows the same error pattern. A WindowsApplicationException is rethrown
''' with Throw, which keeps its stack and error number. Any other exception is wrapped with this
''' phase's enuExceptionNumber, logged through Trace.TraceError and thrown.
''' </summary>
Class AU3x4507
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables privées"
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Variables protégées"
    ''' <summary>
    ''' Shadows hides the base member and gives this class the Word component's Paths type, which
    ''' exposes FullTemplatePath and the Resources-indexed default property. Code that reaches the
    ''' member through a base-class reference still gets the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Enumération"
    ''' <summary>
    ''' Gives each lifecycle phase its own ErrorNumber. It is set only on exceptions wrapped by this
    ''' class; a WindowsApplicationException rethrown as-is keeps whatever number it already
    ''' carries.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4507_PreInit_Error = 2021652
        AU3x4507_Init_Error = 2021653
        AU3x4507_InitComplete_Error = 2021654
        AU3x4507_PreTest_Error = 2021655
        AU3x4507_Test_Error = 2021656
        AU3x4507_TestComplete_Error = 2021657
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region "Procedures"
    ''' <summary>
    ''' The installation check comes first. If it fails, the method returns that state before any
    ''' folder is emptied or any setting is saved.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Controle du ResourceOn
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any non-Ok state is handed back unchanged, so the caller acts on the exact state
            ' that isApplicationInstalled produced.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' The template folder is emptied here so that the copy Init makes into it starts from
            ' an empty folder.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The settings are captured before later phases open or change anything. TestComplete
            ' restores them through RestoreParamDocument and RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim ExceptionToGenerate As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ExceptionToGenerate.ErrorNumber = enuExceptionNumber.AU3x4507_PreInit_Error
            Trace.TraceError("Error : " & ExceptionToGenerate.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ExceptionToGenerate
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit runs only when every step above succeeded without throwing.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfosTemplate As Client.Plugin.Base.Component.FolderInfos
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            'Copie du fichier dans le répertoire JALRALOR
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source folder comes from Paths.SourceFilePath, while the destination comes from
            ' Paths(Resources). That destination is the same folder that PreTest and TestComplete
            ' later look in.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            Dim sSourceFileName As String = Resources.GetStringValue("File_SourceName_1")
            Dim sDestinationFileName As String = Resources.GetStringValue("File_DestinationName_1")
            ' The FileInfos pairs the source name with the destination name, so the copied file
            ' takes the File_DestinationName_1 name. Both Init and PreTest use that name to build
            ' the document path.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(sSourceFileName, sDestinationFileName)
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Copie du fichier dans le répertoire Modele
            oFolderInfosTemplate = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            ' A second copy from the same source targets the template folder that PreInit emptied.
            oFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosTemplate)

            'Ouverture du fichier
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()

            If oDocument IsNot Nothing Then
                ' Maximizes whichever Word window is active after the document was activated just
                ' above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Hands the settings snapshot taken in PreInit to the document-level save step, before
            ' FinalTasks runs with the same Resources and Paths.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ExceptionToGenerate As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ExceptionToGenerate.ErrorNumber = enuExceptionNumber.AU3x4507_Init_Error
            Trace.TraceError("Error : " & ExceptionToGenerate.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ExceptionToGenerate
        Finally
            ' Clearing these locals on every exit path only drops this method's references. The
            ' opened document stays open in Word for the later phases, which find it again through
            ' ActiveDocument or GetDocument.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosTemplate = Nothing
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '' WORD 2010 ignore l'affichage en page sauf si on configure la vue avec ce code VBA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' This runs only when at least one document is open. It switches the active window
                ' to print layout and then saves the active document. With no document open, both
                ' steps are skipped and the phase still succeeds.
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ExceptionToGenerate As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ExceptionToGenerate.ErrorNumber = enuExceptionNumber.AU3x4507_InitComplete_Error
            Trace.TraceError("Error : " & ExceptionToGenerate.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ExceptionToGenerate
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        ' The base InitComplete runs only when the view change and save did not throw.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Chains six checks and returns the first non-Ok state, so later checks never run on a
    ''' document that failed an earlier one. The order matters because GetDocument is what fills
    ''' oDocument for every check after it.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim aoBookmarkNames As String()
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Word is activated before the document lookup so the checks that follow act on its
            ' current window.
            My.Component.ApplicationManager.Activate()
            ' The path is built exactly as Init built it when opening the file, so the lookup
            ' targets the working copy and not the template copy.
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Test later reads Tables(1), columns 1 to 3 and rows 1 to 3 with no further guards.
            ' These structural checks therefore have to pass before any grading happens.
            oReadyState = My.Component.PreTest.isTableOk(Resources, oDocument, 1, 1, 3, 3, 9)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Only one bookmark name, e01, is passed to the bookmark check.
            aoBookmarkNames = New String() {"e01"}
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, aoBookmarkNames)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' This check runs last. For this exercise's table it can ask the user to fix the
            ' document and start again, as implemented in WidthColumnOK below.
            oReadyState = WidthColumnOK(oDocument)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ExceptionToGenerate As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ExceptionToGenerate.ErrorNumber = enuExceptionNumber.AU3x4507_PreTest_Error
            Trace.TraceError("Error : " & ExceptionToGenerate.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ExceptionToGenerate
        Finally
            ' Only the local reference is cleared; the document stays open for Test.
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The grade is reported through result: Score 0 with one failure message, or Score 100. The
    ''' returned ReadyState is Ok whenever no exception occurs, whether the answer passed or not.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oCommon As New AssignedUnits.Tools.Common
        Dim sngWidthCol1 As Single
        Dim sngWidthCol2 As Single
        Dim sngHeightRow1 As Single
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result is assigned before the Try block, so the caller's reference is replaced
        ' even when grading later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Grading reads ActiveDocument instead of reopening the file by path, so it depends on
        ' PreTest having left the exercise document active.
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' The expected sizes are read from Var_ resource keys when Word measures in
            ' centimeters and from Var1_ keys otherwise. Each resource string goes through
            ' convertDecimalSeparator before it is stored as a Single.
            If My.Component.ApplicationManager.Application.Options.MeasurementUnit = Microsoft.Office.Interop.Word.WdMeasurementUnits.wdCentimeters Then
                sngWidthCol1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCol1"))
                sngWidthCol2 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthCol2"))
                sngHeightRow1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightRow1"))

            Else
                sngWidthCol1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var1_WidthCol1"))
                sngWidthCol2 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var1_WidthCol2"))
                sngHeightRow1 = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var1_HeightRow1"))
            End If

            '' Largeur première colonne
            If oDocument.Tables(1).Columns(1).Width <> sngWidthCol1 Then
                ' The rules run in a fixed order, and the first one that fails sets the message: D
                ' for column 1 width, A for columns 2 and 3, B for row 1 height, C for the other
                ' rows. For example, if column 1 and row 1 are both wrong, only D is reported.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Largeur colonnes 2 et 3
            If oDocument.Tables(1).Columns(2).Width <> sngWidthCol2 Or oDocument.Tables(1).Columns(3).Width <> sngWidthCol2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Hauteur de la première ligne
            If oDocument.Tables(1).Rows(1).Height <> sngHeightRow1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Hauteur des autres lignes
            If oDocument.Tables(1).Rows(2).Height = sngHeightRow1 Or oDocument.Tables(1).Rows(3).Height = sngHeightRow1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when all four rules passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ExceptionToGenerate As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ExceptionToGenerate.ErrorNumber = enuExceptionNumber.AU3x4507_Test_Error
            Trace.TraceError("Error : " & ExceptionToGenerate.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ExceptionToGenerate
        Finally
            ' The document stays open; TestComplete is the phase that closes it.
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            'Fermeture du document courant
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, settings restoration is skipped. A None state first
            ' tries to close every file in the working and template folders and returns that
            ' attempt's failure if there is one. Otherwise the CommonTasks state itself is
            ' returned.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim oReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If


            'Restauration des paramètres de word
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            '***********************************************************
            '**** Fermeture des fichiers WORD
            '***********************************************************
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' CloseOtherFiles runs after the working file is closed. Unlike the CloseWorkingFile
            ' call above, its ReadyState is checked and returned when it is not Ok.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            '***********************************************************
            '**** Purge des répertoires de l'AU
            '***********************************************************
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' Application settings are restored before the folder cleanup, which uses the same
            ' working and template paths as the None branch above.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ExceptionToGenerate As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ExceptionToGenerate.ErrorNumber = enuExceptionNumber.AU3x4507_TestComplete_Error
            Trace.TraceError("Error : " & ExceptionToGenerate.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ExceptionToGenerate
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only after restoration and cleanup have both returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Fonctions privées"

    ''' <summary>
    ''' Reads the Width of every column in the first table. Word raises an error when a column's
    ''' cells have different widths, and this method turns that error into a warning dialog state so
    ''' the user can fix the table and the phase can start again.
    ''' </summary>
    Private Function WidthColumnOK(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sngWidthCol As Single
        Dim oMessageBoxInfos As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "WidthColumnOK")

        Try
            ' Word collections are 1-based, so the loop runs from 1 to Columns.Count inclusive.
            For i = 1 To oDocument.Tables(1).Columns.Count
                Try
                    sngWidthCol = oDocument.Tables(1).Columns(i).Width
                Catch ex As Exception
                    With oMessageBoxInfos
                        .Message = Resources.GetStringValue("General_Message_D")
                        .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "WidthColumnOK", "ShowDialogAndStartAgain")
                    ' The first column whose width cannot be read stops the loop, and the prepared
                    ' warning content goes back with ShowDialogAndStartAgain.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxInfos)
                End Try
            Next

        Catch ex As Exception
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "WidthColumnOK", "Ok")
        ' This is reached when every column width was read without error.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

End Class
