' Stand-in for Microsoft.Office.Interop.Word (Word 2007): the application, its windows and options. While an
' Application lives, a process named after the program runs (started through the shared installation helper
' of the Office stand-in); Quit ends it.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Public Class _Application

    Friend ReadOnly DocumentList As New List(Of Document)
    Friend ActiveDoc As Document
    ''' <summary>Templates (by file) whose building blocks changed since they were last saved.</summary>
    Friend ReadOnly ChangedTemplates As New Dictionary(Of String, Document)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly pioProcess As Process
    Private ReadOnly pioDocuments As Documents
    Private ReadOnly pioTaskPanes As New Dictionary(Of WdTaskPanes, TaskPane)

    ''' <summary>The name the program's process has, as Word's is named.</summary>
    Public Shared ProcessName As String = "WINWORD"

    ''' <summary>The application last started: the one whose active window decides how fields show.</summary>
    Friend Shared Current As _Application

    Public Sub New()
        Current = Me
        OfficeStandIn.Installation.Ensure()
        pioProcess = OfficeStandIn.Installation.StartProcess(ProcessName)
        ' Word's process is listed under its name by the time New returns.
        Dim oStarted As Date = Date.Now
        While Not Process.GetProcessesByName(ProcessName).Any(Function(p) p.Id = pioProcess.Id) AndAlso (Date.Now - oStarted).TotalSeconds < 10
            Threading.Thread.Sleep(10)
        End While
        OfficeStandIn.Desktop.AddMainWindow(pioProcess.MainWindowHandle, "OpusApp", "Microsoft Word")
        CommandBars = New WordCommandBars(pioProcess.MainWindowHandle)
        pioDocuments = New Documents(Me)
        Options = New Options
        ' Word gives its folders in Windows form (backslashes); the program folder is Office12 in the install folder.
        Dim sInstall As String = IO.Path.Combine(IO.Path.GetTempPath(), "office-standin")
        IO.Directory.CreateDirectory(IO.Path.Combine(sInstall, "Office12"))
        Options.DefaultFilePath(WdDefaultFilePath.wdProgramPath) = sInstall & "\Office12"
        _Document.InstallThemes(sInstall)
        Selection = New Selection(Me)
    End Sub

    Public ReadOnly Property Documents As Documents
        Get
            Return pioDocuments
        End Get
    End Property

    Public ReadOnly Property Windows As Windows
        Get
            Return New Windows(Me)
        End Get
    End Property

    Public ReadOnly Property ActiveDocument As Document
        Get
            If ActiveDoc Is Nothing Then Throw New COMException("This command is not available because no document is open.")
            Return ActiveDoc
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return ActiveDocument.ActiveWindow
        End Get
    End Property

    Public ReadOnly Property Selection As Selection
    Public ReadOnly Property Options As Options
    Public ReadOnly Property CommandBars As CommandBars
    Public ReadOnly Property CustomDictionaries As New Dictionaries
    Public Property Visible As Boolean = True
    Public Property ScreenUpdating As Boolean = True
    Public Property WindowState As WdWindowState = WdWindowState.wdWindowStateNormal
    Public Property UserAddress As String = ""
    Public Property UserName As String = Environment.UserName
    Public Property ActivePrinter As String = ""
    Public Property ShowStylePreviews As Boolean
    Public Property ShowVisualBasicEditor As Boolean
    Public Property DisplayDocumentInformationPanel As Boolean
    Friend OpenDirectory As String = ""
    Friend NewCount As Integer

    ''' <summary>Print preview is a view of the active window.</summary>
    Public Property PrintPreview As Boolean
        Get
            Return ActiveDoc IsNot Nothing AndAlso ActiveDoc.ActiveWindow.View.Type = WdViewType.wdPrintPreview
        End Get
        Set(ByVal value As Boolean)
            ActiveWindow.View.Type = If(value, WdViewType.wdPrintPreview, WdViewType.wdPrintView)
        End Set
    End Property

    Public ReadOnly Property TaskPanes(ByVal index As WdTaskPanes) As TaskPane
        Get
            If Not pioTaskPanes.ContainsKey(index) Then pioTaskPanes(index) = New TaskPane
            Return pioTaskPanes(index)
        End Get
    End Property

    ''' <summary>A length in centimeters, in points (72 to the inch of 2.54 cm).</summary>
    Public Function CentimetersToPoints(ByVal Centimeters As Single) As Single
        Return Centimeters * 72.0F / 2.54F
    End Function

    Public Function InchesToPoints(ByVal Inches As Single) As Single
        Return Inches * 72.0F
    End Function

    Public Sub ChangeFileOpenDirectory(ByVal path As String)
        OpenDirectory = path
        Options.DefaultFilePath(WdDefaultFilePath.wdCurrentFolderPath) = path
    End Sub

    ''' <summary>Closes every document without saving and ends the program's process.</summary>
    Public Sub Quit(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
        ' SaveChanges and the other arguments are ignored, so every document is closed unsaved,
        ' whereas Word by default prompts to save changed documents.
        For Each oDocument As Document In DocumentList.ToArray()
            oDocument.Close(False)
        Next
        OfficeStandIn.Desktop.RemoveWindow(pioProcess.MainWindowHandle)
        If Not pioProcess.HasExited Then pioProcess.Kill()
        pioProcess.WaitForExit()
        Dim oEnded As Date = Date.Now
        While Process.GetProcessesByName(ProcessName).Any(Function(p) p.Id = pioProcess.Id) AndAlso (Date.Now - oEnded).TotalSeconds < 10
            Threading.Thread.Sleep(10)
        End While
    End Sub

End Class

Public Class Application
    Inherits _Application
End Class

''' <summary>Word's bars (Standard, Reviewing, Styles); the Find and Replace commands open Word's dialog box.</summary>
Friend Class WordCommandBars
    Inherits CommandBars

    ''' <summary>The title of Word's Find and Replace dialog box.</summary>
    Friend Const FindDialogTitle As String = "Find and Replace"
    Private ReadOnly pioMainWindow As IntPtr

    Friend Sub New(ByVal mainWindow As IntPtr)
        pioMainWindow = mainWindow
        Dim oStandard As New CommandBar With {.Name = "Standard", .Visible = True}
        oStandard.Controls.Add(New CommandBarControl With {.Id = 2520, .Caption = "&New"})
        Add(oStandard)
        Add(New CommandBar With {.Name = "reviewing"})
        Add(New CommandBar With {.Name = "Styles"})
    End Sub

    Public Overrides Sub ExecuteMso(ByVal idMso As String)
        If idMso = "FindDialog" OrElse idMso = "ReplaceDialog" Then
            If OfficeStandIn.Desktop.FindWindow(OfficeStandIn.Desktop.DialogClass, FindDialogTitle) = IntPtr.Zero Then OfficeStandIn.Desktop.OpenDialog(pioMainWindow, FindDialogTitle)
        Else
            MyBase.ExecuteMso(idMso)
        End If
    End Sub
End Class

Public Class Options
    Private ReadOnly pioPaths As New Dictionary(Of WdDefaultFilePath, String)
    Public Property CheckGrammarAsYouType As Boolean = True
    Public Property CheckSpellingAsYouType As Boolean = True
    Public Property MeasurementUnit As WdMeasurementUnits = WdMeasurementUnits.wdCentimeters

    Public Property DefaultFilePath(ByVal Path As WdDefaultFilePath) As String
        Get
            If pioPaths.ContainsKey(Path) Then Return pioPaths(Path)
            ' Any path kind not set here reads as the user's Documents folder, whereas Word keeps
            ' its own default for each kind.
            Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Get
        Set(ByVal value As String)
            pioPaths(Path) = value
        End Set
    End Property
End Class

Public Class TaskPane
    Public Property Visible As Boolean
End Class

''' <summary>A custom dictionary file known to the application.</summary>
Public Class Dictionary
    Public Property Name As String
    Public Property Path As String
End Class

Public Class Dictionaries
    Implements IEnumerable
    Friend ReadOnly List As New List(Of Dictionary)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ' A method, as the plug-in calls it by reflection (InvokeMethod).
    Public Function Item(ByVal Index As Object) As Dictionary
        ' A name that matches no dictionary throws InvalidOperationException from First, whereas
        ' Word raises a COM error.
        If TypeOf Index Is String Then Return List.First(Function(d) String.Equals(d.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
        Return List(CInt(Index) - 1)
    End Function

    ''' <summary>Adds the dictionary file (its folder and name) to the list; a new one starts empty.</summary>
    Public Function Add(ByVal FileName As String) As Dictionary
        Dim oDictionary As New Dictionary With {.Name = IO.Path.GetFileName(FileName), .Path = IO.Path.GetDirectoryName(IO.Path.GetFullPath(FileName))}
        If Not IO.File.Exists(FileName) Then IO.File.WriteAllText(FileName, "")
        List.Add(oDictionary)
        Return oDictionary
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class

Public Class Windows
    Implements IEnumerable
    Private ReadOnly pioApplication As _Application

    Friend Sub New(ByVal application As _Application)
        pioApplication = application
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return pioApplication.DocumentList.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As Window
        Get
            ' Only numbers are taken here, whereas Word also accepts a window's caption, which
            ' CInt cannot convert. This stub lists one window per document, in the order the
            ' documents were opened or added.
            Return pioApplication.DocumentList(CInt(Index) - 1).ActiveWindow
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return pioApplication.DocumentList.Select(Function(d) d.ActiveWindow).ToArray().GetEnumerator()
    End Function
End Class

''' <summary>A document's window: what the learner sees of it.</summary>
Public Class Window
    Private ReadOnly pioDocument As Document

    Friend Sub New(ByVal document As Document)
        pioDocument = document
        ActivePane = New Pane(Me)
    End Sub

    Public ReadOnly Property ActivePane As Pane
    Public ReadOnly Property View As New View
    Public Property DisplayScreenTips As Boolean = True
    Public Property DisplayVerticalScrollBar As Boolean = True
    Public Property WindowState As WdWindowState = WdWindowState.wdWindowStateNormal
    ''' <summary>Where the window shows the document: the start of the range last scrolled to.</summary>
    Friend ScrollPosition As Integer

    Public ReadOnly Property Document As Document
        Get
            Return pioDocument
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            Return pioDocument.Name
        End Get
    End Property

    Public Sub ScrollIntoView(ByVal obj As Object, Optional ByVal Start As Object = Nothing)
        ' The Start argument is ignored, and obj must be a Range, so a Shape throws
        ' InvalidCastException. Only the range's start is recorded, and nothing moves on screen.
        ScrollPosition = CType(obj, Range).Start
    End Sub

    Public Sub LargeScroll(Optional ByVal Down As Object = Nothing, Optional ByVal Up As Object = Nothing, Optional ByVal ToRight As Object = Nothing, Optional ByVal ToLeft As Object = Nothing)
        ' This stub moves by whole pages, using the breaks counted by PageOf, whereas Word scrolls
        ' by screens; ToRight and ToLeft are ignored. From position 0 with Down:=2 and no breaks,
        ' PageOf gives 1, so page 3 is asked for, and PageStart returns 0.
        Dim iPages As Integer = If(Down Is Nothing, 0, CInt(Down)) - If(Up Is Nothing, 0, CInt(Up))
        Dim iPage As Integer = Math.Max(1, pioDocument.PageOf(ScrollPosition) + iPages)
        ScrollPosition = pioDocument.PageStart(iPage)
    End Sub

    Public Sub Activate()
        pioDocument.Activate()
    End Sub
End Class

Public Class Pane
    Private ReadOnly pioWindow As Window

    Friend Sub New(ByVal window As Window)
        pioWindow = window
    End Sub

    Public Property DisplayRulers As Boolean = True

    Public ReadOnly Property View As View
        Get
            Return pioWindow.View
        End Get
    End Property
End Class

Public Class View
    Public Property Type As WdViewType = WdViewType.wdPrintView
    Public Property DisplayPageBoundaries As Boolean = True
    Public Property SeekView As WdSeekView = WdSeekView.wdSeekMainDocument
    Public Property ShowAll As Boolean
    Public Property ShowFieldCodes As Boolean
    Public Property ShowHiddenText As Boolean
    Public Property ShowHyphens As Boolean
    Public Property ShowObjectAnchors As Boolean
    Public Property ShowParagraphs As Boolean
    Public Property ShowPicturePlaceHolders As Boolean
    Public Property ShowSpaces As Boolean
    Public Property ShowTabs As Boolean
    Public ReadOnly Property Zoom As New Zoom
End Class

Public Class Zoom
    Public Property PageColumns As Integer = 1
    Public Property PageRows As Integer = 1
    Public Property PageFit As WdPageFit = WdPageFit.wdPageFitNone
    Public Property Percentage As Integer = 100
End Class
