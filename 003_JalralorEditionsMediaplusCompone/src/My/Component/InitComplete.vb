' Thin shared entry points over one Tag helper and over ApplicationManager's PowerPoint window:
' they tag slides and shapes and move the active window to a given slide.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Namespace My.Component

    Friend NotInheritable Class InitComplete
        Private Shared oTag As New Tag

#Region "Methods"
        ''' <summary>
        ''' The result of TagPresentationSlides is passed straight back.
        ''' </summary>
        Friend Shared Function CommonTasks(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Integer
            Return oTag.TagPresentationSlides(oPresentation)
        End Function

        Friend Shared Sub TagShapes(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                    ByVal iNumSlide As Integer, _
                                    ByVal bGroup As Boolean)
            oTag.TagShape(oPresentation, iNumSlide, bGroup)
        End Sub

        ''' <summary>
        ''' The view type is set before GotoSlide so the jump happens in that view, and zoom-to-fit
        ''' applies only when bZoom is True; ApplicationManager's Application must already exist.
        ''' </summary>
        Friend Shared Sub ActiveSlide(ByVal iView As Microsoft.Office.Interop.PowerPoint.PpViewType, ByVal iNumActiveSlide As Integer, Optional bZoom As Boolean = False)

            With ApplicationManager.Application.ActiveWindow
                .ViewType = iView
                .View.GotoSlide(iNumActiveSlide)

                If bZoom Then
                    .View.ZoomToFit = Microsoft.Office.Core.MsoTriState.msoCTrue
                End If
            End With
        End Sub
#End Region

    End Class
End Namespace
