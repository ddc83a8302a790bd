Imports System.IO
Imports Xunit

' Set up a block, save it to the page file and load it back.
Public Class PageFileTests

    <Fact>
    Public Sub InitSetsUpTheBlockForTheHost()
        Assert.Equal("", New OBJCanvas().ObjectName)
        Dim host As New Host()
        Dim wrapper = host.Wrapper
        Assert.Equal(0, wrapper.floating)
        Assert.Equal(1, wrapper.display)
        Assert.False(wrapper.autoheight)
        Assert.Equal(480, wrapper.min_height)
        Assert.True(wrapper.IsCanBeParent And wrapper.IsDockInParentAllowed And wrapper.HasAutoHeight And host.Canvas.SupportsApparition)
        Dim properties = Assert.IsType(Of CanvasPropertyClass)(host.Canvas.GetPropertyClass())
        ' The colour is set through the property object, and the test expects the write to reach
        ' the canvas field itself.
        properties.BackgroundColor1 = "ARGB:FF000000"
        Assert.Equal("ARGB:FF000000", host.Canvas.m_BackgroundColor1)
        Assert.Equal("c1", host.Canvas.ObjectName)
        Assert.Equal("", host.Canvas.GetInfo())
        Assert.Equal("Canvas", host.Canvas.GetPresetName())
        Assert.Equal("Canvas {", host.Canvas.SetPageMarkerTag())
        Assert.Equal(0, host.Canvas.WantLink())
        ' Both values start at 9, so the assertion proves that GetDefaultWH overwrites each of
        ' them with 0.
        Dim w As Integer = 9, h As Integer = 9
        host.Canvas.GetDefaultWH(w, h)
        Assert.Equal({0, 0}, {w, h})
    End Sub

    <Fact>
    Public Sub SaveThenLoadKeepsColoursStyleAndImportedImage()
        Dim host As New Host()
        ' The image is drawn by a second Host, so it sits in a different temporary project, and
        ' PreSave is expected to copy it into this project's IMAGES folder.
        Dim outside As String = New Host().Image("bg.png", 8, 8)
        host.Canvas.m_BackgroundColor1 = "ARGB:FF3366CC"
        host.Canvas.m_BackgroundColor2 = "ARGB:80000000"
        host.Canvas.m_GradientStyle = 2
        host.Canvas.m_BodyBGFilename = outside
        host.Canvas.m_BodyBGBitmapKeepRatio = OBJCanvas.BgBitmapKeepRatio
        host.Canvas.PreSave()
        Dim imported As String = Path.Combine(host.Kernel.ProjectPath, "IMAGES", "bg.png")
        Assert.True(File.Exists(imported))
        ' The saved page names the image relative to the project, with a forward slash, instead of
        ' by the absolute path that was set.
        Dim page As String = Host.Written(Sub(fio) host.Canvas.Save(fio))
        Assert.Contains("""m_BodyBGFilename"":""IMAGES/bg.png""", page)

        Dim loaded As New Host()
        loaded.Kernel.ProjectPath = host.Kernel.ProjectPath
        Assert.True(loaded.Load(page))
        Assert.Equal("ARGB:FF3366CC", loaded.Canvas.m_BackgroundColor1)
        Assert.Equal("ARGB:80000000", loaded.Canvas.m_BackgroundColor2)
        Assert.Equal(2, loaded.Canvas.m_GradientStyle)
        Assert.Equal(imported, loaded.Canvas.m_BodyBGFilename)
        Assert.Equal(OBJCanvas.BgBitmapKeepRatio, loaded.Canvas.m_BodyBGBitmapKeepRatio)
    End Sub

    <Fact>
    Public Sub LoadDropsAnImageMissingOnDiskOrNull()
        ' A path with no file behind it and the literal NULL both load as an empty filename, while
        ' the other keys, such as gradient style 1, still load.
        For Each image In {"IMAGES/none.png", "NULL"}
            Dim host As New Host()
            Assert.True(host.Load("{""m_BackgroundColor1"":""ARGB:FF000000"",""m_BackgroundColor2"":""ARGB:FF000000"",""m_GradientStyle"":1,""m_BodyBGFilename"":""" & image & """,""m_BodyBGBitmapKeepRatio"":1}"))
            Assert.Equal("", host.Canvas.m_BodyBGFilename)
            Assert.Equal(1, host.Canvas.m_GradientStyle)
        Next
    End Sub

    <Fact>
    Public Sub MobilePageNeitherSavesNorLoadsTheImage()
        Dim host As New Host(mobile:=True)
        ' On a mobile site the save leaves the image key out entirely, even though the file
        ' exists.
        host.Canvas.m_BodyBGFilename = host.Image("IMAGES/bg.png", 8, 8)
        Dim page As String = Host.Written(Sub(fio) host.Canvas.Save(fio))
        Assert.DoesNotContain("m_BodyBGFilename", page)

        Dim loaded As New Host(mobile:=True)
        loaded.Kernel.ProjectPath = host.Kernel.ProjectPath
        ' The closing brace of the saved JSON is stripped so that the image keys can be appended,
        ' and a mobile load must still ignore them.
        Assert.True(loaded.Load(page.TrimEnd().TrimEnd("}"c) & ",""m_BodyBGFilename"":""IMAGES/bg.png"",""m_BodyBGBitmapKeepRatio"":1}"))
        Assert.Equal("", loaded.Canvas.m_BodyBGFilename)
    End Sub

    <Fact>
    Public Sub OldPagesReadOneColourBefore10AndThreeStringsFrom10()
        Dim host As New Host()
        ' Before version 10 only the first colour is read. The second colour falls back to
        ' ARGB:FFFFFFFF, the gradient style keeps 4 and the filename is cleared.
        host.Kernel.CurPageVersion = "9.5.0.0"
        host.Canvas.m_GradientStyle = 4
        host.Canvas.m_BodyBGFilename = "bg.png"
        Assert.True(host.Load("ARGB:FF112233" & vbLf & "ARGB:FF445566" & vbLf & "2"))
        Assert.Equal("ARGB:FF112233", host.Canvas.m_BackgroundColor1)
        Assert.Equal("ARGB:FFFFFFFF", host.Canvas.m_BackgroundColor2)
        Assert.Equal(4, host.Canvas.m_GradientStyle)
        Assert.Equal("", host.Canvas.m_BodyBGFilename)

        ' From version 10 the lines are colour, colour and gradient style. A third line of NULL
        ' leaves the style at 4, while 3 sets it.
        host.Kernel.CurPageVersion = "10.0.0.0"
        Assert.True(host.Load("ARGB:FF112233" & vbLf & "ARGB:FF445566" & vbLf & "NULL"))
        Assert.Equal("ARGB:FF445566", host.Canvas.m_BackgroundColor2)
        Assert.Equal(4, host.Canvas.m_GradientStyle)
        Assert.True(host.Load("ARGB:FF112233" & vbLf & "ARGB:FF445566" & vbLf & "3"))
        Assert.Equal(3, host.Canvas.m_GradientStyle)

        ' A mobile page at 9.5 still takes the second colour and style 2, unlike the desktop page
        ' above.
        Dim mobile As New Host(mobile:=True)
        mobile.Kernel.CurPageVersion = "9.5.0.0"
        Assert.True(mobile.Load("ARGB:FF112233" & vbLf & "ARGB:FF445566" & vbLf & "2"))
        Assert.Equal({"ARGB:FF445566", "2"}, {mobile.Canvas.m_BackgroundColor2, CStr(mobile.Canvas.m_GradientStyle)})
    End Sub

End Class
