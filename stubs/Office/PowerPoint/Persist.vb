' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): how a
' presentation is written to a file and read back. The stand-in's own file is a small XML document
' (<presentation>); saved as ppSaveAsXMLPresentation it is a flat package (pkg:package) of PresentationML
' parts, as PowerPoint writes that format.
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Friend NotInheritable Class Persist

        Private Sub New()
        End Sub

        Friend Shared Sub Save(ByVal presentation As Presentation, ByVal fileName As String, ByVal format As PpSaveAsFileType)
            If format = PpSaveAsFileType.ppSaveAsXMLPresentation Then
                FlatPackage.Write(presentation).Save(fileName)
            ElseIf format = PpSaveAsFileType.ppSaveAsHTML OrElse format = PpSaveAsFileType.ppSaveAsWebArchive Then
                WebPage.Write(presentation, fileName, format = PpSaveAsFileType.ppSaveAsWebArchive, 1, presentation.Slides.Count)
            Else
                ' This branch writes the stub's own XML element. PowerPoint instead saves a binary
                ' .ppt for the 97-2003 formats and a zipped Open XML package for the others. Here
                ' a 97-2003 save differs only by the format attribute.
                Dim oRoot As XElement = Write(presentation)
                If format = PpSaveAsFileType.ppSaveAsPresentation OrElse format = PpSaveAsFileType.ppSaveAsTemplate OrElse (format = PpSaveAsFileType.ppSaveAsDefault AndAlso presentation.CompatibilityMode) Then oRoot.Add(New XAttribute("format", "97-2003"))
                oRoot.Save(fileName)
            End If
        End Sub

        ''' <summary>
        ''' Only a file whose root is this stub's presentation element loads here. A flat package
        ''' written by Save with ppSaveAsXMLPresentation, or a real .ppt or .pptx file, ends in a
        ''' COMException, while PowerPoint opens all three.
        ''' </summary>
        Friend Shared Sub Load(ByVal presentation As Presentation, ByVal fileName As String)
            Dim oRoot As XElement
            Try
                oRoot = XElement.Load(fileName)
            Catch ex As Xml.XmlException
                Throw New System.Runtime.InteropServices.COMException("PowerPoint cannot read " & fileName, ex)
            End Try
            If oRoot.Name.LocalName <> "presentation" Then Throw New System.Runtime.InteropServices.COMException("PowerPoint cannot read " & fileName)
            Read(presentation, oRoot)
            presentation.CompatibilityMode = (CStr(oRoot.Attribute("format")) = "97-2003")
        End Sub

        Private Shared Function Write(ByVal p As Presentation) As XElement
            Return New XElement("presentation",
                New XAttribute("templateName", If(p.TemplateName, "")),
                New XAttribute("final", p.Final),
                New XAttribute("snapToGrid", CInt(p.SnapToGrid)),
                New XAttribute("slideSize", CInt(p.PageSetup.SlideSize)),
                New XAttribute("pointerColor", p.SlideShowSettings.PointerColor.RGB),
                WriteTags(p.Tags),
                p.Signatures.Select(Function(g) New XElement("signature", New XAttribute("text", If(g.Details.SignatureText, "")))),
                p.Designs.Items.Select(Function(d) New XElement("design", New XAttribute("name", d.Name),
                    New XAttribute("background", d.SlideMaster.Background.Fill.ForeColor.RGB),
                    WriteTheme(d.SlideMaster.Theme),
                    New XElement("bodyStyle", WriteText(d.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.Store)),
                    New XElement("master", WriteShapes(d.SlideMaster.Shapes)),
                    d.SlideMaster.CustomLayouts.Items.Select(Function(l) New XElement("layout", New XAttribute("name", l.Name), WriteShapes(l.Shapes))))),
                p.Slides.Items.Select(Function(s) New XElement("slide",
                    New XAttribute("layout", CInt(s.Layout)),
                    New XAttribute("customLayout", If(s.CustomLayout Is Nothing, 0, s.CustomLayout.Index)),
                    New XAttribute("design", s.Design.Index),
                    New XAttribute("name", If(s.Name, "")),
                    WriteTags(s.Tags),
                    WriteTransition(s.SlideShowTransition),
                    New XElement("notes", WriteShapes(s.NotesSlide.Shapes)),
                    s.Comments.Items.Select(Function(c) New XElement("comment", New XAttribute("author", If(c.Author, "")), c.Text)),
                    WriteShapes(s.Shapes),
                    s.TimeLine.MainSequence.Items.Select(Function(e) New XElement("effect", New XAttribute("shape", s.Shapes.Items.IndexOf(e.Shape) + 1),
                        New XAttribute("type", CInt(e.EffectType)), New XAttribute("trigger", CInt(e.Timing.TriggerType)), New XAttribute("delay", e.Timing.TriggerDelayTime),
                        New XAttribute("after", CInt(e.EffectInformation.AfterEffect)))))))
        End Function

        Private Shared Function WriteTags(ByVal tags As Tags) As IEnumerable(Of XElement)
            Return tags.Values.Select(Function(t) New XElement("tag", New XAttribute("name", t.Key), New XAttribute("value", t.Value)))
        End Function

        Private Shared Function WriteShapes(ByVal shapes As IEnumerable) As IEnumerable(Of XElement)
            Return shapes.Cast(Of Shape)().Select(Function(s) WriteShape(s))
        End Function

        Private Shared Function WriteShape(ByVal s As Shape) As XElement
            Return New XElement("shape",
                New XAttribute("name", If(s.Name, "")),
                New XAttribute("type", CInt(s.Type)),
                New XAttribute("autoShape", CInt(s.AutoShapeType)),
                New XAttribute("placeholder", CInt(s.PlaceholderFormat.Type)),
                New XAttribute("left", s.Left), New XAttribute("top", s.Top),
                New XAttribute("width", s.Width), New XAttribute("height", s.Height),
                New XAttribute("rotation", s.Rotation),
                New XAttribute("fill", s.Fill.ForeColor.RGB),
                New XAttribute("fillType", CInt(s.Fill.Type)),
                New XAttribute("progId", s.OLEFormat.ProgID),
                New XAttribute("hasChart", s.HasChart = MsoTriState.msoTrue),
                New XAttribute("chartType", s.Chart.ChartType),
                New XAttribute("series", s.Chart.SeriesCount),
                New XAttribute("hasSmartArt", s.HasSmartArt = MsoTriState.msoTrue),
                If(s.HasSmartArt = MsoTriState.msoTrue, New XElement("smartArt", New XAttribute("layout", s.SmartArt.Layout), New XAttribute("color", s.SmartArt.Color), New XAttribute("style", s.SmartArt.QuickStyle),
                    s.SmartArt.AllNodes.Items.Select(Function(n) New XElement("node", New XAttribute("level", n.Level)))), Nothing),
                If(s.TableData Is Nothing, Nothing, New XElement("table", New XAttribute("rows", s.TableData.RowList.Count), New XAttribute("columns", s.TableData.ColumnList.Count))),
                WriteTags(s.Tags),
                New XElement("anim", New XAttribute("entry", CInt(s.AnimationSettings.EntryEffect)), New XAttribute("level", CInt(s.AnimationSettings.TextLevelEffect)),
                             New XAttribute("unit", CInt(s.AnimationSettings.TextUnitEffect)), New XAttribute("after", CInt(s.AnimationSettings.AfterEffect))),
                WriteText(s.TextFrame.Store),
                s.Members.Select(Function(m) WriteShape(m)))
        End Function

        Private Shared Function WriteText(ByVal store As TextStore) As XElement
            If store.Chars.Count = 0 Then Return Nothing
            Dim oText As New XElement("text")
            Dim oRuns = store.Units("p", 0, store.Chars.Count)
            For i As Integer = 0 To oRuns.Count - 1
                Dim oPara As ParaFormat = store.Paras(Math.Min(i, store.Paras.Count - 1))
                Dim oElement As New XElement("p", New XAttribute("level", oPara.IndentLevel), New XAttribute("align", CInt(oPara.Alignment)),
                                             New XAttribute("before", oPara.SpaceBefore), New XAttribute("after", oPara.SpaceAfter), New XAttribute("within", oPara.SpaceWithin))
                Dim iStart As Integer = oRuns(i)(0)
                Dim iEnd As Integer = iStart + oRuns(i)(1)
                If iEnd > iStart AndAlso store.Chars(iEnd - 1) = vbCr Then iEnd -= 1
                Dim j As Integer = iStart
                While j < iEnd
                    Dim oFormat As CharFormat = store.Formats(j)
                    Dim k As Integer = j
                    While k < iEnd AndAlso SameFormat(store.Formats(k), oFormat)
                        k += 1
                    End While
                    oElement.Add(New XElement("r", New XAttribute("font", oFormat.Name), New XAttribute("size", oFormat.Size),
                                              New XAttribute("b", oFormat.Bold), New XAttribute("i", oFormat.Italic), New XAttribute("u", oFormat.Underline),
                                              New String(store.Chars.GetRange(j, k - j).ToArray())))
                    j = k
                End While
                oText.Add(oElement)
            Next
            Return oText
        End Function

        Private Shared Function SameFormat(ByVal a As CharFormat, ByVal b As CharFormat) As Boolean
            Return a.Name = b.Name AndAlso a.Size = b.Size AndAlso a.Bold = b.Bold AndAlso a.Italic = b.Italic AndAlso a.Underline = b.Underline
        End Function

        Private Shared Sub Read(ByVal p As Presentation, ByVal root As XElement)
            p.TemplateName = If(root.Attribute("templateName")?.Value, "")
            p.Final = CBool(If(root.Attribute("final")?.Value, "False"))
            p.SnapToGrid = CType(CInt(If(root.Attribute("snapToGrid")?.Value, "-1")), MsoTriState)
            p.PageSetup.SlideSize = CType(CInt(If(root.Attribute("slideSize")?.Value, "1")), PpSlideSizeType)
            p.SlideShowSettings.PointerColor.RGB = CInt(If(root.Attribute("pointerColor")?.Value, "0"))
            ReadTags(p.Tags, root)
            For Each oSignature As XElement In root.Elements("signature")
                Dim oNew As New Signature
                oNew.Details.SignatureText = CStr(oSignature.Attribute("text"))
                p.Signatures.Add(oNew)
            Next
            For Each oDesign As XElement In root.Elements("design")
                Dim d As Design = p.Designs.Add(CStr(oDesign.Attribute("name")))
                d.SlideMaster.Background.Fill.ForeColor.RGB = CInt(If(oDesign.Attribute("background")?.Value, "0"))
                ReadTheme(d.SlideMaster.Theme, oDesign.Element("theme"))
                If oDesign.Element("bodyStyle") IsNot Nothing Then ReadText(d.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.Store, oDesign.Element("bodyStyle").Element("text"))
                If oDesign.Element("master") IsNot Nothing Then
                    d.SlideMaster.Shapes.Items.Clear()
                    ReadShapes(d.SlideMaster.Shapes, oDesign.Element("master"))
                End If
                If oDesign.Elements("layout").Any() Then
                    d.SlideMaster.CustomLayouts.Items.Clear()
                    For Each oLayout As XElement In oDesign.Elements("layout")
                        Dim l As CustomLayout = d.SlideMaster.CustomLayouts.Add(CStr(oLayout.Attribute("name")))
                        l.Shapes.Items.Clear()
                        ReadShapes(l.Shapes, oLayout)
                    Next
                End If
            Next
            If p.Designs.Count = 0 Then p.Designs.Add("Office Theme")
            For Each oSlide As XElement In root.Elements("slide")
                Dim iDesign As Integer = Math.Min(Math.Max(CInt(If(oSlide.Attribute("design")?.Value, "1")), 1), p.Designs.Count)
                Dim oLayouts As CustomLayouts = p.Designs(iDesign).SlideMaster.CustomLayouts
                Dim iLayout As Integer = Math.Min(Math.Max(CInt(If(oSlide.Attribute("customLayout")?.Value, "2")), 1), oLayouts.Count)
                Dim s As Slide = p.Slides.AddSlide(p.Slides.Count + 1, oLayouts(iLayout))
                s.Layout = CType(CInt(If(oSlide.Attribute("layout")?.Value, "16")), PpSlideLayout)
                s.Name = If(oSlide.Attribute("name")?.Value, "")
                If s.Name = "" Then s.Name = "Slide" & s.SlideID
                ReadTags(s.Tags, oSlide)
                ReadTransition(s.SlideShowTransition, oSlide.Element("transition"))
                s.Shapes.Items.Clear()
                ReadShapes(s.Shapes, oSlide)
                s.TimeLine.MainSequence.Items.Clear()
                For Each oEffect As XElement In oSlide.Elements("effect")
                    Dim oShape As Shape = s.Shapes(CInt(Number(oEffect, "shape", 1)))
                    Dim oNew As Effect = s.TimeLine.MainSequence.AddEffect(oShape, CType(CInt(Number(oEffect, "type", 0)), MsoAnimEffect), 0, CType(CInt(Number(oEffect, "trigger", 1)), MsoAnimTriggerType))
                    oNew.Timing.TriggerDelayTime = Number(oEffect, "delay", 0)
                    oNew.EffectInformation.AfterEffect = CType(CInt(Number(oEffect, "after", 0)), MsoAnimAfterEffect)
                Next
                If oSlide.Element("notes") IsNot Nothing Then
                    s.NotesSlide.Shapes.Items.Clear()
                    ReadShapes(s.NotesSlide.Shapes, oSlide.Element("notes"))
                End If
                For Each oComment As XElement In oSlide.Elements("comment")
                    ' Comments come back at 0,0 with no initials, since this stub's file keeps
                    ' only each comment's author and text. A PowerPoint file keeps each comment's
                    ' position, author initials and time.
                    s.Comments.Add(0, 0, CStr(oComment.Attribute("author")), "", oComment.Value)
                Next
            Next
        End Sub

        ''' <summary>A theme: its twelve colours (RGB, in the order of MsoThemeColorSchemeIndex) and its
        ''' major and minor fonts (one per MsoFontLanguageIndex, "|"-separated).</summary>
        Private Shared Function WriteTheme(ByVal theme As OfficeTheme) As XElement
            Return New XElement("theme",
                New XAttribute("colors", String.Join(",", Enumerable.Range(1, 12).Select(Function(i) theme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB))),
                New XAttribute("major", String.Join("|", Enumerable.Range(1, 3).Select(Function(i) theme.ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name))),
                New XAttribute("minor", String.Join("|", Enumerable.Range(1, 3).Select(Function(i) theme.ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name))))
        End Function

        Private Shared Sub ReadTheme(ByVal theme As OfficeTheme, ByVal element As XElement)
            If element Is Nothing Then Return
            Dim sColors As String() = If(element.Attribute("colors")?.Value, "").Split(","c)
            For i As Integer = 1 To Math.Min(12, sColors.Length)
                If sColors(i - 1) <> "" Then theme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB = CInt(sColors(i - 1))
            Next
            Dim sMajor As String() = If(element.Attribute("major")?.Value, "").Split("|"c)
            Dim sMinor As String() = If(element.Attribute("minor")?.Value, "").Split("|"c)
            For i As Integer = 1 To 3
                theme.ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name = If(i <= sMajor.Length, sMajor(i - 1), "")
                theme.ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name = If(i <= sMinor.Length, sMinor(i - 1), "")
            Next
        End Sub

        ''' <summary>How the slide comes on in a show: effect, sound, timing, hidden.</summary>
        Private Shared Function WriteTransition(ByVal t As SlideShowTransition) As XElement
            Return New XElement("transition", New XAttribute("effect", CInt(t.EntryEffect)), New XAttribute("sound", t.SoundEffect.Name),
                                New XAttribute("soundType", CInt(t.SoundEffect.Type)), New XAttribute("onTime", CInt(t.AdvanceOnTime)),
                                New XAttribute("time", t.AdvanceTime), New XAttribute("hidden", CInt(t.Hidden)))
        End Function

        Private Shared Sub ReadTransition(ByVal t As SlideShowTransition, ByVal e As XElement)
            If e Is Nothing Then Return
            t.EntryEffect = CType(CInt(Number(e, "effect", 0)), PpEntryEffect)
            t.SoundEffect.Name = If(e.Attribute("sound")?.Value, "")
            t.SoundEffect.Type = CType(CInt(Number(e, "soundType", 0)), PpSoundEffectType)
            t.AdvanceOnTime = CType(CInt(Number(e, "onTime", 0)), MsoTriState)
            t.AdvanceTime = Number(e, "time", 0)
            t.Hidden = CType(CInt(Number(e, "hidden", 0)), MsoTriState)
        End Sub

        ''' <summary>Fills a text store (emptied first) from a <text> element: paragraphs with their level and
        ''' alignment, runs with their font, size and styles.</summary>
        Private Shared Sub ReadText(ByVal oStore As TextStore, ByVal oText As XElement)
            If oText Is Nothing Then Return
            oStore.Replace(0, oStore.Chars.Count, "")
            oStore.Paras.RemoveRange(1, oStore.Paras.Count - 1)
            Dim bFirst As Boolean = True
            For Each oPara As XElement In oText.Elements("p")
                If Not bFirst Then oStore.Replace(oStore.Chars.Count, 0, vbCr)
                bFirst = False
                Dim oFormat As ParaFormat = oStore.Paras.Last()
                oFormat.IndentLevel = CInt(Number(oPara, "level", 1))
                oFormat.Alignment = CType(CInt(Number(oPara, "align", 1)), PpParagraphAlignment)
                oFormat.SpaceBefore = Number(oPara, "before", 0)
                oFormat.SpaceAfter = Number(oPara, "after", 0)
                oFormat.SpaceWithin = Number(oPara, "within", 1)
                For Each oRun As XElement In oPara.Elements("r")
                    Dim iStart As Integer = oStore.Chars.Count
                    oStore.Replace(iStart, 0, oRun.Value)
                    For i As Integer = iStart To oStore.Chars.Count - 1
                        With oStore.Formats(i)
                            .Name = If(oRun.Attribute("font")?.Value, .Name)
                            .Size = Number(oRun, "size", .Size)
                            .Bold = CBool(If(oRun.Attribute("b")?.Value, "False"))
                            .Italic = CBool(If(oRun.Attribute("i")?.Value, "False"))
                            .Underline = CBool(If(oRun.Attribute("u")?.Value, "False"))
                        End With
                    Next
                Next
                If Not oPara.Elements("r").Any() AndAlso oPara.Value <> "" Then oStore.Replace(oStore.Chars.Count, 0, oPara.Value)
            Next
        End Sub

        ''' <summary>A copy of a shape (its properties, text, tags and members) on the given shapes.</summary>
        Friend Shared Function CopyShape(ByVal shape As Shape, ByVal shapes As Shapes) As Shape
            ' The copy has only what WriteShape records. Its alternative text is not set from the
            ' original, and its table keeps only its row and column counts. A shape duplicated in
            ' PowerPoint keeps both its alternative text and its cell contents.
            Return ReadShape(shapes, WriteShape(shape))
        End Function

        Private Shared Sub ReadTags(ByVal tags As Tags, ByVal element As XElement)
            For Each oTag As XElement In element.Elements("tag")
                tags.Add(CStr(oTag.Attribute("name")), CStr(oTag.Attribute("value")))
            Next
        End Sub

        Private Shared Sub ReadShapes(ByVal shapes As Shapes, ByVal element As XElement)
            For Each oShape As XElement In element.Elements("shape")
                shapes.Append(ReadShape(shapes, oShape), "Shape")
            Next
        End Sub

        Private Shared Function Number(ByVal element As XElement, ByVal name As String, ByVal fallback As Single) As Single
            Dim oAttribute As XAttribute = element.Attribute(name)
            Return If(oAttribute Is Nothing, fallback, Single.Parse(oAttribute.Value, Globalization.CultureInfo.InvariantCulture))
        End Function

        Private Shared Function ReadShape(ByVal shapes As Shapes, ByVal e As XElement) As Shape
            Dim s As New Shape(shapes) With {
                .Name = CStr(e.Attribute("name")),
                .Type = CType(CInt(Number(e, "type", 1)), MsoShapeType),
                .AutoShapeType = CType(CInt(Number(e, "autoShape", 1)), MsoAutoShapeType),
                .Left = Number(e, "left", 0), .Top = Number(e, "top", 0),
                .Width = Number(e, "width", 100), .Height = Number(e, "height", 100),
                .Rotation = Number(e, "rotation", 0)}
            s.PlaceholderFormat.Type = CType(CInt(Number(e, "placeholder", 7)), PpPlaceholderType)
            s.Fill.ForeColor.RGB = CInt(Number(e, "fill", 0))
            s.Fill.Type = CType(CInt(Number(e, "fillType", 1)), MsoFillType)
            s.OLEFormat.ProgID = If(e.Attribute("progId")?.Value, "")
            If CBool(If(e.Attribute("hasChart")?.Value, CStr(s.Type = MsoShapeType.msoChart))) Then s.HasChart = MsoTriState.msoTrue
            If CBool(If(e.Attribute("hasSmartArt")?.Value, CStr(s.Type = MsoShapeType.msoSmartArt))) Then s.HasSmartArt = MsoTriState.msoTrue
            If e.Attribute("chartType") IsNot Nothing Then s.Chart.ChartType = CInt(e.Attribute("chartType"))
            If e.Attribute("series") IsNot Nothing Then s.Chart.SeriesCount = CInt(e.Attribute("series"))
            Dim oSmartArt As XElement = e.Element("smartArt")
            If oSmartArt IsNot Nothing Then
                s.SmartArt.Layout = If(oSmartArt.Attribute("layout")?.Value, s.SmartArt.Layout)
                s.SmartArt.Color = If(oSmartArt.Attribute("color")?.Value, s.SmartArt.Color)
                s.SmartArt.QuickStyle = If(oSmartArt.Attribute("style")?.Value, s.SmartArt.QuickStyle)
                s.SmartArt.AllNodes.Items.Clear()
                s.SmartArt.AllNodes.Items.AddRange(oSmartArt.Elements("node").Select(Function(n) New SmartArtNode With {.Owner = s.SmartArt, .pioLevel = CInt(Number(n, "level", 1))}))
            End If
            Dim oTable As XElement = e.Element("table")
            If oTable IsNot Nothing Then s.TableData = New Table(CInt(oTable.Attribute("rows")), CInt(oTable.Attribute("columns")), s.Width, s.Height)
            ReadTags(s.Tags, e)
            Dim oAnim As XElement = e.Element("anim")
            If oAnim IsNot Nothing Then
                s.AnimationSettings.EntryEffect = CType(CInt(Number(oAnim, "entry", 0)), PpEntryEffect)
                s.AnimationSettings.TextLevelEffect = CType(CInt(Number(oAnim, "level", 0)), PpTextLevelEffect)
                s.AnimationSettings.TextUnitEffect = CType(CInt(Number(oAnim, "unit", 0)), PpTextUnitEffect)
                s.AnimationSettings.AfterEffect = CType(CInt(Number(oAnim, "after", 0)), PpAfterEffect)
            End If
            ReadText(s.TextFrame.Store, e.Element("text"))
            For Each oMember As XElement In e.Elements("shape")
                Dim m As Shape = ReadShape(shapes, oMember)
                m.GroupParent = s
                s.Members.Add(m)
            Next
            Return s
        End Function

    End Class

    ''' <summary>The flat XML package PowerPoint writes for ppSaveAsXMLPresentation: one pkg:part per
    ''' PresentationML part, with the slides' shapes, texts and tags.</summary>
    Friend NotInheritable Class FlatPackage

        Private Shared ReadOnly Pkg As XNamespace = "http://schemas.microsoft.com/office/2006/xmlPackage"
        Private Shared ReadOnly P As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
        Private Shared ReadOnly A As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Private Shared ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Private Shared ReadOnly C As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/chart"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every part gets the content type application/xml here. PowerPoint gives each part its
        ''' own type, such as application/vnd.openxmlformats-officedocument.presentationml.slide+xml
        ''' for a slide.
        ''' </summary>
        Private Shared Function Part(ByVal name As String, ByVal content As XElement) As XElement
            Return New XElement(Pkg + "part", New XAttribute(Pkg + "name", name),
                                New XAttribute(Pkg + "contentType", "application/xml"),
                                New XElement(Pkg + "xmlData", content))
        End Function

        Friend Shared Function Write(ByVal presentation As Presentation) As XDocument
            Dim oPackage As New XElement(Pkg + "package", New XAttribute(XNamespace.Xmlns + "pkg", Pkg.NamespaceName))
            ' The presentation part here holds only the slide list and the slide size.
            ' PowerPoint's also lists the slide masters in p:sldMasterIdLst and the notes size,
            ' and its r:id values resolve through a presentation relationships part, which this
            ' stub never writes.
            oPackage.Add(Part("/ppt/presentation.xml", New XElement(P + "presentation",
                New XAttribute(XNamespace.Xmlns + "p", P.NamespaceName), New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute(XNamespace.Xmlns + "r", R.NamespaceName),
                New XElement(P + "sldIdLst", presentation.Slides.Items.Select(Function(s) New XElement(P + "sldId", New XAttribute("id", s.SlideID), New XAttribute(R + "id", "rId" & s.SlideIndex)))),
                New XElement(P + "sldSz", New XAttribute("cx", CLng(presentation.PageSetup.SlideWidth * 12700)), New XAttribute("cy", CLng(presentation.PageSetup.SlideHeight * 12700))))))
            For Each oSlide As Slide In presentation.Slides
                oPackage.Add(Part("/ppt/slides/slide" & oSlide.SlideIndex & ".xml", New XElement(P + "sld",
                    New XAttribute(XNamespace.Xmlns + "p", P.NamespaceName), New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute(XNamespace.Xmlns + "r", R.NamespaceName),
                    New XElement(P + "cSld", New XElement(P + "spTree", oSlide.Shapes.Items.Select(Function(s) Shape(s)))))))
            Next
            ' The SmartArt graphics: a slide's relationships name each one's layout part, which gives its id and category.
            Dim Rel As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
            Dim Dgm As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
            Dim iDiagram As Integer = 0
            For Each oSlide As Slide In presentation.Slides
                Dim oRels As New XElement(Rel + "Relationships")
                For Each oShape As Shape In oSlide.Shapes.Items.Where(Function(sh) sh.HasSmartArt = MsoTriState.msoTrue)
                    iDiagram += 1
                    ' PowerPoint also writes each diagram's data and drawing parts. This stub
                    ' writes only the layout, colours and style definitions, each holding just its
                    ' uniqueId and one category.
                    For Each oDef In {Tuple.Create("Layout", "layout", "layoutDef", SmartArt.Layouts(oShape.SmartArt.Layout)),
                                      Tuple.Create("Colors", "colors", "colorsDef", SmartArt.ColorSets(oShape.SmartArt.Color)),
                                      Tuple.Create("QuickStyle", "quickStyle", "styleDef", SmartArt.Styles(oShape.SmartArt.QuickStyle))}
                        oRels.Add(New XElement(Rel + "Relationship", New XAttribute("Id", "rId" & oRels.Elements().Count() + 1), New XAttribute("Type", R.NamespaceName & "/diagram" & oDef.Item1), New XAttribute("Target", "../diagrams/" & oDef.Item2 & iDiagram & ".xml")))
                        oPackage.Add(Part("/ppt/diagrams/" & oDef.Item2 & iDiagram & ".xml", New XElement(Dgm + oDef.Item3, New XAttribute(XNamespace.Xmlns + "dgm", Dgm.NamespaceName),
                            New XAttribute("uniqueId", "urn:microsoft.com/office/officeart/2005/8/" & If(oDef.Item1 = "QuickStyle", "quickstyle", oDef.Item2) & "/" & oDef.Item4(0)),
                            New XElement(Dgm + "catLst", New XElement(Dgm + "cat", New XAttribute("type", oDef.Item4(1)), New XAttribute("pri", 1000))))))
                    Next
                Next
                ' A slide's relationships part appears here only when the slide has SmartArt.
                ' PowerPoint writes one for every slide, since each slide refers at least to its
                ' slide layout.
                If oRels.HasElements Then oPackage.Add(Part("/ppt/slides/_rels/slide" & oSlide.SlideIndex & ".xml.rels", oRels))
            Next
            ' The slide masters' parts (one per design) with their background.
            For Each oDesign As Design In presentation.Designs.Items
                oPackage.Add(Part("/ppt/slideMasters/slideMaster" & (presentation.Designs.Items.IndexOf(oDesign) + 1) & ".xml", New XElement(P + "sldMaster",
                    New XAttribute(XNamespace.Xmlns + "p", P.NamespaceName), New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute(XNamespace.Xmlns + "r", R.NamespaceName),
                    New XElement(P + "cSld", New XElement(P + "bg", New XElement(P + "bgPr", Fill(oDesign.SlideMaster.Background.Fill)))))))
            Next
            ' The charts' parts, numbered in the order the slides show them.
            Dim iChart As Integer = 0
            For Each oShape As Shape In presentation.Slides.Items.SelectMany(Function(sl) sl.Shapes.Items).Where(Function(sh) sh.HasChart = MsoTriState.msoTrue)
                iChart += 1
                oPackage.Add(Part("/ppt/charts/chart" & iChart & ".xml", ChartSpace(oShape.Chart)))
            Next
            Return New XDocument(New XProcessingInstruction("mso-application", "progid=""PowerPoint.Show"""), oPackage)
        End Function

        Private Shared Function Shape(ByVal s As Shape) As XElement
            Dim oNv As New XElement(P + "cNvPr", New XAttribute("id", s.Id), New XAttribute("name", If(s.Name, "")), New XAttribute("descr", s.AlternativeText))
            Dim oOff As New XElement(A + "xfrm", New XElement(A + "off", New XAttribute("x", CLng(s.Left * 12700)), New XAttribute("y", CLng(s.Top * 12700))),
                                     New XElement(A + "ext", New XAttribute("cx", CLng(s.Width * 12700)), New XAttribute("cy", CLng(s.Height * 12700))))
            Select Case s.Type
                Case MsoShapeType.msoGroup
                    Return New XElement(P + "grpSp", New XElement(P + "nvGrpSpPr", oNv), New XElement(P + "grpSpPr", oOff), s.Members.Select(Function(m) Shape(m)))
                Case MsoShapeType.msoPicture
                    Return New XElement(P + "pic", New XElement(P + "nvPicPr", oNv), New XElement(P + "spPr", oOff))
                Case MsoShapeType.msoTable
                    Return New XElement(P + "graphicFrame", New XElement(P + "nvGraphicFramePr", oNv), New XElement(P + "xfrm", oOff.Elements()),
                        New XElement(A + "graphic", New XElement(A + "graphicData", New XAttribute("uri", A.NamespaceName & "/table"), Table(s.TableData))))
                Case MsoShapeType.msoChart, MsoShapeType.msoSmartArt, MsoShapeType.msoEmbeddedOLEObject, MsoShapeType.msoLinkedOLEObject
                    ' A graphic frame here has only its name and position. In PowerPoint it also
                    ' holds an a:graphic that points to its chart, diagram or OLE object, so no
                    ' slide here refers to the chart parts written further down.
                    Return New XElement(P + "graphicFrame", New XElement(P + "nvGraphicFramePr", oNv), New XElement(P + "xfrm", oOff.Elements()))
            End Select
            ' PowerPoint writes a:bodyPr ahead of the paragraphs of every text body; this txBody
            ' holds only the paragraphs.
            Return New XElement(P + "sp", New XElement(P + "nvSpPr", oNv), New XElement(P + "spPr", oOff),
                New XElement(P + "txBody", Paragraphs(s.TextFrame.Store)))
        End Function

        ''' <summary>A text body's paragraphs (a:p), each split into runs (a:r) where text typed in this session
        ''' begins or ends; a typed run is marked proofed since typing (dirty="0").</summary>
        Private Shared Function Paragraphs(ByVal store As TextStore) As List(Of XElement)
            Dim oParas As New List(Of XElement) From {New XElement(A + "p")}
            Dim j As Integer = 0
            While j < store.Chars.Count
                If store.Chars(j) = vbCr Then
                    oParas.Add(New XElement(A + "p"))
                    j += 1
                    Continue While
                End If
                Dim k As Integer = j
                While k < store.Chars.Count AndAlso store.Chars(k) <> vbCr AndAlso store.Formats(k).Typed = store.Formats(j).Typed
                    k += 1
                End While
                ' Each run's properties carry only a fixed en-US language and, for typed text,
                ' dirty="0". PowerPoint also writes the run's size, bold, italic and font, and the
                ' language the text actually has.
                oParas.Last().Add(New XElement(A + "r", New XElement(A + "rPr", New XAttribute("lang", "en-US"), If(store.Formats(j).Typed, New XAttribute("dirty", "0"), Nothing)),
                                               New XElement(A + "t", New String(store.Chars.GetRange(j, k - j).ToArray()))))
                j = k
            End While
            Return oParas
        End Function

        ''' <summary>A chart's part (c:chartSpace): its style, title, plot area (group, axes) and legend.</summary>
        Friend Shared Function ChartSpace(ByVal chart As Chart) As XElement
            Return New XElement(C + "chartSpace",
                    New XAttribute(XNamespace.Xmlns + "c", C.NamespaceName), New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute(XNamespace.Xmlns + "r", R.NamespaceName),
                    New XElement(C + "style", New XAttribute("val", chart.ChartStyle)),
                    New XElement(C + "chart", If(chart.HasTitle, New XElement(C + "title"), Nothing),
                        New XElement(C + "plotArea", New XElement(C + "layout"), Plot(chart),
                            {"catAx", "valAx", "serAx"}.Select(Function(sAxis, i) ChartAxis(chart, sAxis, i + 1))),
                        If(chart.HasLegend, New XElement(C + "legend",
                            New XElement(C + "legendPos", New XAttribute("val", New Dictionary(Of Integer, String) From {{-4152, "r"}, {-4131, "l"}, {-4160, "t"}, {-4107, "b"}, {2, "tr"}}(chart.Legend.Position))),
                            If(chart.Legend.IncludeInLayout, Nothing, New XElement(C + "overlay", New XAttribute("val", 1)))), Nothing)))
        End Function

        ''' <summary>A fill: a picture or texture (a:blipFill, its opacity as a:alphaModFix, tiled or stretched), else a solid colour.</summary>
        Private Shared Function Fill(ByVal f As FillFormat) As XElement
            If f.Type = MsoFillType.msoFillPicture OrElse f.Type = MsoFillType.msoFillTextured Then
                Return New XElement(A + "blipFill", New XElement(A + "blip", New XAttribute(R + "embed", "rId1"),
                        If(f.Transparency = 0, Nothing, New XElement(A + "alphaModFix", New XAttribute("amt", CInt(Math.Round((1 - f.Transparency) * 100000)))))),
                    If(f.TextureTile = MsoTriState.msoTrue, New XElement(A + "tile"), New XElement(A + "stretch", New XElement(A + "fillRect"))))
            End If
            Return New XElement(A + "solidFill", New XElement(A + "srgbClr", New XAttribute("val", (f.ForeColor.RGB And &HFF).ToString("X2") & ((f.ForeColor.RGB >> 8) And &HFF).ToString("X2") & ((f.ForeColor.RGB >> 16) And &HFF).ToString("X2"))))
        End Function

        ''' <summary>An axis of the plot area (the series axis only on 3-D charts): c:delete once hidden, its title, its major tick marks.</summary>
        Private Shared Function ChartAxis(ByVal chart As Chart, ByVal name As String, ByVal type As Integer) As XElement
            If type = 3 AndAlso Not chart.HasDepth Then Return Nothing
            If Not chart.HasAxis(type) Then Return New XElement(C + name, New XElement(C + "delete", New XAttribute("val", 1)))
            Dim oAxis As Axis = chart.Axes(type)
            Return New XElement(C + name, If(oAxis.HasTitle, New XElement(C + "title"), Nothing),
                New XElement(C + "majorTickMark", New XAttribute("val", New Dictionary(Of Integer, String) From {{-4142, "none"}, {2, "in"}, {3, "out"}, {4, "cross"}}(oAxis.MajorTickMark))))
        End Function

        ''' <summary>The chart group of a chart's plot area for its type (XlChartType number): the group element,
        ''' bar direction, grouping and one c:ser per series.</summary>
        Private Shared Function Plot(ByVal chart As Chart) As XElement
            Dim oTypes As New Dictionary(Of Integer, String()) From {
                {51, {"barChart", "col", "clustered"}}, {52, {"barChart", "col", "stacked"}}, {53, {"barChart", "col", "percentStacked"}},
                {54, {"bar3DChart", "col", "clustered"}}, {55, {"bar3DChart", "col", "stacked"}}, {56, {"bar3DChart", "col", "percentStacked"}},
                {-4100, {"bar3DChart", "col", "standard"}}, {57, {"barChart", "bar", "clustered"}}, {58, {"barChart", "bar", "stacked"}},
                {59, {"barChart", "bar", "percentStacked"}}, {60, {"bar3DChart", "bar", "clustered"}}, {61, {"bar3DChart", "bar", "stacked"}},
                {62, {"bar3DChart", "bar", "percentStacked"}}, {4, {"lineChart", "", "standard"}}, {63, {"lineChart", "", "stacked"}},
                {64, {"lineChart", "", "percentStacked"}}, {1, {"areaChart", "", "standard"}}, {76, {"areaChart", "", "stacked"}}, {5, {"pieChart", "", ""}}}
            ' Chart types outside this table, such as xlXYScatter, raise a COMException in this
            ' stub, whereas PowerPoint writes a chart part for every chart type.
            If Not oTypes.ContainsKey(chart.ChartType) Then Throw New System.Runtime.InteropServices.COMException("Chart type not drawn by this stand-in: " & chart.ChartType)
            Dim sType As String() = oTypes(chart.ChartType)
            Return New XElement(C + sType(0),
                If(sType(1) = "", Nothing, New XElement(C + "barDir", New XAttribute("val", sType(1)))),
                If(sType(2) = "", Nothing, New XElement(C + "grouping", New XAttribute("val", sType(2)))),
                Enumerable.Range(0, chart.SeriesCount).Select(Function(i) New XElement(C + "ser", New XElement(C + "idx", New XAttribute("val", i)))))
        End Function

        ''' <summary>A table (a:tbl): its grid, rows and cells; a cell's properties carry its vertical anchor and, once
        ''' it has a bevel, its 3-D (material and bevel preset).</summary>
        Private Shared Function Table(ByVal t As Table) As XElement
            Return New XElement(A + "tbl",
                New XElement(A + "tblGrid", t.ColumnList.Select(Function(c) New XElement(A + "gridCol", New XAttribute("w", CLng(c.Width * 12700))))),
                t.RowList.Select(Function(r) New XElement(A + "tr", New XAttribute("h", CLng(r.Height * 12700)),
                    r.CellList.Select(Function(c) New XElement(A + "tc",
                        New XElement(A + "txBody", New XElement(A + "bodyPr"), New XElement(A + "p")),
                        New XElement(A + "tcPr", New XAttribute("anchor", If(c.Shape.TextFrame.VerticalAnchor = MsoVerticalAnchor.msoAnchorMiddle, "ctr", If(c.Shape.TextFrame.VerticalAnchor = MsoVerticalAnchor.msoAnchorBottom, "b", "t"))),
                            If(c.Shape.ThreeD.BevelTopType = MsoBevelType.msoBevelNone, Nothing,
                               New XElement(A + "cell3D", New XAttribute("prstMaterial", Materials(CInt(c.Shape.ThreeD.PresetMaterial) - 1)),
                                   New XElement(A + "bevel", New XAttribute("prst", Preset(c.Shape.ThreeD.BevelTopType.ToString(), "msoBevel")))))))))))
        End Function

        ''' <summary>The DrawingML name of a preset: the object model's name without its prefix, lower camel case.</summary>
        Private Shared Function Preset(ByVal name As String, ByVal prefix As String) As String
            Dim s As String = name.Substring(prefix.Length)
            Return Char.ToLowerInvariant(s(0)) & s.Substring(1)
        End Function

        ''' <summary>DrawingML's material names in the object model's order (msoMaterialMatte = 1...).</summary>
        Private Shared ReadOnly Materials As String() = {"legacyMatte", "legacyPlastic", "legacyMetal", "legacyWireframe", "matte", "plastic", "metal", "warmMatte", "translucentPowder", "powder", "dkEdge", "softEdge", "clear", "flat", "softmetal"}

    End Class

End Namespace
