' Runs one assigned unit through its lifecycle phases in Word. PreInit checks the application and
' saves its settings. Init copies two work files and a template, then opens the first file.
' InitComplete turns that file into a form-letter mail merge fed by the second file. PreTest finds
' the document, Test scores it, and TestComplete restores settings and clears the work folders.
' The parameters kept in pioUserParameters are shared across phases, so PreInit must run before
' Init and TestComplete, and every phase passes WindowsApplicationException through while wrapping
' other exceptions with its own error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.View

Imports System.IO
Imports System.Reflection

''' <summary>
''' Every phase traces its start and end with the class name and returns the base class result when
''' it succeeds, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU3x4709
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "

    ''' <summary>
    ''' Holds one error number per lifecycle phase. It is set only on the wrapping exception built
    ''' for errors that are not already a WindowsApplicationException, so callers can tell which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4709_PreInit_Error = 2021891
        AU3x4709_Init_Error = 2021892
        AU3x4709_InitComplete_Error = 2021893
        AU3x4709_PreTest_Error = 2021894
        AU3x4709_Test_Error = 2021895
        AU3x4709_TestComplete_Error = 2021896
    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. Init adds document settings to it, and
    ''' TestComplete reads it back in both restore calls, so it stays unset if PreInit returns
    ''' early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths. The getter uses CType, so a field
    ''' holding an unrelated type makes every path lookup in the phases throw.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Pre Initialisation "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Suivi de la classe
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' A non-Ok state returns before the template folder is emptied or settings are saved,
            ' so no side effects are left behind.
            Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Suivi de la classe
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Nettoyage du dossier de templates
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' The template folder has just been emptied, and Init copies a fresh template into it
            ' afterwards.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Kept in the field because later phases need the same object to save and restore
            ' settings.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch WindowsAppEx As WindowsApplicationException
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Bare Throw keeps the original stack trace and error number instead of wrapping the
            ' exception a second time.
            Throw

        Catch ex As Exception
            ' Transformation de l'exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Any other exception is wrapped, tagged with the PreInit code, written to the trace
            ' error log, then thrown.
            WAEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4709_PreInit_Error)
            ' Trace de débug de l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & WAEx.ToString())
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw WAEx
        End Try

        ' Suivi de la classe
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Initialisation "

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        ' Suivi de la classe
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        ' FiInfosSourceFile1 names the Word document opened below; FiInfosSourceFile2 names the
        ' mail merge data source used in InitComplete.
        Dim FiInfosSourceFile1, FiInfosSourceFile2 As FileInfos
        Dim FoInfosWorkFile, FoInfosTemplate As FolderInfos

        Try

            ' Copie du document
            FoInfosWorkFile = New FolderInfos
            FoInfosWorkFile.SourceFolder = Paths.SourceFilePath
            ' The work folder destination comes from Paths(Resources), the same folder that
            ' PreTest, InitComplete and TestComplete rebuild paths from.
            FoInfosWorkFile.DestinationFolder = Paths(Resources)

            ' Source and destination names are read from resources by key, so a copy can rename
            ' each file on the way.
            FiInfosSourceFile1 = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FiInfosSourceFile2 = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            FoInfosWorkFile.FileInfosList.Add(FiInfosSourceFile1)
            FoInfosWorkFile.FileInfosList.Add(FiInfosSourceFile2)

            ' The copy must finish before the open below, which looks for destination name 1 in
            ' the same destination folder.
            FileSystem.FileCopy(FoInfosWorkFile)

            ' Copie du modèle
            FoInfosTemplate = New FolderInfos
            FoInfosTemplate.SourceFolder = Paths.SourceFilePath
            ' Targets the template folder that PreInit emptied, reusing the same source folder as
            ' the work files.
            FoInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            FileSystem.FileCopy(FoInfosTemplate)

            ' GetFullPath turns the combined folder and name into an absolute path; each
            ' Missing.Value lets Word apply its default for that optional parameter.
            oDoc = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(FoInfosWorkFile.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                                                              ConfirmConversions:=Missing.Value, _
                                                                              ReadOnly:=Missing.Value, _
                                                                              AddToRecentFiles:=Missing.Value, _
                                                                              PasswordDocument:=Missing.Value, _
                                                                              PasswordTemplate:=Missing.Value, _
                                                                              Revert:=Missing.Value, _
                                                                              WritePasswordDocument:=Missing.Value, _
                                                                              WritePasswordTemplate:=Missing.Value, _
                                                                              Format:=Missing.Value, _
                                                                              Encoding:=Missing.Value, _
                                                                              Visible:=Missing.Value, _
                                                                              OpenAndRepair:=Missing.Value, _
                                                                              DocumentDirection:=Missing.Value, _
                                                                              NoEncodingDialog:=Missing.Value, _
                                                                              XMLTransform:=Missing.Value)


            oDoc.Activate()

            If Not oDoc Is Nothing Then
                ' Maximizes the window of the document just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Document settings go into the same object that PreInit filled; TestComplete restores
            ' them through RestoreParamDocument.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch WindowsAppEx As WindowsApplicationException
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            ' Transformation de l'exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            WAEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4709_Init_Error)
            ' Trace de débug de l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & WAEx.ToString())
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw WAEx

        Finally
            ' Runs on success and failure alike, dropping local references to the folder lists and
            ' the Word document.
            FoInfosWorkFile = Nothing
            FiInfosSourceFile1 = Nothing
            FoInfosTemplate = Nothing
            oDoc = Nothing
        End Try

        ' Suivi de la classe
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' Retour code OK
        Return MyBase.Init()
    End Function

#End Region

#Region " Initialisation Complete "

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Suivi de la classe
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' With no open documents, field update, merge setup and save are all skipped, and the
            ' phase still returns the base result.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Works on whatever document is active, relying on Init having activated the work
                ' file.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

                ' The main document type is set before the data source is attached.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

                With My.Component.ApplicationManager.Application.ActiveDocument.MailMerge
                    ' The data source is destination file 2, found in the same folder as the work
                    ' document opened in Init.
                    .OpenDataSource(Name:=System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))), _
                                    ConfirmConversions:=Missing.Value, _
                                    ReadOnly:=Missing.Value, _
                                    LinkToSource:=Missing.Value, _
                                    AddToRecentFiles:=Missing.Value, _
                                    PasswordDocument:=Missing.Value, _
                                    PasswordTemplate:=Missing.Value, _
                                    WritePasswordDocument:=Missing.Value, _
                                    WritePasswordTemplate:=Missing.Value, _
                                    Revert:=Missing.Value, _
                                    Format:=Missing.Value, _
                                    Connection:=Missing.Value, _
                                    SQLStatement:=Missing.Value, _
                                    SQLStatement1:=Missing.Value, _
                                    OpenExclusive:=Missing.Value, _
                                    SubType:=Missing.Value)
                End With


                ' Saving writes the field update and mail merge setup to the work file on disk.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If


        Catch WindowsAppEx As WindowsApplicationException
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' Transformation de l'exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            WAEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4709_InitComplete_Error)
            ' Trace de débug de l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & WAEx.ToString())
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw WAEx

        End Try

        ' Suivi de la classe
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Pre Test "

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        ' Suivi de la classe
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' Vérification que le document est ouvert
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state from the common checks is handed back to the caller without throwing.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Suivi de la classe
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            'activate application
            My.Component.ApplicationManager.Activate()


            'try to retrieve working document
            'If not retrieved, return
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDoc, Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument is given the full path of the work file and the oDoc variable. A non-Ok
            ' state ends the phase early with that state.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Suivi de la classe
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch WindowsAppEx As WindowsApplicationException
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            ' Transformation de l'exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4709_PreTest_Error)
            ' Trace de débug de l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & WAEx.ToString())
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw WAEx

        Finally
            ' Clears the local document reference on every exit path.
            oDoc = Nothing
        End Try

        ' Suivi de la classe
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region " Test "

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        ' Becomes True only when an open document name starts with one of the two merge prefixes.
        Dim bFiles As Boolean = False

        ' Suivi de la classe
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' Assigned before the Try, so the caller's ByRef variable always holds a fresh result,
        ' even when an exception follows.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Scans every open Word document; a merge run in Word produces a new document whose
            ' name is checked against the prefixes.
            For Each oDoc In My.Component.ApplicationManager.Application.Documents

                ' Guards the Substring calls below, which would throw if the name were shorter
                ' than a prefix. Because of Or, a name must be at least as long as both prefixes
                ' to be examined. For example, with prefixes of 6 and 10 characters, an
                ' 8-character name is skipped even if it starts with the first prefix.
                If oDoc.Name.Length < Resources.GetStringValue("Var_MergeName1").Length Or _
                    oDoc.Name.Length < Resources.GetStringValue("Var_MergeName2").Length Then
                Else
                    ' VB Or evaluates both sides, which is only safe here because the guard above
                    ' checked the length against both prefixes.
                    If oDoc.Name.Substring(0, Resources.GetStringValue("Var_MergeName1").Length) = Resources.GetStringValue("Var_MergeName1") Or _
                        oDoc.Name.Substring(0, Resources.GetStringValue("Var_MergeName2").Length) = Resources.GetStringValue("Var_MergeName2") Then
                        bFiles = True
                        ' Leaving the loop here keeps oDoc on the first matching document, which
                        ' the section check below uses.
                        Exit For
                    End If
                End If
            Next

            ' No merged document found: score 0 with response A. The phase still returns Ok,
            ' because the ready state reports that the test ran and the score reports the outcome.
            If bFiles = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oDoc.Activate()

            ' CInt converts the expected count from a resource string, so a non-numeric value
            ' throws and is wrapped with the Test error number. Any section count other than that
            ' value scores 0 with response B.
            If oDoc.Sections.Count <> CInt(Resources.GetStringValue("Var_countSections")) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when a merged document exists and its section count matches.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch WindowsAppEx As WindowsApplicationException
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            ' Transformation de l'exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4709_Test_Error)
            ' Trace de débug de l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & WAEx.ToString())
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw WAEx

        Finally
            oDoc = Nothing
        End Try

        ' Suivi de la classe
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Test ends with its own Ok state rather than the base class result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Test Complete "

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Suivi de la classe
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        ' CommonTasks has three outcomes. Ok runs the full restore and cleanup, None only removes
        ' work files, and any other state returns at once with nothing cleaned up.
        Try

            ' Vérification que le document est ouvert
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Dans la cas d'une erreur, on sort de la procedure
            If oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                ' Restauration des parametres
                My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

                ' Fermaeture des nouveau fichier ouvert
                My.Component.TestComplete.CloseNewFiles()

                ' Closure du document
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)


                ' Document settings are restored and the new and working files are closed before
                ' the remaining files. A non-Ok state here returns early and skips both the
                ' application settings restore and the folder cleanup.
                oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    ' Suivi de la classe
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return oReadyState
                End If

                ' Restauration des parametres d'Origine
                My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

                ' Suppression des fichiers de travaux
                oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                ' Cleanup covers both the work folder and the template folder. A failure returns
                ' its state, and the base TestComplete is not called.
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    ' Suivi de la classe
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return oReadyState
                End If

                ' Gestion des erreurs
            ElseIf oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                ' Suppression des fichiers de travaux
                Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                ' On the None path, a failed cleanup returns the cleanup state. Otherwise the
                ' original None state is returned, so the caller still sees None after a
                ' successful cleanup.
                If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    ' Suivi de la classe
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                    Return oCloseReadyState
                End If

                ' Suivi de la classe
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            Else
                ' Suivi de la classe
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch WindowsAppEx As WindowsApplicationException
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            ' Transformation de l'exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4709_TestComplete_Error)
            ' Trace de débug de l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & WAEx.ToString())
            ' Suivi de la classe
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw WAEx
        End Try

        ' Suivi de la classe
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after the Ok branch finished all restore and cleanup steps without an early
        ' return.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
