' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): a presentation saved
' as a web page. ppSaveAsHTML writes the page (name.htm, its <title> on a line of its own) and a folder
' name_files with one page per published slide (slide0001.htm...); ppSaveAsWebArchive writes one MIME file
' (quoted-printable, so "=" shows as "=3D") whose file list names those slide pages. PublishObjects(1)
' publishes a slide range. The page title is the Title property, else the first slide's title.
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Enum PpPublishSourceType
        ppPublishAll = 1
        ppPublishSlideRange = 2
    End Enum

    Public Class PublishObject
        Private ReadOnly pioPresentation As Presentation
        Public Property FileName As String = ""
        Public Property SourceType As PpPublishSourceType = PpPublishSourceType.ppPublishAll
        Public Property RangeStart As Integer = 1
        Public Property RangeEnd As Integer = 1
        Public Property HTMLVersion As Integer = 4

        Friend Sub New(ByVal presentation As Presentation)
            pioPresentation = presentation
        End Sub

        ''' <summary>Writes the web page: a web archive when FileName ends in .mht/.mhtml, else a page and its folder.</summary>
        Public Sub Publish()
            Dim sExt As String = IO.Path.GetExtension(FileName).ToLowerInvariant()
            Dim bAll As Boolean = SourceType = PpPublishSourceType.ppPublishAll
            WebPage.Write(pioPresentation, FileName, sExt = ".mht" OrElse sExt = ".mhtml", If(bAll, 1, RangeStart), If(bAll, pioPresentation.Slides.Count, RangeEnd))
        End Sub
    End Class

    Public Class PublishObjects
        Inherits PpCollection(Of PublishObject)

        Friend Sub New(ByVal presentation As Presentation)
            MyBase.New(New List(Of PublishObject) From {New PublishObject(presentation)})
        End Sub
    End Class

    Friend NotInheritable Class WebPage

        Private Sub New()
        End Sub

        Friend Shared Sub Write(ByVal presentation As Presentation, ByVal fileName As String, ByVal archive As Boolean, ByVal first As Integer, ByVal last As Integer)
            Dim sTitle As String = CStr(presentation.DocumentProperties("Title").Value)
            If String.IsNullOrEmpty(sTitle) Then sTitle = SlideTitle(presentation)
            If String.IsNullOrEmpty(sTitle) Then sTitle = IO.Path.GetFileNameWithoutExtension(fileName)
            Dim sPages As New List(Of String)
            For i As Integer = Math.Max(first, 1) To Math.Min(last, presentation.Slides.Count)
                sPages.Add(String.Format("slide{0:0000}.htm", i))
            Next
            Dim sFolder As String = IO.Path.GetFileNameWithoutExtension(fileName) & "_files"
            Dim sPage As String = String.Join(vbCrLf, {"<html>", "<head>", "<title>" & sTitle & "</title>", "</head>",
                                               "<frameset><frame src=""" & sFolder & "/" & If(sPages.Count > 0, sPages(0), "") & """></frameset>", "</html>"})
            If archive Then
                Dim sList As String = String.Join(vbCrLf, {"<xml xmlns:o=""urn:schemas-microsoft-com:office:office"">"}.Concat(sPages.Select(Function(p) " <o:File HRef=""" & p & """/>")).Concat({"</xml>"}))
                Dim oParts As New List(Of String) From {"MIME-Version: 1.0", "Content-Type: multipart/related; boundary=""----=_NextPart_01""", ""}
                For Each oPart In {Tuple.Create(IO.Path.GetFileName(fileName), "text/html", sPage), Tuple.Create(sFolder & "/filelist.xml", "text/xml", sList)}
                    oParts.AddRange({"------=_NextPart_01", "Content-Location: file:///" & oPart.Item1, "Content-Transfer-Encoding: quoted-printable", "Content-Type: " & oPart.Item2, "", oPart.Item3.Replace("=", "=3D"), ""})
                Next
                oParts.Add("------=_NextPart_01--")
                IO.File.WriteAllText(fileName, String.Join(vbCrLf, oParts))
            Else
                IO.File.WriteAllText(fileName, sPage)
                Dim sPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName)), sFolder)
                If IO.Directory.Exists(sPath) Then IO.Directory.Delete(sPath, True)
                IO.Directory.CreateDirectory(sPath)
                For Each sSlide As String In sPages
                    Dim iIndex As Integer = CInt(sSlide.Substring(5, 4))
                    IO.File.WriteAllText(IO.Path.Combine(sPath, sSlide), "<html><head><title>" & SlideTitle(presentation, iIndex) & "</title></head></html>")
                Next
            End If
        End Sub

        ''' <summary>The text of a slide's title placeholder ("" when it has none).</summary>
        Private Shared Function SlideTitle(ByVal presentation As Presentation, Optional ByVal index As Integer = 1) As String
            If presentation.Slides.Count < index Then Return ""
            For Each oShape As Shape In presentation.Slides(index).Shapes
                If oShape.Type = MsoShapeType.msoPlaceholder AndAlso oShape.PlaceholderFormat.Type = PpPlaceholderType.ppPlaceholderTitle Then Return oShape.TextFrame.TextRange.Text
            Next
            Return ""
        End Function

    End Class

End Namespace
