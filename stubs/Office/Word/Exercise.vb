' Stand-in for Microsoft.Office.Interop.Word (Word 2007): reading the plain exercise files that ship with the
' plug-in. An exercise file is a short XML description (<exercise> with paragraphs, bookmarks, tables,
' fields, comments, revisions, shapes, sections, properties, protection...) that Open builds into a
' document through the object model; documents Word saves are read back from their full saved state.
Friend NotInheritable Class Exercise

    Private Sub New()
    End Sub

    Private Shared Function Attr(ByVal element As XElement, ByVal name As String, Optional ByVal [default] As String = "") As String
        Dim oAttribute As XAttribute = element.Attribute(name)
        Return If(oAttribute Is Nothing, [default], oAttribute.Value)
    End Function

    ''' <summary>The range of paragraph p (1-based) without its paragraph mark, or Start/End positions.</summary>
    Private Shared Function Place(ByVal document As Document, ByVal element As XElement) As Range
        If element.Attribute("p") IsNot Nothing Then
            Dim oRange As Range = document.Paragraphs(CInt(Attr(element, "p"))).Range
            oRange.End -= 1
            Return oRange
        End If
        Return document.Range(CInt(Attr(element, "start", "0")), CInt(Attr(element, "end", "0")))
    End Function

    ''' <summary>A revision's kind: inserted or deleted text, a character or a paragraph format change.</summary>
    Private Shared ReadOnly RevisionTypes As New Dictionary(Of String, WdRevisionType) From {
        {"insert", WdRevisionType.wdRevisionInsert}, {"delete", WdRevisionType.wdRevisionDelete},
        {"format", WdRevisionType.wdRevisionProperty}, {"paragraph", WdRevisionType.wdRevisionParagraphProperty}}

    ''' <summary>
    ''' Word has no reader for this format. Its Documents.Open parses Word's own file formats, while
    ''' this stub builds the document one XML element at a time. Only the element names listed in
    ''' the Select Case below take effect, and any other element is skipped without an error.
    ''' </summary>
    Friend Shared Function Build(ByVal application As _Application, ByVal root As XElement) As Document
        Dim oDocument As New Document(application, New DocData)
        Dim oParagraphs As List(Of XElement) = root.Elements("p").ToList()
        If oParagraphs.Count > 0 Then
            oDocument.Data.Body = New Story(String.Join(vbCr, oParagraphs.Select(Function(p) p.Value.Replace("\f", ChrW(12)))) & vbCr)
        End If
        For i As Integer = 0 To oParagraphs.Count - 1
            Dim oFormat As ParagraphFormat = oDocument.Data.Body.Paras(i)
            Dim oParagraph As New Paragraph(oDocument, oDocument.Data.Body, i)
            oParagraph.Alignment = CType(CInt(Attr(oParagraphs(i), "align", "0")), WdParagraphAlignment)
            oParagraph.FirstLineIndent = CSng(Val(Attr(oParagraphs(i), "indent", "0")))
            oParagraph.LeftIndent = CSng(Val(Attr(oParagraphs(i), "left", "0")))
            oParagraph.OutlineLevel = CType(CInt(Attr(oParagraphs(i), "level", "10")), WdOutlineLevel)
            oFormat.Style = Attr(oParagraphs(i), "style", "Normal")
            oFormat.FontItalic = CInt(Attr(oParagraphs(i), "italic", "0"))
            oFormat.FontColor = CInt(Attr(oParagraphs(i), "color", "0"))
        Next
        For Each oElement As XElement In root.Elements()
            Select Case oElement.Name.LocalName
                Case "bookmark"
                    oDocument.Bookmarks.Add(Attr(oElement, "name"), Place(oDocument, oElement))
                Case "editable"
                    Dim oRange As Range = Place(oDocument, oElement)
                    oDocument.Data.EditableRanges.Add(New Bookmark With {.Name = "", .Start = oRange.Start, .End = oRange.End})
                Case "table"
                    Dim oTable As Table = oDocument.Tables.Add(oDocument.Content, CInt(Attr(oElement, "rows", "1")), CInt(Attr(oElement, "cols", "1")))
                    If oElement.Attribute("style") IsNot Nothing Then oTable.Style = Attr(oElement, "style")
                    For Each oCell As XElement In oElement.Elements("cell")
                        oTable.Cell(CInt(Attr(oCell, "r")), CInt(Attr(oCell, "c"))).Range.Text = oCell.Value.Replace("\r", vbCr).Replace("\v", ChrW(11))
                    Next
                Case "field"
                    Dim oAt As Range = Place(oDocument, oElement)
                    oDocument.Fields.Add(oDocument.Range(oAt.End, oAt.End), Nothing, Attr(oElement, "code"))
                Case "comment"
                    oDocument.Comments.Add(Place(oDocument, oElement), oElement.Value)
                Case "revision"
                    Dim oRange As Range = Place(oDocument, oElement)
                    oDocument.Data.RevisionList.Add(New Revision With {.Start = oRange.Start, .End = oRange.End, .Author = Attr(oElement, "author"), .Type = RevisionTypes(Attr(oElement, "type", "insert")), .DeletedText = Attr(oElement, "deleted")})
                Case "shape"
                    Dim oShape As Shape = oDocument.Shapes.AddShape(CInt(Attr(oElement, "type", "1")), 0, 0, CSng(Val(Attr(oElement, "width", "100"))), CSng(Val(Attr(oElement, "height", "50"))))
                    If oElement.Attribute("name") IsNot Nothing Then oShape.Name = Attr(oElement, "name")
                Case "picture"
                    oDocument.Data.InlineShapeList.Add(New InlineShape With {.Width = CSng(Val(Attr(oElement, "width", "100"))), .Height = CSng(Val(Attr(oElement, "height", "100")))})
                Case "property"
                    oDocument.Data.Properties(CType([Enum].Parse(GetType(WdBuiltInProperty), "wdProperty" & Attr(oElement, "name"), True), WdBuiltInProperty)) = oElement.Value
                Case "protect"
                    oDocument.Data.Protection = CType(CInt(Attr(oElement, "type")), WdProtectionType)
                    oDocument.Data.ProtectionPassword = Attr(oElement, "password")
                Case "formfield"
                    oDocument.FormFields.Add(oDocument.Content, CInt(Attr(oElement, "type", "71")))
                Case "contentcontrol"
                    oDocument.ContentControls.Add(CType(CInt(Attr(oElement, "type", "0")), WdContentControlType))
                Case "section"
                    Dim oSection As Section = If(oElement.Attribute("new") Is Nothing, oDocument.Data.Sections.Last(), oDocument.Sections.Add())
                    For Each oPart As XElement In oElement.Elements()
                        Dim oParts As HeadersFooters = If(oPart.Name.LocalName = "header", oSection.Headers, oSection.Footers)
                        Dim oHeaderFooter As HeaderFooter = oParts(CType(CInt(Attr(oPart, "index", "1")), WdHeaderFooterIndex))
                        oHeaderFooter.Range.Text = oPart.Value & vbCr
                        oHeaderFooter.LinkToPrevious = Attr(oPart, "link", "true") = "true"
                    Next
                Case "buildingblock"
                    oDocument.Data.BuildingBlocks.Add(New BuildingBlock With {.Name = Attr(oElement, "name"), .CategoryName = Attr(oElement, "category", "General"), .Value = oElement.Value, .InsertOptions = CType(CInt(Attr(oElement, "insert", "0")), WdBuildingBlockInsertOptions)})
                Case "toc"
                    oDocument.TablesOfContents.Add(oDocument.Content)
                Case "signature"
                    Dim oSignature As New Microsoft.Office.Core.Signature
                    oSignature.Details.SignatureText = oElement.Value
                    oDocument.Signatures.Add(oSignature)
                Case "merge"
                    oDocument.Data.MergeType = CType(CInt(Attr(oElement, "type", "0")), WdMailMergeMainDocType)
            End Select
        Next
        If root.Attribute("view") IsNot Nothing Then oDocument.ActiveWindow.View.Type = CType(CInt(Attr(root, "view")), WdViewType)
        If root.Attribute("boundaries") IsNot Nothing Then oDocument.ActiveWindow.View.DisplayPageBoundaries = Attr(root, "boundaries") = "true"
        If root.Attribute("theme") IsNot Nothing Then _Document.SetTheme(oDocument.DocumentTheme, Attr(root, "theme"))
        If root.Attribute("template") IsNot Nothing Then oDocument.Data.Type = WdDocumentType.wdTypeTemplate
        oDocument.Data.TrackRevisions = Attr(root, "track") = "true"
        Return oDocument
    End Function

End Class
