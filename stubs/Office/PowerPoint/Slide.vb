' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): slides, slide
' ranges, transitions, animation timelines, comments and hyperlinks.
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class Slides
        Inherits PpCollection(Of Slide)

        Private ReadOnly pioPresentation As Presentation

        Friend Sub New(ByVal presentation As Presentation)
            pioPresentation = presentation
        End Sub

        ''' <summary>A new slide at Index (1 to Count + 1) with one of the standard layouts.</summary>
        Public Function Add(ByVal Index As Integer, ByVal Layout As PpSlideLayout) As Slide
            Dim oLayouts As CustomLayouts = pioPresentation.SlideMaster.CustomLayouts
            ' Only the title, blank and title-only layouts get their own custom layout in this
            ' stub; every other layout falls to the second one. PowerPoint picks the custom layout
            ' that matches the layout asked for.
            Dim iLayout As Integer = If(Layout = PpSlideLayout.ppLayoutTitle, 1, If(Layout = PpSlideLayout.ppLayoutBlank, 7, If(Layout = PpSlideLayout.ppLayoutTitleOnly, 6, 2)))
            Dim oSlide As Slide = AddSlide(Index, oLayouts(Math.Min(iLayout, oLayouts.Count)))
            oSlide.Layout = Layout
            Return oSlide
        End Function

        ''' <summary>A new slide at Index with the placeholders of its layout.</summary>
        Public Function AddSlide(ByVal Index As Integer, ByVal pCustomLayout As CustomLayout) As Slide
            Dim oSlide As New Slide(pioPresentation) With {.CustomLayout = pCustomLayout}
            oSlide.SlideID = pioPresentation.NextSlideID
            pioPresentation.NextSlideID += 1
            oSlide.Layout = If(pCustomLayout.Index = 1, PpSlideLayout.ppLayoutTitle, If(pCustomLayout.Index = 2, PpSlideLayout.ppLayoutObject, PpSlideLayout.ppLayoutCustom))
            For Each oPlaceholder As Shape In pCustomLayout.Shapes
                If oPlaceholder.Type = MsoShapeType.msoPlaceholder Then oSlide.Shapes.AddPlaceholderShape(oPlaceholder.Name, oPlaceholder.PlaceholderFormat.Type)
            Next
            ' An Index outside 1 to Count + 1 is clamped here, so the slide goes first or last.
            ' PowerPoint raises an out-of-range error instead.
            Items.Insert(Math.Min(Math.Max(Index, 1), Items.Count + 1) - 1, oSlide)
            pioPresentation.Saved = MsoTriState.msoFalse
            Return oSlide
        End Function

        Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Slide
            Get
                ' A name that no slide has gives Nothing in this stub, unlike PowerPoint, which
                ' raises an error for an item not found in the collection.
                If TypeOf Index Is String Then Return Items.Find(Function(s) s.Name = CStr(Index))
                Return MyBase.Item(Index)
            End Get
        End Property

        Public Function FindBySlideID(ByVal SlideID As Integer) As Slide
            Dim oSlide As Slide = Items.Find(Function(s) s.SlideID = SlideID)
            If oSlide Is Nothing Then Throw New System.Runtime.InteropServices.COMException("No slide has the id " & SlideID)
            Return oSlide
        End Function

        ''' <summary>Some slides by place or name (one, or an array of them); all when Index is omitted.</summary>
        Public Function Range(Optional ByVal Index As Object = Nothing) As SlideRange
            If Index Is Nothing Then Return New SlideRange(Items.ToList())
            If TypeOf Index Is Array Then
                Return New SlideRange((From o As Object In CType(Index, Array) Select Item(o)).ToList())
            End If
            Return New SlideRange(New List(Of Slide) From {Item(Index)})
        End Function

        ''' <summary>Inserts slides of a presentation file saved by this stand-in after slide Index.</summary>
        Public Function InsertFromFile(ByVal FileName As String, ByVal Index As Integer, Optional ByVal SlideStart As Integer = 1, Optional ByVal SlideEnd As Integer = -1) As Integer
            Dim oSource As New Presentation(pioPresentation.App)
            Persist.Load(oSource, FileName)
            If SlideEnd = -1 Then SlideEnd = oSource.Slides.Count
            For i As Integer = SlideStart To SlideEnd
                Dim oSlide As Slide = oSource.Slides(i)
                oSlide.Owner = pioPresentation
                oSlide.SlideID = pioPresentation.NextSlideID
                pioPresentation.NextSlideID += 1
                oSlide.CustomLayout = pioPresentation.SlideMaster.CustomLayouts(Math.Min(oSlide.CustomLayout.Index, pioPresentation.SlideMaster.CustomLayouts.Count))
                Items.Insert(Index + i - SlideStart, oSlide)
            Next
            Return SlideEnd - SlideStart + 1
        End Function
    End Class

    Public Class _Slide
        Friend Owner As Presentation
        ''' <summary>
        ''' Starts as Nothing in this stub, whereas PowerPoint gives each new slide a default name
        ''' such as Slide2.
        ''' </summary>
        Public Property Name As String
        ''' <summary>
        ''' Writable here, unlike PowerPoint, where a slide's SlideID is read-only.
        ''' </summary>
        Public Property SlideID As Integer
        Public Property Layout As PpSlideLayout = PpSlideLayout.ppLayoutObject
        Public Property CustomLayout As CustomLayout
        Public Property FollowMasterBackground As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property TimeLine As TimeLine
        Public ReadOnly Property SlideShowTransition As New SlideShowTransition
        Public ReadOnly Property Comments As New Comments
        Public ReadOnly Property Hyperlinks As Hyperlinks
        Public ReadOnly Property HeadersFooters As New HeadersFooters
        Public ReadOnly Property Background As New ShapeRange(New List(Of Shape) From {New Shape(Nothing)})
        Friend ReadOnly NotesSlide As NotesPageSlide

        Friend Sub New(ByVal presentation As Presentation)
            Owner = presentation
            Shapes = New Shapes(CType(Me, Slide))
            TimeLine = New TimeLine(CType(Me, Slide))
            Hyperlinks = New Hyperlinks(CType(Me, Slide))
            If TypeOf Me Is NotesPageSlide Then Return
            NotesSlide = New NotesPageSlide
            NotesSlide.Shapes.AddPlaceholderShape("Slide Image Placeholder 1", PpPlaceholderType.ppPlaceholderTitle)
            NotesSlide.Shapes.AddPlaceholderShape("Notes Placeholder 2", PpPlaceholderType.ppPlaceholderBody)
        End Sub

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Owner.Slides.Items.IndexOf(CType(Me, Slide)) + 1
            End Get
        End Property

        Public ReadOnly Property SlideNumber As Integer
            Get
                ' Always equals SlideIndex in this stub. PowerPoint offsets the slide number by
                ' the presentation's first slide number from its page setup.
                Return SlideIndex
            End Get
        End Property

        Public ReadOnly Property Design As Design
            Get
                Return If(CustomLayout IsNot Nothing AndAlso CustomLayout.Design IsNot Nothing, CustomLayout.Design, Owner.Designs(1))
            End Get
        End Property

        ''' <summary>The notes page of the slide (its shapes hold the notes text).</summary>
        Public ReadOnly Property NotesPage As SlideRange
            Get
                Return New SlideRange(New List(Of Slide) From {NotesSlide})
            End Get
        End Property

        Public Sub [Select]()
            Owner.App.ActiveWindow.Selection.SelectSlides(New List(Of Slide) From {CType(Me, Slide)})
        End Sub

        Public Sub Delete()
            Owner.Slides.Items.Remove(CType(Me, Slide))
            Owner.Saved = MsoTriState.msoFalse
        End Sub

        Public Sub MoveTo(ByVal toPos As Integer)
            Owner.Slides.Items.Remove(CType(Me, Slide))
            Owner.Slides.Items.Insert(toPos - 1, CType(Me, Slide))
            Owner.Saved = MsoTriState.msoFalse
        End Sub
    End Class

    Public Class Slide
        Inherits _Slide

        Friend Sub New(ByVal presentation As Presentation)
            MyBase.New(presentation)
        End Sub
    End Class

    ''' <summary>A notes page: a slide of its own that belongs to no presentation.</summary>
    Public Class NotesPageSlide
        Inherits Slide

        Friend Sub New()
            MyBase.New(Nothing)
        End Sub
    End Class

    Public Class SlideRange
        Inherits PpCollection(Of Slide)

        Friend Sub New(ByVal list As List(Of Slide))
            MyBase.New(list)
        End Sub

        Public ReadOnly Property Shapes As Shapes
            Get
                Return Items(0).Shapes
            End Get
        End Property

        Public ReadOnly Property SlideShowTransition As SlideShowTransition
            Get
                Return New SlideShowTransition(Items.Select(Function(s) s.SlideShowTransition))
            End Get
        End Property

        Public ReadOnly Property SlideNumber As Integer
            Get
                Return Items(0).SlideNumber
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Items(0).SlideIndex
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Items(0).Name
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return Items(0).Tags
            End Get
        End Property

        Public Sub [Select]()
            Items(0).Owner.App.ActiveWindow.Selection.SelectSlides(Items.ToList())
        End Sub
    End Class

    Public Class SoundEffect
        Friend ReadOnly Owners As New List(Of SoundEffect)
        Private pioType As PpSoundEffectType = PpSoundEffectType.ppSoundNone
        Private pisName As String = ""

        Public Sub New()
            Owners.Add(Me)
        End Sub

        Friend Sub New(ByVal effects As IEnumerable(Of SoundEffect))
            Owners.AddRange(effects)
        End Sub

        ''' <summary>Mixed when the slides of a range have different sounds.</summary>
        Public Property Type As PpSoundEffectType
            Get
                If Owners.Select(Function(o) o.pioType).Distinct().Count() > 1 Then Return PpSoundEffectType.ppSoundEffectsMixed
                Return Owners(0).pioType
            End Get
            Set(ByVal value As PpSoundEffectType)
                Owners.ForEach(Sub(o) o.pioType = value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return Owners(0).pisName
            End Get
            Set(ByVal value As String)
                Owners.ForEach(Sub(o) o.pisName = value)
            End Set
        End Property

        Public Sub ImportFromFile(ByVal FullName As String)
            If Not IO.File.Exists(FullName) Then Throw New System.Runtime.InteropServices.COMException("Sound file not found: " & FullName)
            Name = IO.Path.GetFileName(FullName)
            Type = PpSoundEffectType.ppSoundFile
        End Sub
    End Class

    ''' <summary>The transition of a slide, or of all the slides of a range (mixed values read as such).</summary>
    Public Class SlideShowTransition
        Friend ReadOnly Owners As New List(Of SlideShowTransition)
        Private pioEntryEffect As PpEntryEffect = PpEntryEffect.ppEffectNone
        Private pioHidden As MsoTriState = MsoTriState.msoFalse
        Private pioAdvanceOnTime As MsoTriState = MsoTriState.msoFalse
        Private pioAdvanceOnClick As MsoTriState = MsoTriState.msoTrue
        Private psAdvanceTime As Single
        Private ReadOnly pioSound As New SoundEffect

        Public Sub New()
            Owners.Add(Me)
        End Sub

        Friend Sub New(ByVal transitions As IEnumerable(Of SlideShowTransition))
            Owners.AddRange(transitions)
        End Sub

        Private Function Read(Of T)(ByVal getter As Func(Of SlideShowTransition, T), ByVal mixed As T) As T
            If Owners.Select(getter).Distinct().Count() > 1 Then Return mixed
            Return getter(Owners(0))
        End Function

        Public Property EntryEffect As PpEntryEffect
            Get
                Return Read(Function(o) o.pioEntryEffect, PpEntryEffect.ppEffectMixed)
            End Get
            Set(ByVal value As PpEntryEffect)
                Owners.ForEach(Sub(o) o.pioEntryEffect = value)
            End Set
        End Property

        Public Property Hidden As MsoTriState
            Get
                Return Read(Function(o) o.pioHidden, MsoTriState.msoTriStateMixed)
            End Get
            Set(ByVal value As MsoTriState)
                Owners.ForEach(Sub(o) o.pioHidden = value)
            End Set
        End Property

        Public Property AdvanceOnTime As MsoTriState
            Get
                Return Read(Function(o) o.pioAdvanceOnTime, MsoTriState.msoTriStateMixed)
            End Get
            Set(ByVal value As MsoTriState)
                Owners.ForEach(Sub(o) o.pioAdvanceOnTime = value)
            End Set
        End Property

        Public Property AdvanceOnClick As MsoTriState
            Get
                Return Read(Function(o) o.pioAdvanceOnClick, MsoTriState.msoTriStateMixed)
            End Get
            Set(ByVal value As MsoTriState)
                Owners.ForEach(Sub(o) o.pioAdvanceOnClick = value)
            End Set
        End Property

        Public Property AdvanceTime As Single
            Get
                Return Read(Function(o) o.psAdvanceTime, -2)
            End Get
            Set(ByVal value As Single)
                Owners.ForEach(Sub(o) o.psAdvanceTime = value)
            End Set
        End Property

        Public ReadOnly Property SoundEffect As SoundEffect
            Get
                If Owners.Count = 1 AndAlso Owners(0) Is Me Then Return pioSound
                Return New SoundEffect(Owners.Select(Function(o) o.pioSound))
            End Get
        End Property
    End Class

    Public Class Timing
        Public Property TriggerType As MsoAnimTriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick
        Public Property TriggerDelayTime As Single
        Public Property Duration As Single = 0.5
    End Class

    Public Class EffectInformation
        Public Property AfterEffect As MsoAnimAfterEffect = MsoAnimAfterEffect.msoAnimAfterEffectNone
    End Class

    Public Class Effect
        Public ReadOnly Property Shape As Shape
        Public Property EffectType As MsoAnimEffect
        Public ReadOnly Property Timing As New Timing
        Public ReadOnly Property EffectInformation As New EffectInformation

        Friend Sub New(ByVal shape As Shape, ByVal effectType As MsoAnimEffect)
            Me.Shape = shape
            Me.EffectType = effectType
        End Sub

        ''' <summary>As the animation pane names it: the shape's text, or else its name.</summary>
        Public ReadOnly Property DisplayName As String
            Get
                Dim sText As String = Shape.TextFrame.TextRange.Paragraphs(1).Text.TrimEnd(ChrW(13))
                Return If(sText <> "", sText, Shape.Name)
            End Get
        End Property

        Public Sub Delete()
            Shape.Parent.Owner.TimeLine.MainSequence.Items.Remove(Me)
        End Sub

        ''' <summary>The place (from 1) of the effect in its sequence.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return Shape.Parent.Owner.TimeLine.MainSequence.Items.IndexOf(Me) + 1
            End Get
        End Property
    End Class

    Public Class Sequence
        Inherits PpCollection(Of Effect)

        ''' <summary>
        ''' Level is ignored in this stub. In PowerPoint it sets how the shape's text is animated by
        ''' level.
        ''' </summary>
        Public Function AddEffect(ByVal Shape As Shape, ByVal effectId As MsoAnimEffect, Optional ByVal Level As Integer = 0, Optional ByVal trigger As MsoAnimTriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick, Optional ByVal Index As Integer = -1) As Effect
            Dim oEffect As New Effect(Shape, effectId)
            oEffect.Timing.TriggerType = trigger
            If Index < 1 OrElse Index > Items.Count Then Items.Add(oEffect) Else Items.Insert(Index - 1, oEffect)
            Return oEffect
        End Function
    End Class

    Public Class TimeLine
        Public ReadOnly Property MainSequence As New Sequence

        Friend Sub New(ByVal slide As Slide)
        End Sub
    End Class

    Public Class Comment
        Public Property Text As String
        Public Property Author As String
        Public Property Left As Single
        Public Property Top As Single
        Friend Owner As Comments

        Public Sub Delete()
            Owner.Items.Remove(Me)
        End Sub
    End Class

    Public Class Comments
        Inherits PpCollection(Of Comment)

        ''' <summary>
        ''' AuthorInitials is dropped in this stub, whereas PowerPoint keeps it as the comment's
        ''' AuthorInitials.
        ''' </summary>
        Public Function Add(ByVal Left As Single, ByVal Top As Single, ByVal Author As String, ByVal AuthorInitials As String, ByVal Text As String) As Comment
            Dim oComment As New Comment With {.Left = Left, .Top = Top, .Author = Author, .Text = Text, .Owner = Me}
            Items.Add(oComment)
            Return oComment
        End Function
    End Class

    ''' <summary>A link; one set on a text range shows in its slide's Hyperlinks once it has an address.</summary>
    Public Class Hyperlink
        Friend Slide As Slide
        Private psAddress As String = ""
        Private psSubAddress As String = ""
        Public Property Type As MsoHyperlinkType = MsoHyperlinkType.msoHyperlinkShape
        Public Property TextToDisplay As String = ""

        Public Property Address As String
            Get
                Return psAddress
            End Get
            Set(ByVal value As String)
                psAddress = value
                Register()
            End Set
        End Property

        Public Property SubAddress As String
            Get
                Return psSubAddress
            End Get
            Set(ByVal value As String)
                psSubAddress = value
                Register()
            End Set
        End Property

        Private Sub Register()
            If Slide IsNot Nothing AndAlso Not Slide.Hyperlinks.Items.Contains(Me) Then Slide.Hyperlinks.Items.Add(Me)
        End Sub
    End Class

    ''' <summary>The hyperlinks of a slide: those set on its text ranges and shapes.</summary>
    Public Class Hyperlinks
        Inherits PpCollection(Of Hyperlink)

        Friend Sub New(ByVal slide As Slide)
        End Sub
    End Class

End Namespace
