' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): the program, its
' windows, views, panes, selection, ribbon commands and slide shows. Creating an Application starts a
' process named like the program; Quit ends it.
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class _Application
        ''' <summary>The name the program's process runs under.</summary>
        Public Const ProcessName As String = "POWERPNT"

        Friend ReadOnly WindowList As New List(Of DocumentWindow)
        Friend ReadOnly ShowList As New List(Of SlideShowWindow)
        Private pioProcess As Process

        Public ReadOnly Property Presentations As New Presentations(Me)
        Public ReadOnly Property CommandBars As New PowerPointCommandBars(Me)
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
        Public Property Caption As String = "Microsoft PowerPoint"

        Public Sub New()
            OfficeStandIn.Installation.Ensure()
            pioProcess = OfficeStandIn.Installation.StartProcess(ProcessName)
            ' The new process shows under the program's name once it has started; wait for that, as
            ' the program's own start-up does before it answers.
            Dim dLimit As Date = Date.Now.AddSeconds(5)
            While Not Process.GetProcessesByName(ProcessName).Any(Function(p) p.Id = pioProcess.Id) AndAlso Date.Now < dLimit
                Threading.Thread.Sleep(10)
            End While
            OfficeStandIn.Desktop.AddMainWindow(MainWindow, "PP12FrameClass", Caption)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() EndProcess()
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub() EndProcess()
        End Sub

        ''' <summary>The program's process ends with it (on Quit, or when the host ends).</summary>
        Private Sub EndProcess()
            If pioProcess IsNot Nothing AndAlso Not pioProcess.HasExited Then
                OfficeStandIn.Desktop.RemoveWindow(MainWindow)
                pioProcess.Kill()
                pioProcess.WaitForExit()
            End If
        End Sub

        ''' <summary>The program's main window on the desktop: the handle its process reports.</summary>
        Friend ReadOnly Property MainWindow As IntPtr
            Get
                Return pioProcess.MainWindowHandle
            End Get
        End Property

        Public ReadOnly Property Windows As DocumentWindows
            Get
                Return New DocumentWindows(WindowList)
            End Get
        End Property

        Public ReadOnly Property SlideShowWindows As SlideShowWindows
            Get
                ShowList.RemoveAll(Function(w) w.View.State = PpSlideShowState.ppSlideShowDone)
                Return New SlideShowWindows(ShowList)
            End Get
        End Property

        ''' <summary>The window on top; fails when no presentation has a window, as PowerPoint does.</summary>
        Public ReadOnly Property ActiveWindow As DocumentWindow
            Get
                If WindowList.Count = 0 Then Throw New System.Runtime.InteropServices.COMException("No window is open.")
                Return WindowList(0)
            End Get
        End Property

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                Return ActiveWindow.Presentation
            End Get
        End Property

        Public Sub Activate()
            If Visible = MsoTriState.msoFalse Then Visible = MsoTriState.msoTrue
        End Sub

        Public Sub Quit()
            For Each oPresentation As Presentation In Presentations
                oPresentation.Close()
            Next
            EndProcess()
        End Sub

        Friend Sub BringToFront(ByVal window As DocumentWindow)
            WindowList.Remove(window)
            WindowList.Insert(0, window)
        End Sub
    End Class

    Public Class Application
        Inherits _Application
    End Class

    ''' <summary>The ribbon commands this stand-in gives an effect; others are toggles (pressed or not).</summary>
    Public Class PowerPointCommandBars
        Inherits CommandBars

        Private ReadOnly pioApplication As _Application

        Friend Sub New(ByVal application As _Application)
            pioApplication = application
        End Sub

        Public Overrides Sub ExecuteMso(ByVal idMso As String)
            Select Case idMso
                Case "FileSave"
                    pioApplication.ActivePresentation.Save()
                Case "ViewNormalViewPowerPoint"
                    pioApplication.ActiveWindow.ViewType = PpViewType.ppViewNormal
                Case "ViewSlideSorterView"
                    pioApplication.ActiveWindow.ViewType = PpViewType.ppViewSlideSorter
                Case "ViewSlideMasterView"
                    pioApplication.ActiveWindow.ViewType = PpViewType.ppViewSlideMaster
                Case "PhotoAlbumNew"
                    Dim oAlbum As Presentation = pioApplication.Presentations.Add()
                    oAlbum.PhotoAlbum = True
                    oAlbum.Slides.AddSlide(1, oAlbum.SlideMaster.CustomLayouts(1)).Shapes(1).TextFrame.TextRange.Text = "Photo Album"
                Case "FilePackageForCD"
                    ' Package for CD, whose Options... button opens its Options box over it.
                    OfficeStandIn.Desktop.OpenDialog(pioApplication.MainWindow, "Package for CD", New Dictionary(Of String, Action(Of IntPtr)) From {{"Options...", Sub(h) OfficeStandIn.Desktop.OpenDialog(h, "Options")}})
                Case "SmartArtInsert"
                    ' Choose a SmartArt Graphic: each layout button inserts that graphic on the slide shown and closes the box.
                    Dim oButtons As New Dictionary(Of String, Action(Of IntPtr))
                    For Each sLayout As String In SmartArt.Layouts.Keys
                        oButtons.Add(sLayout, Sub(h)
                                                  Dim oShape As Shape = pioApplication.ActiveWindow.View.Slide.Shapes.Append(New Shape(pioApplication.ActiveWindow.View.Slide.Shapes) With {.Type = MsoShapeType.msoSmartArt, .HasSmartArt = MsoTriState.msoTrue, .Left = 120, .Top = 130, .Width = 480, .Height = 320}, "Diagram")
                                                  oShape.SmartArt.Layout = sLayout
                                                  OfficeStandIn.Desktop.RemoveWindow(h)
                                              End Sub)
                    Next
                    OfficeStandIn.Desktop.OpenDialog(pioApplication.MainWindow, "Choose a SmartArt Graphic", oButtons)
                Case "FilePublishSlides"
                    OfficeStandIn.Desktop.OpenDialog(pioApplication.MainWindow, "Publish Slides")
                Case "SelectAll"
                    pioApplication.ActiveWindow.Selection.SelectAll()
                Case "OutlineCollapse", "OutlineExpand", "OutlineCollapseAll", "OutlineExpandAll"
                    pioApplication.ActiveWindow.Selection.Outline(idMso.StartsWith("OutlineCollapse"), idMso.EndsWith("All"))
                Case Else
                    MyBase.ExecuteMso(idMso)
            End Select
        End Sub

        ''' <summary>"Edit photo album" is enabled only on a photo album.</summary>
        Public Overrides Function GetEnabledMso(ByVal idMso As String) As Boolean
            If idMso = "PhotoAlbumEdit" Then Return pioApplication.WindowList.Count > 0 AndAlso pioApplication.ActivePresentation.PhotoAlbum
            Return MyBase.GetEnabledMso(idMso)
        End Function

        ''' <summary>"Encrypt document" shows pressed while the active presentation has a password.</summary>
        Public Overrides Function GetPressedMso(ByVal idMso As String) As Boolean
            If idMso = "FileDocumentEncrypt" Then Return pioApplication.ActivePresentation.Password <> ""
            Return MyBase.GetPressedMso(idMso)
        End Function
    End Class

    Public Class DocumentWindows
        Inherits PpCollection(Of DocumentWindow)

        Friend Sub New(ByVal list As List(Of DocumentWindow))
            MyBase.New(list)
        End Sub
    End Class

    Public Class DocumentWindow
        Friend ReadOnly App As _Application
        Private pioViewType As PpViewType = PpViewType.ppViewNormal

        Public ReadOnly Property Presentation As Presentation
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
        Public Property SplitVertical As Integer = 20
        Public Property SplitHorizontal As Integer = 80
        Public ReadOnly Property View As New View(Me)
        Public ReadOnly Property Selection As New Selection(Me)
        Friend ReadOnly PaneList As New List(Of Pane)
        Friend ActivePaneIndex As Integer = 2
        Friend ReadOnly Collapsed As New HashSet(Of Integer)

        Friend Sub New(ByVal application As _Application, ByVal presentation As Presentation)
            App = application
            Me.Presentation = presentation
            PaneList.Add(New Pane(Me, PpViewType.ppViewOutline))
            PaneList.Add(New Pane(Me, PpViewType.ppViewSlide))
            PaneList.Add(New Pane(Me, PpViewType.ppViewNotesPage))
        End Sub

        Public ReadOnly Property Caption As String
            Get
                Return Presentation.Name & If(Presentation.CompatibilityMode, " [Compatibility Mode]", "")
            End Get
        End Property

        ''' <summary>The view of the window; in normal view it has three panes (outline/thumbnails, slide, notes).
        ''' The slide master view is a normal view whose two panes show the masters (thumbnails, slide master):
        ''' the window reads as normal, its active pane as the slide master.</summary>
        Public Property ViewType As PpViewType
            Get
                Return If(pioViewType = PpViewType.ppViewSlideMaster, PpViewType.ppViewNormal, pioViewType)
            End Get
            Set(ByVal value As PpViewType)
                Select Case value
                    Case PpViewType.ppViewNormal
                        pioViewType = value
                        ActivePaneIndex = 2
                    Case PpViewType.ppViewSlide, PpViewType.ppViewOutline, PpViewType.ppViewThumbnails, PpViewType.ppViewNotesPage
                        If pioViewType = PpViewType.ppViewNormal AndAlso value <> PpViewType.ppViewNotesPage Then
                            If value = PpViewType.ppViewSlide Then
                                ActivePaneIndex = 2
                            Else
                                PaneList(0).ViewType = value
                                ActivePaneIndex = 1
                            End If
                        Else
                            pioViewType = value
                        End If
                    Case Else
                        pioViewType = value
                End Select
            End Set
        End Property

        Public ReadOnly Property Panes As Panes
            Get
                If pioViewType = PpViewType.ppViewSlideMaster Then Return New Panes(New List(Of Pane) From {New Pane(Me, PpViewType.ppViewMasterThumbnails), New Pane(Me, pioViewType)})
                Return New Panes(If(pioViewType = PpViewType.ppViewNormal, PaneList, New List(Of Pane) From {New Pane(Me, pioViewType)}))
            End Get
        End Property

        Public ReadOnly Property ActivePane As Pane
            Get
                If pioViewType <> PpViewType.ppViewNormal Then Return New Pane(Me, pioViewType)
                Return PaneList(ActivePaneIndex - 1)
            End Get
        End Property

        Public Sub Activate()
            App.BringToFront(Me)
        End Sub

        ''' <summary>
        ''' Closing only drops the window from the application's list, so the presentation stays
        ''' open and stays in Presentations; PowerPoint closes a presentation once its last window
        ''' is closed.
        ''' </summary>
        Public Sub Close()
            App.WindowList.Remove(Me)
        End Sub
    End Class

    Public Class Panes
        Inherits PpCollection(Of Pane)

        Friend Sub New(ByVal list As List(Of Pane))
            MyBase.New(list)
        End Sub
    End Class

    Public Class Pane
        Private ReadOnly pioWindow As DocumentWindow
        Public Property ViewType As PpViewType

        Friend Sub New(ByVal window As DocumentWindow, ByVal viewType As PpViewType)
            pioWindow = window
            Me.ViewType = viewType
        End Sub

        Public Sub Activate()
            Dim i As Integer = pioWindow.PaneList.IndexOf(Me)
            If i >= 0 Then pioWindow.ActivePaneIndex = i + 1
        End Sub
    End Class

    Public Class PrintOptions
        Public Property OutputType As PpPrintOutputType = PpPrintOutputType.ppPrintOutputSlides
        Public Property RangeType As PpPrintRangeType = PpPrintRangeType.ppPrintAll
    End Class

    Public Class View
        Private ReadOnly pioWindow As DocumentWindow
        Friend SlideIndex As Integer = 1
        Public Property Zoom As Integer = 66
        Public Property ZoomToFit As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property PrintOptions As New PrintOptions

        Friend Sub New(ByVal window As DocumentWindow)
            pioWindow = window
        End Sub

        Public Sub GotoSlide(ByVal Index As Integer)
            SlideIndex = Index
            pioWindow.Selection.SelectSlides(New List(Of Slide) From {pioWindow.Presentation.Slides(Index)})
        End Sub

        ''' <summary>The slide shown (the first selected one, or the one gone to).</summary>
        Public ReadOnly Property Slide As Slide
            Get
                Dim oSlides As List(Of Slide) = pioWindow.Presentation.Slides.Items
                If oSlides.Count = 0 Then Return Nothing
                Return oSlides(Math.Min(Math.Max(SlideIndex, 1), oSlides.Count) - 1)
            End Get
        End Property
    End Class

    ''' <summary>What is selected in a window: slides, shapes or text.</summary>
    Public Class Selection
        Private ReadOnly pioWindow As DocumentWindow
        Private pioSlides As New List(Of Slide)
        Private pioShapes As New List(Of Shape)
        Private pioText As TextRange

        Friend Sub New(ByVal window As DocumentWindow)
            pioWindow = window
        End Sub

        Public ReadOnly Property Type As PpSelectionType
            Get
                If pioText IsNot Nothing Then Return PpSelectionType.ppSelectionText
                If pioShapes.Count > 0 Then Return PpSelectionType.ppSelectionShapes
                If pioSlides.Count > 0 Then Return PpSelectionType.ppSelectionSlides
                Return PpSelectionType.ppSelectionNone
            End Get
        End Property

        Public ReadOnly Property SlideRange As SlideRange
            Get
                If pioSlides.Count = 0 Then Throw New System.Runtime.InteropServices.COMException("Nothing selected.")
                Return New SlideRange(pioSlides.ToList())
            End Get
        End Property

        Public ReadOnly Property ShapeRange As ShapeRange
            Get
                If pioShapes.Count = 0 Then Throw New System.Runtime.InteropServices.COMException("No shape selected.")
                Return New ShapeRange(pioShapes.ToList())
            End Get
        End Property

        Public ReadOnly Property TextRange As TextRange
            Get
                If pioText Is Nothing AndAlso pioSlides.Count > 0 AndAlso pioWindow.ActivePane.ViewType = PpViewType.ppViewOutline Then Return OutlineText()
                If pioText Is Nothing Then Throw New System.Runtime.InteropServices.COMException("No text selected.")
                Return pioText
            End Get
        End Property

        ''' <summary>
        ''' Selected slides are kept here, so Type can still read as slides after Unselect, whereas
        ''' PowerPoint's Unselect cancels the whole selection and leaves Type as none.
        ''' </summary>
        Public Sub Unselect()
            pioShapes.Clear()
            pioText = Nothing
        End Sub

        Friend Sub SelectSlides(ByVal slides As List(Of Slide))
            Unselect()
            pioSlides = slides
            If slides.Count > 0 Then pioWindow.View.SlideIndex = slides(0).SlideIndex
        End Sub

        Friend Sub SelectShapes(ByVal shapes As List(Of Shape), ByVal replace As Boolean)
            pioText = Nothing
            If replace Then pioShapes.Clear()
            pioShapes.AddRange(shapes.Where(Function(s) Not pioShapes.Contains(s)))
        End Sub

        Friend Sub SelectText(ByVal range As TextRange)
            pioText = range
        End Sub

        ''' <summary>Selects everything the active pane shows: every slide (and its outline text) in the
        ''' outline pane, every shape of the slide in the slide pane.</summary>
        Friend Sub SelectAll()
            If pioWindow.ActivePane.ViewType = PpViewType.ppViewOutline Then
                SelectSlides(pioWindow.Presentation.Slides.Items.ToList())
            Else
                SelectShapes(pioWindow.View.Slide.Shapes.Items.ToList(), True)
            End If
        End Sub

        ''' <summary>Collapses (titles only) or expands the outline of the selected slides, or of all.</summary>
        Friend Sub Outline(ByVal collapse As Boolean, ByVal all As Boolean)
            For Each oSlide As Slide In If(all, pioWindow.Presentation.Slides.Items.ToList(), pioSlides)
                If collapse Then pioWindow.Collapsed.Add(oSlide.SlideID) Else pioWindow.Collapsed.Remove(oSlide.SlideID)
            Next
            If pioWindow.ActivePane.ViewType = PpViewType.ppViewOutline Then SelectSlides(pioSlides)
        End Sub

        ''' <summary>The outline text of the selected slides, as the outline pane shows it: each title, then
        ''' (unless collapsed) its body paragraphs, every paragraph with its mark.</summary>
        Private Function OutlineText() As TextRange
            Dim oStore As New TextStore
            For Each oSlide As Slide In pioSlides
                For Each oShape As Shape In oSlide.Shapes
                    If oShape.Type <> Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then Continue For
                    Dim bTitle As Boolean = oShape.PlaceholderFormat.Type = PpPlaceholderType.ppPlaceholderTitle
                    If Not bTitle AndAlso pioWindow.Collapsed.Contains(oSlide.SlideID) Then Continue For
                    Dim sText As String = oShape.TextFrame.TextRange.Text
                    If sText = "" Then Continue For
                    oStore.Replace(oStore.Chars.Count, 0, sText & vbCr)
                Next
            Next
            Dim oRange As New TextRange
            oRange.SetSpan(oStore, 0, oStore.Chars.Count, 1)
            Return oRange
        End Function
    End Class

    Public Class SlideShowView
        Friend Window As SlideShowWindow
        Friend Position As Integer = 1
        Public Property State As PpSlideShowState = PpSlideShowState.ppSlideShowRunning

        Public ReadOnly Property Slide As Slide
            Get
                Return Window.Presentation.Slides(Position)
            End Get
        End Property

        Public Sub GotoSlide(ByVal Index As Integer)
            Position = Index
        End Sub

        ''' <summary>
        ''' The show ends only after the presentation's last slide, because EndingSlide and
        ''' LoopUntilStopped are never consulted; in PowerPoint a slide-range show stops after
        ''' EndingSlide, and a looping show starts over instead of ending.
        ''' </summary>
        Public Sub [Next]()
            If Position < Window.Presentation.Slides.Count Then Position += 1 Else State = PpSlideShowState.ppSlideShowDone
        End Sub

        Public Sub [Exit]()
            State = PpSlideShowState.ppSlideShowDone
        End Sub
    End Class

    Public Class SlideShowWindow
        Public ReadOnly Property Presentation As Presentation
        Public ReadOnly Property View As New SlideShowView

        Friend Sub New(ByVal presentation As Presentation)
            Me.Presentation = presentation
            View.Window = Me
        End Sub
    End Class

    Public Class SlideShowWindows
        Inherits PpCollection(Of SlideShowWindow)

        Friend Sub New(ByVal list As List(Of SlideShowWindow))
            MyBase.New(list)
        End Sub
    End Class

    Public Class NamedSlideShow
        Public Property Name As String
        Friend ReadOnly Ids As New List(Of Integer)

        ''' <summary>The ids of the show's slides, read from 1 as the program's arrays are (place 0 unused).</summary>
        Public ReadOnly Property SlideIDs As Object
            Get
                Dim oIds As Object() = New Object(Ids.Count) {}
                For i As Integer = 1 To Ids.Count
                    oIds(i) = Ids(i - 1)
                Next
                Return oIds
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property

    End Class

    Public Class NamedSlideShows
        Inherits PpCollection(Of NamedSlideShow)

        Public Function Add(ByVal Name As String, ByVal safeArrayOfSlideIDs As Object) As NamedSlideShow
            Dim oShow As New NamedSlideShow With {.Name = Name}
            For Each oId As Object In CType(safeArrayOfSlideIDs, Array)
                oShow.Ids.Add(CInt(oId))
            Next
            Items.Add(oShow)
            Return oShow
        End Function
    End Class

    Public Class SlideShowSettings
        Friend Presentation As Presentation
        Public ReadOnly Property NamedSlideShows As New NamedSlideShows
        Public Property ShowWithAnimation As MsoTriState = MsoTriState.msoTrue
        Public Property RangeType As PpSlideShowRangeType = PpSlideShowRangeType.ppShowAll
        Public Property AdvanceMode As PpSlideShowAdvanceMode = PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings
        Public Property StartingSlide As Integer = 1
        Public Property EndingSlide As Integer = 1
        Public Property LoopUntilStopped As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property PointerColor As New ColorFormat

        ''' <summary>Starts the show: a slide-show window of the presentation at its starting slide.</summary>
        Public Function Run() As SlideShowWindow
            Dim oWindow As New SlideShowWindow(Presentation)
            oWindow.View.Position = If(RangeType = PpSlideShowRangeType.ppShowSlideRange, StartingSlide, 1)
            Presentation.App.ShowList.Add(oWindow)
            Return oWindow
        End Function
    End Class

End Namespace
