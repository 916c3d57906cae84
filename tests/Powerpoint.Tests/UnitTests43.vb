' One test per unit of the 43xx series (shapes, WordArt, pictures): the learner's work through the stand-in,
' then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

''' <summary>
''' Most shape tests act on slide 1 by shape index; the picture tests act on slide 4.
''' </summary>
Public Class UnitTests43

    ''' <summary>A shape of slide 1, where the shape exercises take place.</summary>
    Private Shared Function Shape1(ByVal index As Integer) As Shape
        ' Shape indexes follow z-order from back to front, so after a ZOrder, Duplicate or Delete
        ' call the same index can point to a different shape.
        Return Deck.Slides(1).Shapes(index)
    End Function

    <Fact>
    Public Sub AU2x4301_SelectsOnlyTheTriangle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4301")))
        Assert.Equal(100, Score(RunUnit("AU2x4301", Sub() Shape1(2).Select())))
    End Sub

    <Fact>
    Public Sub AU2x4302_SizesAndPlacesTheTriangle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4302")))
        Assert.Equal(100, Score(RunUnit("AU2x4302", Sub()
                                                         ' Sizes and positions are in points; Left and Top
                                                         ' are measured from the slide's top-left corner.
                                                         Shape1(2).Width = 200 : Shape1(2).Height = 150
                                                         Shape1(2).Left = 120 : Shape1(2).Top = 160
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4303_TurnsOffSnapToGrid()
        Assert.NotEqual(100, Score(RunUnit("AU2x4303")))
        ' SnapToGrid is a presentation property, so turning it off is stored in the deck, not in
        ' the window.
        Assert.Equal(100, Score(RunUnit("AU2x4303", Sub() Deck.SnapToGrid = MsoTriState.msoFalse)))
    End Sub

    <Fact>
    Public Sub AU2x4304_DrawsOneRectangle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4304")))
        ' AddShape takes left, top, width and height in points, giving a 150 by 80 rectangle whose
        ' top-left corner is at 200, 200.
        Assert.Equal(100, Score(RunUnit("AU2x4304", Sub() Deck.Slides(1).Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 200, 200, 150, 80))))
    End Sub

    <Fact>
    Public Sub AU2x4305_FillsSizesAndCopiesTheRectangle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4305")))
        Assert.Equal(100, Score(RunUnit("AU2x4305", Sub()
                                                         ' Solid is applied before the colour so that the
                                                         ' fill is plain. RGB 255 puts 255 in the red byte
                                                         ' and nothing in the others, which is pure red.
                                                         Shape1(3).Fill.Solid()
                                                         Shape1(3).Fill.ForeColor.RGB = 255
                                                         Shape1(3).Height = 100 : Shape1(3).Width = 200
                                                         ' Duplicate adds the copy as a new shape on top, so
                                                         ' it takes the next index: 4 when three shapes were
                                                         ' there before.
                                                         Shape1(3).Duplicate()
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4306_MakesTheRectangleASquare()
        Assert.NotEqual(100, Score(RunUnit("AU2x4306")))
        Assert.Equal(100, Score(RunUnit("AU2x4306", Sub()
                                                         ' Setting both width and height to 80 points makes
                                                         ' the rectangle a square.
                                                         Shape1(4).Width = 80 : Shape1(4).Height = 80
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4307_ReshapesTheTriangle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4307")))
        Assert.Equal(100, Score(RunUnit("AU2x4307", Sub()
                                                         Shape1(2).Width = 200 : Shape1(2).Height = 150
                                                         Shape1(2).Left = 120 : Shape1(2).Top = 160
                                                         ' The size and position repeat those of 4302, and
                                                         ' Adjustments(1) then sets the shape's first
                                                         ' adjustment value to 0.25.
                                                         Shape1(2).Adjustments(1) = 0.25
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4308_FillsTheSquareWithTheDaybreakGradient()
        Assert.NotEqual(100, Score(RunUnit("AU2x4308")))
        ' PresetGradient takes a style, a variant number and the preset; variant 1 of the
        ' horizontal style is chosen here.
        Assert.Equal(100, Score(RunUnit("AU2x4308", Sub() Shape1(4).Fill.PresetGradient(MsoGradientStyle.msoGradientHorizontal, 1, MsoPresetGradientType.msoGradientDaybreak))))
    End Sub

    <Fact>
    Public Sub AU2x4309_GivesTheRectangleADashedThickOutline()
        Assert.NotEqual(100, Score(RunUnit("AU2x4309")))
        Assert.Equal(100, Score(RunUnit("AU2x4309", Sub()
                                                         ' Weight is given in points, here 3, and the system
                                                         ' dash style draws the outline as dashes.
                                                         Shape1(3).Line.Weight = 3
                                                         Shape1(3).Line.DashStyle = MsoLineDashStyle.msoLineSysDash
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4310_GivesTheRectangleA3DCameraAndLight()
        Assert.NotEqual(100, Score(RunUnit("AU2x4310")))
        Assert.Equal(100, Score(RunUnit("AU2x4310", Sub()
                                                         ' The camera preset and the light rig are separate
                                                         ' 3-D settings, so both are set.
                                                         Shape1(3).ThreeD.SetPresetCamera(MsoPresetCamera.msoCameraPerspectiveFront)
                                                         Shape1(3).ThreeD.PresetLighting = MsoLightRigType.msoLightRigSoft
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4311_InsertsAWordArtWithItsEffect()
        Assert.NotEqual(100, Score(RunUnit("AU2x4311")))
        Assert.Equal(100, Score(RunUnit("AU2x4311", Sub()
                                                         Dim oWordArt As Shape = Deck.Slides(1).Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 150, 300, 400, 80)
                                                         ' The new rectangle gets no preset style, then its
                                                         ' text, and only then the preset text effect for
                                                         ' that text.
                                                         oWordArt.ShapeStyle = MsoShapeStyleIndex.msoShapeStyleNotAPreset
                                                         oWordArt.TextFrame.TextRange.Text = "Special offer"
                                                         oWordArt.TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect27
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4312_AppliesATextEffectToTheTitle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4312")))
        Assert.Equal(100, Score(RunUnit("AU2x4312", Sub() Shape1(1).TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect24)))
    End Sub

    <Fact>
    Public Sub AU2x4313_GivesTheTitleAnOuterShadow()
        Assert.NotEqual(100, Score(RunUnit("AU2x4313")))
        Assert.Equal(100, Score(RunUnit("AU2x4313", Sub()
                                                         ' The shadow is set on the TextRange2 font, so the
                                                         ' letters cast it rather than the title's box.
                                                         ' Visible is turned on before the style and offsets
                                                         ' are set.
                                                         With Shape1(1).TextFrame2.TextRange.Font.Shadow
                                                             .Visible = MsoTriState.msoTrue
                                                             .Style = MsoShadowStyle.msoShadowStyleOuterShadow
                                                             .OffsetX = 4
                                                             ' OffsetX 4 and OffsetY 3 place the shadow 4 points
                                                             ' to the right of the text and 3 points below it.
                                                             .OffsetY = 3
                                                         End With
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4314_LightensTheSquareFill()
        Assert.NotEqual(100, Score(RunUnit("AU2x4314")))
        ' TintAndShade runs from -1 (darker) to 1 (lighter), so 0.01 lightens the fill colour only
        ' slightly.
        Assert.Equal(100, Score(RunUnit("AU2x4314", Sub() Shape1(4).Fill.ForeColor.TintAndShade = 0.01)))
    End Sub

    <Fact>
    Public Sub AU2x4315_RotatesTheWordArt()
        Assert.NotEqual(100, Score(RunUnit("AU2x4315")))
        ' Rotation is given in degrees, here 15, applied to the fifth shape of slide 1.
        Assert.Equal(100, Score(RunUnit("AU2x4315", Sub() Shape1(5).Rotation = 15)))
    End Sub

    <Fact>
    Public Sub AU2x4317_MovesTheTitleInFrontOfTheTriangle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4317")))
        Assert.Equal(100, Score(RunUnit("AU2x4317", Sub()
                                                         Shape1(1).Left = 50 : Shape1(1).Top = 400
                                                         ' The move comes first because BringToFront makes
                                                         ' the title the last shape, after which Shape1(1) no
                                                         ' longer refers to it.
                                                         Shape1(1).ZOrder(MsoZOrderCmd.msoBringToFront)
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4316_AlignsTheThreeSquares()
        Assert.NotEqual(100, Score(RunUnit("AU2x4316")))
        Assert.Equal(100, Score(RunUnit("AU2x4316", Sub()
                                                         ' Shapes 2 and 4 take shape 3's Top, so all three
                                                         ' share one top edge.
                                                         Shape1(2).Top = Shape1(3).Top
                                                         Shape1(4).Top = Shape1(3).Top
                                                     End Sub)))
        ' Aligned, but a square widened into a rectangle.
        Assert.Equal(0, Score(RunUnit("AU2x4316", Sub()
                                                       Shape1(2).Top = Shape1(3).Top
                                                       Shape1(4).Top = Shape1(3).Top
                                                       ' The tops still match in this run, so the 0 comes
                                                       ' from the width change alone.
                                                       Shape1(3).Width = 150
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4318_GroupsTheSixCubes()
        Assert.NotEqual(100, Score(RunUnit("AU2x4318")))
        ' Range takes a Variant array of indexes, hence the New Object() array; Group then joins
        ' shapes 1 to 6 into a single group shape.
        Assert.Equal(100, Score(RunUnit("AU2x4318", Sub() Deck.Slides(1).Shapes.Range(New Object() {1, 2, 3, 4, 5, 6}).Group())))
    End Sub

    <Fact>
    Public Sub AU2x4319_InsertsThePictureOnTheFourthSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4319")))
        ' The two flags embed the picture instead of linking it and save it with the deck. The
        ' picture is placed at 100, 100 with a size of 320 by 240 points.
        Assert.Equal(100, Score(RunUnit("AU2x4319", Sub() Deck.Slides(4).Shapes.AddPicture(Path.Combine(ExerciseFolder, "Picture.png"), MsoTriState.msoFalse, MsoTriState.msoTrue, 100, 100, 320, 240))))
    End Sub

    <Fact>
    Public Sub AU2x4320_SetsATransparentColourOnThePicture()
        Assert.NotEqual(100, Score(RunUnit("AU2x4320")))
        ' &HFFFFFF sets red, green and blue each to 255, so the white parts of the picture become
        ' transparent.
        Assert.Equal(100, Score(RunUnit("AU2x4320", Sub() Deck.Slides(4).Shapes(2).PictureFormat.TransparencyColor = &HFFFFFF)))
    End Sub

    <Fact>
    Public Sub AU2x4321_CropsThePicture()
        Assert.NotEqual(100, Score(RunUnit("AU2x4321")))
        ' CropTop 20 trims 20 points from the top of the picture.
        Assert.Equal(100, Score(RunUnit("AU2x4321", Sub() Deck.Slides(4).Shapes(2).PictureFormat.CropTop = 20)))
    End Sub

End Class
