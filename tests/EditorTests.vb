Imports System.Drawing
Imports Xunit

' Drawing, the property panel and tabs, the property bag, copy, anchors.
Public Class EditorTests

    ''' <summary>
    ''' The bitmap is cleared to yellow before drawing, so any pixel the canvas leaves untouched
    ''' reads as exactly yellow. The transparency tests rely on this. The caller owns the returned
    ''' bitmap.
    ''' </summary>
    Private Shared Function Drawn(host As Host, Optional w As Integer = 100, Optional h As Integer = 100) As Bitmap
        Dim bmp As New Bitmap(w, h)
        Using graf As Graphics = Graphics.FromImage(bmp)
            graf.Clear(Color.Yellow)
            host.Canvas.Draw(graf, 0, 0, w, h)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' This sums the absolute red, green and blue differences and ignores alpha. A total under 40
    ''' passes, which absorbs rounding from blending and gradient steps.
    ''' </summary>
    Private Shared Sub Near(expected As Color, actual As Color)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) + Math.Abs(CInt(expected.G) - actual.G) + Math.Abs(CInt(expected.B) - actual.B) < 40, expected.ToString() & " <> " & actual.ToString())
    End Sub

    <Fact>
    Public Sub SolidFillTakesItsAlphaFromThePalette()
        Dim host As New Host()
        host.Canvas.m_BackgroundColor1 = "ARGB:800000FF"
        Dim bmp As Bitmap = Drawn(host)
        ' Alpha 0x80 is 128, so blue is laid over yellow at 128/255, about 0.502. That gives red
        ' 255*0.498 = 127, green 127 and blue 255*0.502 = 128.
        Near(Color.FromArgb(127, 127, 128), bmp.GetPixel(50, 50))
        Using thumb As New Bitmap(20, 20), graf As Graphics = Graphics.FromImage(thumb)
            host.Canvas.DrawThumbnail(graf, 20, 20)
            ' The thumbnail bitmap starts fully transparent, so the pixel keeps alpha 128 with the
            ' unblended blue. Hence the exact comparison here, where Near is used above.
            Assert.Equal(Color.FromArgb(128, 0, 0, 255), thumb.GetPixel(10, 10))
        End Using
    End Sub

    <Fact>
    Public Sub GradientsRunFromColour1ToColour2()
        Dim host As New Host()
        host.Canvas.m_BackgroundColor1 = "ARGB:FFFF0000"
        host.Canvas.m_BackgroundColor2 = "ARGB:FF0000FF"
        ' Style: the pixel nearest colour 1, then the one nearest colour 2.
        Dim ends As New Dictionary(Of Integer, Point()) From {
            {1, {New Point(0, 50), New Point(99, 50)}}, {2, {New Point(50, 0), New Point(50, 99)}},
            {3, {New Point(0, 0), New Point(99, 99)}}, {4, {New Point(0, 99), New Point(99, 0)}},
            {5, {New Point(50, 50), New Point(0, 0)}}}
        ' Each key is a gradient style. The first point must come out near red (colour 1) and the
        ' second near blue (colour 2). Style 5 runs from the centre to a corner.
        For Each style In ends
            host.Canvas.m_GradientStyle = style.Key
            Dim bmp As Bitmap = Drawn(host)
            Near(Color.Red, bmp.GetPixel(style.Value(0).X, style.Value(0).Y))
            Near(Color.Blue, bmp.GetPixel(style.Value(1).X, style.Value(1).Y))
        Next
    End Sub

    <Fact>
    Public Sub TransparentBlockGetsOnlyTheDashedOutline()
        Dim host As New Host()
        host.Canvas.m_BackgroundColor1 = "ARGB:00FF0000"
        Dim bmp As Bitmap = Drawn(host)
        ' For a fully transparent colour only the outline is drawn: black at the corner and white
        ' two pixels in, so the line is dashed. The inside stays the yellow from Drawn.
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(2, 2).ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), bmp.GetPixel(50, 50).ToArgb())
        host.Canvas.m_GradientStyle = 1
        host.Canvas.m_BackgroundColor2 = "ARGB:000000FF"
        ' A gradient whose two colours are both transparent still paints nothing inside.
        Assert.Equal(Color.Yellow.ToArgb(), Drawn(host).GetPixel(50, 50).ToArgb())
        host.Canvas.m_BackgroundColor2 = "ARGB:FF0000FF"
        ' Once colour 2 is opaque, the right edge of the horizontal gradient shows it.
        Near(Color.Blue, Drawn(host).GetPixel(98, 50))
    End Sub

    <Fact>
    Public Sub BackgroundImageCoversTheBlockCentreCropped()
        Dim host As New Host()
        host.Wrapper.w = 400
        host.Wrapper.h = 400
        ' The image is 1000 by 500 in a 400 by 400 block. Covering scales it by max(400/1000,
        ' 400/500) = 0.8 to 800 by 400, then crops 200 px from each side. The test expects lime at
        ' the left edge, centre and right edge, so no strip is left unfilled.
        host.Canvas.m_BodyBGFilename = host.Image("bg.png", 1000, 500)
        Dim bmp As Bitmap = Drawn(host, 400, 400)
        For Each x In {2, 200, 397}
            Near(Color.Lime, bmp.GetPixel(x, 200))
        Next
    End Sub

    ''' <summary>
    ''' A test double for a host tab page. The canvas reaches it only through an Object parameter,
    ''' and the test reads back the visibility, the wrapper and the flags it set.
    ''' </summary>
    Public Class Tab
        Public Visible As Boolean
        Public Wrapper As Object
        Public Flags As Boolean()
        Public Sub InitTP(wrapper As Object, ParamArray flags As Boolean())
            Me.Wrapper = wrapper
            Me.Flags = flags
        End Sub
    End Class

    <Fact>
    Public Sub PropertyPanelEditsTheCanvasAndOnlyThePositionTabShows()
        Dim host As New Host()
        Dim properties As CanvasPropertyClass = host.Canvas.GetPropertyClass()
        properties.BackgroundColor1 = "ARGB:FF0000FF"
        properties.GradientStyle = 2
        ' Gradient style 2 exports as "to bottom", and the opaque blue colour 1 becomes rgba with
        ' alpha 1.000.
        Assert.Contains("linear-gradient(to bottom, rgba(0, 0, 255, 1.000) 0%", host.Canvas.GetBackgroundColor())
        properties.DivBgImg = host.Image("bg.png", 10, 10)
        ' The image path set through the panel appears relative to the export, as images/bg.png,
        ' inside an AlphaImageLoader filter.
        Assert.Contains("AlphaImageLoader(src=images/bg.png);", host.Canvas.GetBackgroundColor())

        Dim position As New Tab()
        host.Canvas.SetTabPosition(position)
        Assert.True(position.Visible)
        Assert.Same(host.Wrapper, position.Wrapper)
        ' SetTabPosition shows the tab and passes the wrapper with nine flags, all of them true.
        Assert.Equal(Enumerable.Repeat(True, 9), position.Flags)
        ' Each of the other three tab setters must hide a tab that starts out visible.
        For Each hide As Action(Of Object) In New Action(Of Object)() {AddressOf host.Canvas.SetTabOptions, AddressOf host.Canvas.SetTabActions, AddressOf host.Canvas.SetTabRollOver}
            Dim other As New Tab With {.Visible = True}
            hide(other)
            Assert.False(other.Visible)
        Next
    End Sub

    <Fact>
    Public Sub PropertyBagSetsValuesAndNullKeepsThem()
        Dim host As New Host()
        ' The string "NULL" means "leave as is", so BackgroundColor2 keeps its default of opaque
        ' white. The relative DivBgImg is resolved against the project folder.
        host.Canvas.ApplyPropertyBag("{""BackgroundColor1"":""ARGB:FF010203"",""BackgroundColor2"":""NULL"",""DivBgImg"":""IMAGES/bg.png""}")
        Assert.Equal("ARGB:FF010203", host.Canvas.m_BackgroundColor1)
        Assert.Equal("ARGB:FFFFFFFF", host.Canvas.m_BackgroundColor2)
        ' The expected path is written with slashes and then turned into backslashes, so this
        ' check assumes Windows separators.
        Assert.Equal((host.Kernel.ProjectPath & "/IMAGES/bg.png").Replace("/", "\"), host.Canvas.m_BodyBGFilename)
        host.Canvas.ApplyPropertyBag("{""BackgroundColor1"":""NULL"",""DivBgImg"":""NULL""}")
        Assert.Equal("ARGB:FF010203", host.Canvas.m_BackgroundColor1)
        ' "NULL" for DivBgImg keeps the file set by the first bag, just as it kept colour 1.
        Assert.EndsWith("\bg.png", host.Canvas.m_BodyBGFilename)
    End Sub

    <Fact>
    Public Sub CopyFromTakesColoursStyleImageAndKeepRatio()
        Dim source As New Host()
        source.Canvas.m_BackgroundColor1 = "ARGB:FF010203"
        source.Canvas.m_BackgroundColor2 = "ARGB:FF040506"
        source.Canvas.m_GradientStyle = 3
        source.Canvas.m_BodyBGFilename = "bg.png"
        ' The expected value list below is all strings, so the gradient style and this keep-ratio
        ' value are turned into text there. This constant is expected to read "1".
        source.Canvas.m_BodyBGBitmapKeepRatio = OBJCanvas.BgBitmapKeepRatio
        Dim copy As New Host()
        copy.Canvas.CopyFrom(source.Canvas)
        Assert.Equal({"ARGB:FF010203", "ARGB:FF040506", "3", "bg.png", "1"},
                     {copy.Canvas.m_BackgroundColor1, copy.Canvas.m_BackgroundColor2, CStr(copy.Canvas.m_GradientStyle), copy.Canvas.m_BodyBGFilename, CStr(copy.Canvas.m_BodyBGBitmapKeepRatio)})
    End Sub

    <Fact>
    Public Sub AnchorFlagsAreTheBases()
        Dim flags(5) As Boolean
        ' VB needs Call to begin a statement with a New expression. The six ByRef array elements
        ' receive the flags.
        Call New Host().Canvas.GetAnchorFlags(flags(0), flags(1), flags(2), flags(3), flags(4), flags(5))
        Assert.All(flags, Sub(flag) Assert.True(flag))
    End Sub

End Class
