' Stand-in for the host (the website editor): creates the kernel, the wrapper of block canvas1 and
' the canvas, loads the page file, draws the block, exports it and saves the page.
' Usage: CanvasExample.exe <page file> <export folder>
Imports System.Drawing
Imports System.IO
Imports LMHypKernelWrp10

Module Program

    Sub Main(args As String())
        ' Both arguments are required, and a missing one makes args throw
        ' IndexOutOfRangeException. The paths are made absolute because the project folder below
        ' is taken from the page path.
        Dim pageFile As String = Path.GetFullPath(args(0))
        Dim exportFolder As String = Path.GetFullPath(args(1))
        ' The bitmap save and the StreamWriters below do not create folders, so this must come
        ' first. It does nothing when the folder already exists.
        Directory.CreateDirectory(exportFolder)

        Dim kernel As New CLMKernel With {.ProjectPath = Path.GetDirectoryName(pageFile), .WebPath = exportFolder, .CurrentPageFilename = pageFile, .CurPageVersion = "10.1.0.14", .IsMobileSite = False}
        ' The 500 by 300 size is repeated by hand in the bitmap, the Draw call and the CSS rule
        ' below, so a change here must be made in all four places.
        Dim wrapper As New CLMObject(kernel) With {.objectname = "canvas1", .w = 500, .h = 300}
        Dim canvas As New LMCanvas.OBJCanvas()
        ' Init runs before Load, Draw and the exports, so the canvas already holds its wrapper
        ' when they run.
        canvas.Init(wrapper)

        ' A new page keeps the defaults.
        If File.Exists(pageFile) Then
            Using reader As New StreamReader(pageFile)
                canvas.Load(New KernFileIO.KernFileIO(reader))
            End Using
        End If

        Dim picture As String = Path.Combine(exportFolder, "canvas1.png")
        ' The Using disposes graf before bmp. Draw covers the whole bitmap from 0,0, so the PNG
        ' shows exactly the block.
        Using bmp As New Bitmap(500, 300), graf As Graphics = Graphics.FromImage(bmp)
            canvas.Draw(graf, 0, 0, 500, 300)
            bmp.Save(picture, Imaging.ImageFormat.Png)
        End Using

        Dim style As String = Path.Combine(exportFolder, "style.css")
        Using writer As New StreamWriter(style)
            ' An empty frame rule is passed, so only the block's own rule is asked for.
            canvas.ExportCSSObject(New KernFileIO.KernFileIO(writer), "#canvas1{position:absolute;left:0px;top:0px;width:500px;height:300px;}", "", "canvas1", 1, True, 0, 0, 500, 300)
        End Using

        Dim page As String = Path.Combine(exportFolder, "index.html")
        Using writer As New StreamWriter(page)
            Dim fio As New KernFileIO.KernFileIO(writer)
            fio.WriteString("<html><head><link rel='stylesheet' href='style.css'></head><body>")
            ' Pre runs before Next, and both run between the body tags, so the block's markup sits
            ' inside the page body.
            canvas.ExportHTMLLayoutObjectPre(fio, "", "", "", "canvas1", 0)
            canvas.ExportHTMLLayoutObjectNext(fio, "", 0)
            fio.WriteString("</body></html>")
        End Using

        ' PreSave runs before the page file is reopened. The StreamWriter truncates the file and
        ' Save rewrites it, so the next run loads what this run saved.
        canvas.PreSave()
        Using writer As New StreamWriter(pageFile)
            canvas.Save(New KernFileIO.KernFileIO(writer))
        End Using

        For Each written As String In {picture, style, page, pageFile}
            Console.WriteLine(written)
        Next
    End Sub

End Module
