' Component manager for the Excel edition that answers the base plugin manager's lifecycle hooks
' by delegating to the shared AssignedUnits.My.Component.ApplicationManager. Focus, show, hide and
' disposal go straight to that manager, while layout suspension toggles Excel's ScreenUpdating on
' its Application object. BeforeQuit allows quitting only when Excel is not busy and the edit-mode
' pre-test reports Ok.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel

	Public Class Manager
		Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component.Manager
#Region " Methods "
		''' <summary>
		''' Shadows the base property over the inherited pioPaths field; the getter's CType throws
		''' if the field holds an object that is not a Component.Paths.
		''' </summary>
		Protected Shadows Property Paths() As Component.Paths
			Get
				Return CType(pioPaths, Component.Paths)
			End Get
			Set(ByVal Value As Component.Paths)
				pioPaths = Value
			End Set
		End Property
		Protected Overrides Sub SetPaths()
			' Stored before MyBase.SetPaths runs, so pioPaths already holds this type's Paths
			' object during the base call.
			Paths = New Component.Paths
			MyBase.SetPaths()
		End Sub
		Protected Overrides Sub SetFocusApplication()
			AssignedUnits.My.Component.ApplicationManager.Activate()
		End Sub
		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			' The base manager is disposed first, then the shared application manager.
			MyBase.Dispose(disposing)
			AssignedUnits.My.Component.ApplicationManager.Dispose()
		End Sub
		Protected Overrides Sub HideApplication()
			AssignedUnits.My.Component.ApplicationManager.HideApplication()
		End Sub
		Protected Overrides Sub ShowApplication()
			AssignedUnits.My.Component.ApplicationManager.ShowApplication()
		End Sub
		Protected Overrides Function BeforeQuit(ByRef msgboxContent As Forms.MessageBoxContent) As Boolean
			TraceHelp.DebutTrace(Me.GetType.ToString, "BeforeQuit")
			' The busy check comes first, so the edit-mode pre-test runs only when Excel is not
			' busy.
			If AssignedUnits.My.Component.ApplicationManager.IsApplicationAlive() = AssignedUnits.My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
				msgboxContent = New Forms.MessageBoxContent
				With msgboxContent
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Exclamation
					.Message = Resources.GetStringValue("General_Message_AL")
					.Title = ""
				End With
				TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit", "False")
				Return False
			End If
			' Reached only when the application is not busy. Any state other than Ok
			' blocks quitting with the same message as the busy case.
			Dim lcReadyState As AssignedUnit.ReadyState = AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
			If lcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				msgboxContent = New Forms.MessageBoxContent
				With msgboxContent
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Exclamation
					.Message = Resources.GetStringValue("General_Message_AL")
					.Title = ""
				End With
				TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit", "False")
				Return False
			End If
			TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit", "True")
			Return True
		End Function
		Protected Overrides Sub ResumeApplicationLayout()
			Try
				' Any failure in the cast or the COM call is swallowed, leaving screen updating as
				' it was.
				CType(AssignedUnits.My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = True
			Catch ex As Exception
			End Try
		End Sub
		Protected Overrides Sub SuspendApplicationLayout()
			Try
				' Paired with ResumeApplicationLayout, which turns ScreenUpdating back on.
				CType(AssignedUnits.My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = False
			Catch ex As Exception
			End Try
		End Sub
#End Region
	End Class
End Namespace
