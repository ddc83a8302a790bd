Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports LMHypKernelWrp10

' Joins the classes as the host does: a kernel for a project with an export folder, the wrapper
' of block c1 (500 x 300) and the canvas, then Init.
Public Class Host
    Public ReadOnly Kernel As New CLMKernel()
    Public ReadOnly Wrapper As CLMObject
    Public ReadOnly Canvas As New OBJCanvas()

    Public Sub New(Optional mobile As Boolean = False)
        Kernel.ProjectPath = Path.Combine(Path.GetTempPath(), "lmcanvas-" & Guid.NewGuid().ToString("N"))
        Kernel.WebPath = Path.Combine(Kernel.ProjectPath, "export")
        Directory.CreateDirectory(Kernel.WebPath)
        Kernel.CurrentPageFilename = "index.page"
        Kernel.IsMobileSite = mobile
        Wrapper = New CLMObject(Kernel) With {.objectname = "c1", .w = 500, .h = 300}
        Canvas.Init(Wrapper)
    End Sub

    ' What a save or an export writes.
    Public Shared Function Written(job As Action(Of KernFileIO.KernFileIO)) As String
        Dim writer As New StringWriter()
        job(New KernFileIO.KernFileIO(writer))
        Return writer.ToString()
    End Function

    Public Function Load(page As String) As Boolean
        Return Canvas.Load(New KernFileIO.KernFileIO(New StringReader(page)))
    End Function

    Public Function ExportCSS(Optional frame As String = "") As String
        Return Written(Sub(fio) Canvas.ExportCSSObject(fio, "#c1{position:absolute;left:0px;top:0px;width:500px;height:300px;}", frame, "c1", 1, True, 0, 0, 500, 300))
    End Function

    ' An image file in the project: red left quarter, green middle half, blue right quarter.
    Public Function Image(name As String, w As Integer, h As Integer) As String
        Dim file As String = Path.Combine(Kernel.ProjectPath, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using bmp As New Bitmap(w, h), graf As Graphics = Graphics.FromImage(bmp)
            graf.Clear(Color.Lime)
            graf.FillRectangle(Brushes.Red, 0, 0, w \ 4, h)
            graf.FillRectangle(Brushes.Blue, w - w \ 4, 0, w \ 4, h)
            Dim formats As New Dictionary(Of String, ImageFormat) From {{".jpg", ImageFormat.Jpeg}, {".gif", ImageFormat.Gif}, {".bmp", ImageFormat.Bmp}}
            bmp.Save(file, If(formats.ContainsKey(Path.GetExtension(file)), formats(Path.GetExtension(file)), ImageFormat.Png))
        End Using
        Return file
    End Function
End Class
