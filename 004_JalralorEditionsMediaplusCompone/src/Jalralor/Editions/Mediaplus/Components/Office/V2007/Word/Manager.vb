' Adapts a base component manager to Word: each application hook (focus, show, hide, dispose) is
' forwarded to the shared My.Component.ApplicationManager, and layout suspend and resume toggle
' Word's ScreenUpdating. BeforeQuit decides whether quitting may go ahead. For two unit ids it
' first closes a find/replace dialog on the Word process window, then refuses while Word is busy.
' The Paths property gives a Word-typed view of the inherited pioPaths field, which SetPaths fills
' before the base logic runs.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits
Imports Word = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Word

    Public Class Manager
        Inherits Mediaplus.Client.Plugin.Base.V1.Component.Manager

#Region "Enum"

        Friend Enum enuExceptionNumber
            Manager_BeforeQuit_Error = 2022120
        End Enum

#End Region

#Region "Properties"

        ''' <summary>
        ''' Shadows the base property to expose the same pioPaths field as Component.Paths;
        ''' DirectCast throws if the field holds any other Paths type, so SetPaths must have stored
        ''' a Component.Paths first.
        ''' </summary>
        Protected Shadows Property Paths() As Component.Paths
            Get
                Return DirectCast(pioPaths, Component.Paths)
            End Get
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
        End Property

#End Region

#Region "Methods"

        Protected Overrides Sub SetPaths()
            ' The typed Paths object is assigned before MyBase.SetPaths so the field already holds
            ' a Component.Paths when the base method runs.
            Paths = New Component.Paths
            MyBase.SetPaths()
        End Sub

        Protected Overrides Sub SetFocusApplication()
            My.Component.ApplicationManager.Activate()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Base disposal runs first, then the shared ApplicationManager is disposed, so the
            ' Word-side manager outlives the base cleanup.
            MyBase.Dispose(disposing)
            My.Component.ApplicationManager.Dispose()
        End Sub

        Protected Overrides Sub HideApplication()
            My.Component.ApplicationManager.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            My.Component.ApplicationManager.ShowApplication()
        End Sub

        ''' <summary>
        ''' Returns True to let quitting continue, or False with msgboxContent filled so the caller
        ''' can show the warning. Unexpected errors are wrapped with Manager_BeforeQuit_Error, while
        ''' a WindowsApplicationException passes through unchanged.
        ''' </summary>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean

            Dim oTestComplete As AssignedUnits.Tools.DialogBox = Nothing

            Try

                ' Or evaluates both id tests. AndAlso then reads getProcess only when one id
                ' matches, and MainWindowHandle only when a process exists.
                If (CurrentAU.Id = "3x4306" _
                  Or CurrentAU.Id = "3x4307") _
                  AndAlso (My.Component.ApplicationManager.getProcess IsNot Nothing) Then

                    oTestComplete = New AssignedUnits.Tools.DialogBox
                    oTestComplete.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)

                End If

                ' A busy Word gets a warning message with an OK button and a False result, so the
                ' quit is blocked instead of interrupting Word.
                If My.Component.ApplicationManager.IsApplicationAlive = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then

                    msgboxContent = New MessageBoxContent
                    With msgboxContent
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                        .Message = Resources.GetStringValue("General_Message_AL")
                        .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    End With
                    Return False

                End If

            Catch WindowsException As WindowsApplicationException
                Throw

            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, Exception)
                NewWindowsException.ErrorNumber = enuExceptionNumber.Manager_BeforeQuit_Error
                Trace.TraceError("Error : " & NewWindowsException.ToString)

                Throw NewWindowsException
            Finally

                oTestComplete = Nothing

            End Try
            Return True
        End Function

        Protected Overrides Sub ResumeApplicationLayout()
            Try
                ' Errors from ScreenUpdating are swallowed so that resuming layout never fails the
                ' caller, for example when Word is not running.
                My.Component.ApplicationManager.Application.ScreenUpdating = True
            Catch Exp As Exception

            End Try
        End Sub

        Protected Overrides Sub SuspendApplicationLayout()
            Try
                ' Same silent handling as ResumeApplicationLayout; the suspend and resume calls
                ' are expected to come in pairs.
                My.Component.ApplicationManager.Application.ScreenUpdating = False
            Catch Exp As Exception

            End Try
        End Sub

#End Region

    End Class
End Namespace
