Imports System.Drawing
Imports System.IO
Imports Xunit

' CSS, the background image and its resized copies, HTML layout, mobile script, and
' the delegates that replace an export.
Public Class ExportTests

    ''' <summary>
    ''' WriteString writes each string as its own line, so splitting on CRLF or LF and dropping
    ''' empty entries yields one item per write.
    ''' </summary>
    Private Shared Function Lines(text As String) As String()
        Return text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub CSSTakesPaddingOffTheSizeAndAddsTheColour()
        Dim host As New Host()
        host.Canvas.m_BackgroundColor1 = "ARGB:80FF0000"
        host.Wrapper.padding_left = 20
        host.Wrapper.padding_right = 20
        host.Wrapper.padding_top = 10
        host.Wrapper.padding_bottom = 10
        Dim css As String = host.ExportCSS()
        Assert.Equal(1, Lines(css).Length)
        ' Padding is taken off the 500 by 300 size, giving 500-20-20 = 460 and 300-10-10 = 280,
        ' and is then written as padding. Alpha 0x80 gives 128/255, written as 0.502.
        Assert.StartsWith("#c1{position:absolute;left:0px;top:0px;width:460px;height:280px;padding-left:20px;padding-top:10px;padding-right:20px;padding-bottom:10px;background-color: rgba(255, 0, 0, 0.502);", css)
        host.Wrapper.autoheight = True
        ' With autoheight on, the test only needs some declaration ending in height:300px;, the
        ' full height with no padding taken off.
        Assert.Contains("height:300px;", host.ExportCSS())
        ' Passing a non-empty frame rule makes this export write nothing at all.
        Assert.Equal("", host.ExportCSS(frame:="#frame{}"))
    End Sub

    <Fact>
    Public Sub GradientStylesExportLinearGradients()
        Dim host As New Host()
        host.Canvas.m_BackgroundColor2 = "ARGB:FF000000"
        ' The array is indexed by style - 1, so style 1 maps to "to right" and style 4 to "to top
        ' right". Colour 1 is still the default opaque white.
        Dim directions = {"to right", "to bottom", "to bottom right", "to top right"}
        For style As Integer = 1 To 4
            host.Canvas.m_GradientStyle = style
            Dim css As String = host.ExportCSS()
            Assert.Contains("linear-gradient(" & directions(style - 1) & ", rgba(255, 255, 255, 1.000) 0%, rgba(0, 0, 0, 1.000) 100%)", css)
            ' A gradient replaces the plain colour; the two are never written together.
            Assert.DoesNotContain("background-color", css)
        Next
    End Sub

    <Fact>
    Public Sub ChildrenGetTheBackgroundOnAnAlphaLayer()
        Dim host As New Host()
        ' With children, the CSS has three lines: the block rule without a background, an absolute
        ' Alpha layer that carries the background, and a relative NoAlpha layer.
        host.Wrapper.ChildCount = 2
        Dim css As String() = Lines(host.ExportCSS())
        Assert.Equal(3, css.Length)
        Assert.DoesNotContain("background", css(0))
        Assert.StartsWith("#c1Alpha {position:absolute;", css(1))
        Assert.Contains("background-color: rgba(255, 255, 255, 1.000)", css(1))
        Assert.Equal("#c1NoAlpha {position:relative;}", css(2))
    End Sub

    <Fact>
    Public Sub FullWidthStretchesTheBlockWithExtensibleAndPlaceholderRules()
        Dim host As New Host()
        host.Wrapper.IsFullWidth = True
        ' Full width gives two lines. The first is a relative _extensible wrapper at the block's
        ' 500 by 300. The second is the block, absolute at 100% width with min-width kept at
        ' 500px.
        Dim css As String() = Lines(host.ExportCSS())
        Assert.Equal(2, css.Length)
        Assert.StartsWith("#c1_extensible {position:relative;left:0px;height:300px;top:0px;width:500px;", css(0))
        Assert.Contains("position:absolute;", css(1))
        Assert.Contains("width:100%;", css(1))
        Assert.Contains("min-width:500px;", css(1))

        ' A floating, full-width block adds a _placeholder rule and a _placeholder_extensible
        ' rule, four lines in all. The placeholder sits at YRelativeToPage, here 120px.
        host.Wrapper.floating = 1
        host.Wrapper.YRelativeToPage = 120
        css = Lines(host.ExportCSS())
        Assert.Equal(4, css.Length)
        Assert.StartsWith("#c1_placeholder{", css(0))
        Assert.Contains("top:120px;", css(0))
        Assert.StartsWith("#c1_placeholder_extensible {", css(2))
    End Sub

    <Fact>
    Public Sub MobileCSSAddsAContainerWithoutThePadding()
        Dim host As New Host(mobile:=True)
        host.Wrapper.padding_top = 20
        host.Wrapper.padding_bottom = 20
        Dim css As String = host.ExportCSS()
        ' On mobile, the container takes the padding off the height only: 300-20-20 = 260. The
        ' width stays 500, and min-height is reset to 0.
        Assert.Contains("#c1_container{display: inline-block; height: 260px; width: 500px;", css)
        Assert.Contains("min-height:0px;", css)
    End Sub

    <Fact>
    Public Sub BackgroundImageIsCopiedToTheExportAndNamedInTheCSS()
        Dim host As New Host()
        ' The image lies in the project. After GetImageFilenameForHTML, the test expects the name
        ' relative to the export folder and a copy in the export's images folder.
        host.Canvas.m_BodyBGFilename = host.Image("IMAGES/bg.png", 600, 400)
        Assert.Equal(Path.Combine("images", "bg.png"), host.Canvas.GetImageFilenameForHTML())
        Assert.True(File.Exists(Path.Combine(host.Kernel.WebPath, "images", "bg.png")))
        Dim css As String = host.ExportCSS()
        Assert.Contains("#c1{ background-color: rgba(255, 255, 255, 1.000); ", css)
        ' The CSS url uses forward slashes, while the name returned above uses Path.Combine
        ' separators. The image is centred and covers the block.
        Assert.Contains("; background-image: url(""images/bg.png""); background-position: center center; background-size: cover}", css)

        ' A file already inside the export folder yields the same relative name.
        host.Canvas.m_BodyBGFilename = Path.Combine(host.Kernel.WebPath, "images", "bg.png")
        Assert.Equal(Path.Combine("images", "bg.png"), host.Canvas.GetImageFilenameForHTML())
        host.Wrapper.ChildCount = 1
        css = host.ExportCSS()
        ' With a child, the Alpha layer fills the block at 100% and carries the background image.
        Assert.Contains("#c1Alpha {position:absolute;left:0px;top:0px;width:100%;height:100%;}", css)
        Assert.Contains("background-image: url(""images/bg.png"")", css)
    End Sub

    <Fact>
    Public Sub LargeImagesGetAResizedCopyButGifAndBmpDoNot()
        Dim host As New Host()
        host.Canvas.m_BodyBGFilename = host.Image("IMAGES/bg.jpg", 2000, 1000)
        ' A 2000 by 1000 jpg gets a copy scaled to 960 wide. Keeping the 2:1 ratio gives 480 high.
        ' The copy is named with the _LMResized_2 suffix.
        Assert.Contains("url(""images/bg_LMResized_2.jpg"")", host.ExportCSS())
        Using copy As New Bitmap(Path.Combine(host.Kernel.WebPath, "images", "bg_LMResized_2.jpg"))
            Assert.Equal(New Size(960, 480), copy.Size)
        End Using
        host.Canvas.m_BodyBGFilename = host.Image("IMAGES/up.JPG", 2000, 1000)
        ' The extension's case is kept in the resized name, so .JPG stays .JPG.
        Assert.Contains("url(""images/up_LMResized_2.JPG"")", host.ExportCSS())
        Assert.True(File.Exists(Path.Combine(host.Kernel.WebPath, "images", "up_LMResized_2.JPG")))

        host.Canvas.m_BodyBGFilename = host.Image("IMAGES/anim.gif", 2000, 1000)
        ' A gif is named as it is and never resized; no anim_LMResized_ file may appear.
        Assert.Contains("url(""images/anim.gif"")", host.ExportCSS())
        Assert.Empty(Directory.GetFiles(Path.Combine(host.Kernel.WebPath, "images"), "anim_LMResized_*"))

        host.Canvas.m_BodyBGFilename = host.Image("IMAGES/bg.bmp", 2000, 1000)
        Dim css As String = host.ExportCSS()
        ' A bmp gets no url at all, and only the background colour is exported.
        Assert.DoesNotContain("url(", css)
        Assert.Contains("background-color: rgba(255, 255, 255, 1.000)", css)
    End Sub

    ''' <summary>
    ''' This runs Pre and then Next with tab 0 and returns everything they wrote through
    ''' Host.Written.
    ''' </summary>
    Private Shared Function Layout(host As Host) As String
        Return Host.Written(Sub(fio)
                                host.Canvas.ExportHTMLLayoutObjectPre(fio, "", "", "", "c1", 0)
                                host.Canvas.ExportHTMLLayoutObjectNext(fio, "", 0)
                            End Sub)
    End Function

    <Fact>
    Public Sub HTMLLayoutOpensTheDivsTheCSSNamesAndClosesThem()
        Dim host As New Host()
        ' A plain block opens and closes exactly one div.
        Assert.Equal({"<div class='object-is-container' id='c1'>", "</div>"}, Lines(Layout(host)))
        host.Wrapper.ChildCount = 1
        host.Wrapper.IsFullWidth = True
        host.Wrapper.floating = 1
        Dim html As String = Layout(host)
        ' With a child, full width and floating, six nested divs appear. Counting the pieces of
        ' the split minus one counts the opening and closing tags, which must match.
        For Each id In {"c1_placeholder", "c1_placeholder_extensible", "c1", "c1Alpha", "c1NoAlpha", "c1_extensible"}
            Assert.Contains("id='" & id & "'", html)
        Next
        Assert.Equal(6, html.Split({"<div"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(6, html.Split({"</div>"}, StringSplitOptions.None).Length - 1)

        Dim mobile As New Host(mobile:=True)
        mobile.Wrapper.IsFullWidth = True
        ' On mobile, full width adds no wrapper divs, only a second class on the block's div.
        Assert.Equal({"<div class='object-is-container action-on-element-container' id='c1'>", "</div>"}, Lines(Layout(mobile)))
    End Sub

    <Fact>
    Public Sub MobileScriptWrapsTheBlockInItsContainer()
        Dim host As New Host(mobile:=True)
        host.Wrapper.DockInParent = True
        host.Wrapper.autoheight = True
        Dim script As String = Host.Written(Sub(fio) host.Canvas.ExportToDHTML(fio, "c1", "var base;"))
        ' The base parameter comes first. Then the block is wrapped in an anchor container whose
        ' height is set to the block's height.
        Assert.Equal({"var base;", "$(""#c1"").wrap($('<a id=""c1_container"" class=""element-container LMCanvas""></a>')); $(""#c1_container"").height($(""#c1"").height());"}, Lines(script))
        Dim desktop As New Host()
        ' The desktop export writes nothing, not even the base parameter.
        Assert.Equal("", Host.Written(Sub(fio) desktop.Canvas.ExportToDHTML(fio, "c1", "var base;")))
    End Sub

    <Fact>
    Public Sub DelegatesReplaceTheExportsAndCanRunTheBaseCSSExport()
        Dim host As New Host()
        host.Canvas.FctOverwriteExportCSSObject = Function(obj, fio, ByRef strCSSObj, ByRef strCSSFrame, userid, zindex, visible, x, y, w, h) obj.BaseExportCSSObject(fio, strCSSObj & "/*base*/", strCSSFrame, userid, zindex, visible, x, y, w, h)
        Dim result As Boolean
        Dim css As String = Host.Written(Sub(fio) result = host.Canvas.ExportCSSObject(fio, "#c1{width:500px;}", "", "c1", 1, True, 0, 0, 500, 300))
        Assert.True(result)
        Assert.Equal("#c1{width:500px;}/*base*/", css.Trim())

        host.Canvas.FctOverwriteExportHTMLLayoutObjectPre = Function(obj, fio, strFrameStart, strFrameEnd, alt, userid, ByRef tab)
                                                                fio.WriteString("<p id='" & userid & "'>")
                                                                Return False
                                                            End Function
        ' The delegate's output replaces the div, and its False return becomes the method's
        ' result.
        Dim html As String = Host.Written(Sub(fio) result = host.Canvas.ExportHTMLLayoutObjectPre(fio, "", "", "", "c1", 0))
        Assert.False(result)
        Assert.Equal("<p id='c1'>", html.Trim())
    End Sub

End Class
