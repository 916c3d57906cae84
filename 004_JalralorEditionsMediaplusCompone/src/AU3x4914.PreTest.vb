' Checks, before the test runs, that the document is in a usable state. It runs the common checks,
' activates the application, and obtains the copied file. It then confirms that the document is
' active and that the required bookmark exists. The first check that does not return Ok ends the
' phase with that state; exceptions are wrapped with the PreTest error number.
Imports System.IO

Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " public override Function PreTest() As ReadyState "

    ''' <summary>
    ''' Initialise le test de la section.
    ''' </summary>
    ''' <returns>Statut de l'action (Erreur ou Warning)</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Starts as Nothing and is passed to GetDocument, whose result decides whether the later
        ' checks that take doc run at all.
        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            Dim state As Base.AssignedUnit.ReadyState

            ' Each check below follows the same pattern: a non-Ok state closes the trace and is
            ' returned to the caller without running the later checks.
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' Brings the application forward before the document is looked up.
            My.Component.ApplicationManager.Activate()

            ' The path is built from the same folder and File_DestinationName_1 resource that Init
            ' used to open the file, so both phases refer to one file.
            state = My.Component.PreTest.GetDocument(Me.Resources, doc, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            'ATTENTION fin

            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' Runs only after GetDocument returned Ok.
            state = My.Component.PreTest.IsDocumentActive(Me.Resources, doc)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' The list holds one bookmark name, "e01"; adding names here extends what IsBookmarkOK
            ' checks.
            Dim bookmarks As String() = New String() {"e01"}

            state = My.Component.PreTest.IsBookmarkOK(Me.Resources, doc, bookmarks)
            If (state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If
        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw
        Catch ex As Exception
            ' Unexpected errors get error number 2022060 (PreTest).
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x4914_PreTest_Error

            Trace.TraceError("Error : " + waex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw waex
        Finally
            ' Only the local reference is cleared; the document itself is left open.
            doc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' When every check passes, the state comes from the base PreTest.
        Return MyBase.PreTest()
    End Function

#End Region

End Class
