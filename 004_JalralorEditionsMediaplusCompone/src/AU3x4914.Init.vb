' Prepares the working document. The file named by the File_SourceName_1 resource is copied to
' File_DestinationName_1 in the destination folder, and the source folder is copied into the
' template path. The copied file is then opened in Word, activated and maximized, and its settings
' are saved. It relies on PreInit having already filled pioUserParameters and emptied the template
' folder. Any unexpected error is wrapped with the Init error number.
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " public override Function Init() As ReadyState "

    ''' <summary>
    ''' Initialisation de la section.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing

        Try

            ' The first copy lists exactly one file pair, and the names come from resources. Its
            ' destination folder is the same folder that Documents.Open reads from below, so both
            ' must resolve to the same path.
            Dim copyEnd As New Client.Plugin.Base.Component.FolderInfos()
            copyEnd.SourceFolder = Me.Paths.SourceFilePath
            copyEnd.DestinationFolder = Me.Paths(Me.Resources)

            Dim fic As New Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            copyEnd.FileInfosList.Add(fic)

            Client.Plugin.Base.Component.FileSystem.FileCopy(copyEnd)

            ' The second copy goes to the full template path, which PreInit emptied; no file pairs
            ' are added to its list.
            Dim copy As New Client.Plugin.Base.Component.FolderInfos()
            copy.SourceFolder = Me.Paths.SourceFilePath
            copy.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(copy)

            'ATTENTION changement desormais le fichier à ouvrir est de 2007
            'Open >= 2007 files
            doc = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(copyEnd.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            'ATTENTION fin

            CType(doc, Microsoft.Office.Interop.Word._Document).Activate()

            ' Only the maximize step is guarded by this check; the document has already been
            ' activated above.
            If (doc Is Nothing = False) Then
                CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Word._Application).ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Stores the document settings in the object that PreInit created; TestComplete hands
            ' it back to RestoreParamDocument.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch We As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that it keeps its own error
            ' number; the trace is closed first because the normal closing trace below is skipped.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw
        Catch ex As Exception
            ' Any other exception is wrapped and given error number 2022058 (Init), logged, and
            ' thrown in place of the original.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x4914_Init_Error

            Trace.TraceError("Error : " + waex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw waex
        Finally
            ' Only the local reference is cleared; the document stays open in Word for PreTest and
            ' Test.
            doc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' On success the result comes from the base Init.
        Return MyBase.Init()
    End Function

#End Region

End Class
