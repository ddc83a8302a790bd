' Implements a canvas layout object that paints a solid or gradient background, optionally covered
' by an image, and can hold child objects. In the editor, Draw and GetBrush render it. For page
' export, ExportCSSObject writes the CSS, and ExportHTMLLayoutObjectPre and
' ExportHTMLLayoutObjectNext write the wrapper divs; their ids (_container, _placeholder,
' _extensible, Alpha, NoAlpha) must match the CSS rules. Drawing, saving and export all share the
' colour, gradient and background-image fields, and Load and Save persist them as one JSON string
' while still reading an older positional format. Export copies the background image into the web
' folder and may write one downscaled copy named with the _LMResized_ suffix. Init must run first,
' because every other method reaches the kernel and the wrapped object through the fields it sets.
Imports KernFileIO
Imports KernelManageObject
Imports LitJson
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The kernel wrapper object supplies position, size, padding and layout flags, while this class
''' keeps only the background settings and the export logic built on them.
''' </summary>
Public Class OBJCanvas

    Inherits CLMManageObject


#Region "Members"

    ''' <summary>
    ''' Values for m_BodyBGBitmapKeepRatio. Save, Load and CopyFrom carry the value, and Load falls
    ''' back to BgBitmapStretch whenever the stored image data cannot be read.
    ''' </summary>
    Public Const BgBitmapStretch As Integer = 0
    Public Const BgBitmapKeepRatio As Integer = 1

    ''' <summary>
    ''' Kernel handle fetched in Init. Palette lookup, version checks, path conversion and file
    ''' export all go through it, so none of those methods work before Init.
    ''' </summary>
    Private m_kernel As LMHypKernelWrp10.CLMKernel


    ''' <summary>
    ''' Created in Init around the wrapped object and this canvas; GetPropertyClass returns it.
    ''' </summary>
    Public m_netcomclass As CanvasPropertyClass

    ''' <summary>
    ''' Colour strings are resolved through the kernel's FindColorInPalette into RGB plus an opacity
    ''' between 0 and 1. Colour 2 only matters when m_GradientStyle is not 0.
    ''' </summary>
    Public m_BackgroundColor1 As String = "ARGB:FFFFFFFF"
    Public m_BackgroundColor2 As String = "ARGB:FFFFFFFF"
    ''' <summary>
    ''' 0 is a single colour, and 1 to 4 are the horizontal, vertical and two diagonal linear
    ''' gradients in both Draw and GetBackgroundColor. 5 is a radial brush in Draw only and produces
    ''' no gradient CSS.
    ''' </summary>
    Public m_GradientStyle As Integer = 0

    ' For reizing images
    Private Const NumberOfResize As Integer = 7
    ''' <summary>
    ''' Downscaled copies are made in steps of 240 px on the image's shorter side, from 240 up to 7
    ''' × 240 = 1680 px. Each copy is named base name + SIZE_STRING + step number + original
    ''' extension.
    ''' </summary>
    Private Const BASESIZE_WIDTH As Integer = 240
    Private Const SIZE_STRING As String = "_LMResized_"

    ''' <summary>
    ''' Absolute path of the background image, or empty for none. Load and ApplyPropertyBagToObject
    ''' turn a stored relative path into this absolute form, and Save turns it back.
    ''' </summary>
    Public m_BodyBGFilename As String = ""
    Public m_BodyBGBitmapKeepRatio As Integer = BgBitmapStretch


    ' Used to overwrite original export function
    Delegate Function OverwriteExportHTMLLayoutObjectPre(obj As OBJCanvas, fio As KernFileIO.KernFileIO, strFrameStart As String, strFrameEnd As String, alt As String, userid As String, ByRef tab As Integer) As Boolean
    ''' <summary>
    ''' When either delegate is assigned, the matching export method returns the delegate's result
    ''' and writes nothing itself. BaseExportCSSObject still reaches the default base writer.
    ''' </summary>
    Delegate Function OverwriteExportCSSObject(obj As OBJCanvas, fio As KernFileIO.KernFileIO, ByRef strCSSObj As String, ByRef strCSSFrame As String, userid As String, zindex As Integer, visible As Boolean, x As Integer, y As Integer, w As Integer, h As Integer) As Boolean
    Public FctOverwriteExportHTMLLayoutObjectPre As OverwriteExportHTMLLayoutObjectPre
    Public FctOverwriteExportCSSObject As OverwriteExportCSSObject

    Private m_ResMan As New System.Resources.ResourceManager("LMCanvas.strings", Me.GetType.Assembly)

    Public m_Title As String = ""

#End Region

    ' Init the object
    Public Overrides Sub Init(objet As Object)

        ' The wrapper must be stored first, because m_objectwrp casts this field and GetKernel is
        ' reached through it.
        m_privateobjectwrp = objet

        m_objectwrp.GetKernel(m_kernel)

        ' Init the property
        m_netcomclass = New CanvasPropertyClass(m_objectwrp, Me)

        ' Defaults for a new canvas: not floating, displayed, fixed height with a 480 px minimum,
        ' and allowed to hold children and to dock in its parent.
        m_objectwrp.floating = 0
        m_objectwrp.display = 1
        m_objectwrp.autoheight = False
        m_objectwrp.min_height = 480
        m_objectwrp.IsCanBeParent = True
        m_objectwrp.IsDockInParentAllowed = True
        m_objectwrp.HasAutoHeight = True
        SupportsApparition = True
    End Sub

    Public Overrides ReadOnly Property ObjectName As String
        Get
            ' Before Init there is no wrapper, so the name is empty instead of raising an
            ' exception.
            If Me.m_objectwrp Is Nothing Then
                Return ""
            End If
            Return Me.m_objectwrp.objectname
        End Get
    End Property
    Public ReadOnly Property m_objectwrp As LMHypKernelWrp10.CLMObject
        Get
            ' DirectCast throws InvalidCastException if Init was given anything other than a
            ' CLMObject; before Init it yields Nothing.
            Return DirectCast(Me.m_privateobjectwrp, LMHypKernelWrp10.CLMObject)
        End Get
    End Property


    Public Overrides Function GetInfo() As String
        Return m_Title
    End Function

#Region "Load and Save"


    ''' <summary>
    ''' Reads the fields back in the format Save writes: one JSON string for pages at or after the
    ''' version checked below, otherwise a sequence of raw strings. The JSON branch returns True
    ''' once parsing succeeds.
    ''' </summary>
    Public Overrides Function Load(fio As KernFileIO.KernFileIO) As Boolean

        If m_kernel.GetCurPageVersion() >= m_kernel.VersionStringToDouble("10.1.0.14") Then

            Dim strjson As String = ""

            fio.LoadStringW(strjson)

            ' JsonMapper.ToObject throws on malformed text, and this call sits outside any Try, so
            ' the exception reaches the caller instead of a False result.
            Dim jsonData As JsonData = JsonMapper.ToObject(strjson)

            'Parse json data and fill var
            m_BackgroundColor1 = CType(jsonData("m_BackgroundColor1"), String)
            m_BackgroundColor2 = CType(jsonData("m_BackgroundColor2"), String)
            ' Save always writes the colour and gradient keys, so they are read without a presence
            ' check.
            m_GradientStyle = CType(jsonData("m_GradientStyle"), Integer)

            ' The background image is never saved in jQuery Mobile mode, so in that mode the image
            ' fields keep their current values.
            If Not m_kernel.isjQueryMobileVersion() Then
                Try
                    ' Save writes these two keys only when an image is set. When they are absent
                    ' the indexer throws, and the Catch below resets both fields to no image and
                    ' stretch.
                    m_BodyBGBitmapKeepRatio = CType(jsonData("m_BodyBGBitmapKeepRatio"), Integer)
                    m_BodyBGFilename = m_kernel.FileToAbsolutePath(CType(jsonData("m_BodyBGFilename"), String))

                    ' The literal string NULL stands for no image.
                    If m_BodyBGFilename = "NULL" Then
                        m_BodyBGFilename = ""
                    End If

                    ' A file that CheckFile rejects is dropped, so Draw and export do not try to
                    ' open it.
                    If m_kernel.CheckFile(m_BodyBGFilename, -1, 0, m_kernel.GetCurrentPageFilename(), ObjectName, "OBJCanvas:Load - m_BodyBGFilename not found") = False Then
                        m_BodyBGFilename = ""
                    End If
                Catch ex As Exception
                    m_BodyBGFilename = ""
                    m_BodyBGBitmapKeepRatio = BgBitmapStretch
                End Try
            End If

            Return True
        End If

        ' Old load
        Try

            fio.LoadStringW(m_BackgroundColor1)

            If m_kernel.GetCurPageVersion() >= m_kernel.VersionStringToDouble("10.0.0.0") Then
                fio.LoadStringW(m_BackgroundColor2)
                Dim tmpStr As String
                fio.LoadStringW(tmpStr)

                ' The gradient is stored as text. NULL, or text that CInt cannot convert, leaves
                ' m_GradientStyle unchanged.
                If tmpStr <> "NULL" Then
                    Try
                        m_GradientStyle = CInt(tmpStr)
                    Catch ex As Exception
                    End Try
                End If
            ElseIf m_kernel.isjQueryMobileVersion() Then

                fio.LoadStringW(m_BackgroundColor2)
                Dim tmpStr As String
                fio.LoadStringW(tmpStr)

                If tmpStr <> "NULL" Then
                    Try
                        m_GradientStyle = CInt(tmpStr)
                    Catch ex As Exception
                    End Try
                End If

            End If

        Catch
            ' Any read failure in the old format returns False, and fields read before the error
            ' keep their new values.
            Return False
        End Try

        ' Reinit Body bg
        m_BodyBGFilename = ""
        ' The older formats carry no background image, so the image fields are cleared after a
        ' successful old load.
        m_BodyBGBitmapKeepRatio = BgBitmapStretch

        Return True
    End Function

    Public Overrides Function SetPageMarkerTag() As String
        Return "Canvas {"
    End Function

    Public Overrides Sub PreSave()
        ' Runs only when an image is set; the kernel call brings that file into the project's
        ' IMAGES folder.
        If m_BodyBGFilename <> "" Then
            m_kernel.ImportFileToProject(m_BodyBGFilename, "IMAGES")
        End If
    End Sub

#End Region

#Region "Export Functions"

    ''' <summary>
    ''' Writes a single JSON string. The image keys are omitted when no image is set or in jQuery
    ''' Mobile mode, and Load handles their absence by falling back to no image.
    ''' </summary>
    Public Overrides Function Save(fio As KernFileIO.KernFileIO) As Boolean

        Dim jsonData As New JsonData()
        jsonData("m_BackgroundColor1") = m_BackgroundColor1
        jsonData("m_BackgroundColor2") = m_BackgroundColor2
        jsonData("m_GradientStyle") = m_GradientStyle

        ' Stored as a relative path; Load restores the absolute one with FileToAbsolutePath.
        If m_BodyBGFilename <> "" And m_kernel.isjQueryMobileVersion() = False Then
            jsonData("m_BodyBGFilename") = m_kernel.FileToRelatifPath(m_BodyBGFilename)
            jsonData("m_BodyBGBitmapKeepRatio") = m_BodyBGBitmapKeepRatio
        End If

        Dim strjson As String = JsonMapper.ToJson(jsonData)

        fio.WriteString(strjson)

        Return True
    End Function

    ''' <summary>
    ''' Editor rendering: fills the rectangle with the background, or draws a dashed outline when it
    ''' is fully transparent, then paints the background image cropped to cover the object.
    ''' </summary>
    Public Overrides Sub Draw(graf As System.Drawing.Graphics, xi As Integer, yi As Integer, wi As Integer, hi As Integer)
        ' Convert colors
        Dim targetColor As Color
        Dim targetColor2 As Color
        Dim r, g, b, a As Integer, tmparealpha As Integer

        ' Get a1 and a2
        Dim Area As Double
        ' Opacity comes from Area (0 to 1), not from the a output. For Area 0.5, CInt(127.5)
        ' rounds to even and gives alpha 128.
        m_kernel.FindColorInPalette(m_BackgroundColor1, Area, r, g, b, a, -1)
        tmparealpha = CInt((Area * 255))
        targetColor = Color.FromArgb(tmparealpha, r, g, b)
        m_kernel.FindColorInPalette(m_BackgroundColor2, Area, r, g, b, a, -1)
        tmparealpha = CInt((Area * 255))
        targetColor2 = Color.FromArgb(tmparealpha, r, g, b)

        Dim dashPen As Pen
        ' Fully transparent means colour 1 alone for style 0, or both colours for a gradient. Four
        ' nested dashed rectangles, two black then two white and each inset 1 px, then mark bounds
        ' that would otherwise be invisible.
        If (m_GradientStyle = 0 And targetColor.A = 0) Or (m_GradientStyle <> 0 And targetColor.A = 0 And targetColor2.A = 0) Then
            dashPen = New Pen(Color.Black, 1.0)
            dashPen.DashStyle = Drawing2D.DashStyle.Dash
            graf.DrawRectangle(dashPen, xi, yi, wi - 1, hi - 1)
            dashPen.Dispose()
            dashPen = New Pen(Color.Black, 1.0)
            dashPen.DashStyle = Drawing2D.DashStyle.Dash
            graf.DrawRectangle(dashPen, xi + 1, yi + 1, wi - 3, hi - 3)
            dashPen.Dispose()
            dashPen = New Pen(Color.White, 1.0)
            dashPen.DashStyle = Drawing2D.DashStyle.Dash
            graf.DrawRectangle(dashPen, xi + 2, yi + 2, wi - 5, hi - 5)
            dashPen.Dispose()
            dashPen = New Pen(Color.White, 1.0)
            dashPen.DashStyle = Drawing2D.DashStyle.Dash
            graf.DrawRectangle(dashPen, xi + 3, yi + 3, wi - 7, hi - 7)
            dashPen.Dispose()
        Else
            ' Set the brush
            Dim Brush As Brush = GetBrush(m_GradientStyle, targetColor, targetColor2, xi, yi, wi + 1, hi + 1)
            ' GetBrush gets the same enlarged size as the fill, so the gradient spans the filled
            ' area from end to end.
            graf.FillRectangle(Brush, xi, yi, wi + 1, hi + 1)
            Brush.Dispose()
        End If

        ' I need to draw the bg filename
        If m_BodyBGFilename <> "" Then
            ' The image is scaled to the object's own w and h, not to wi and hi, so its size does
            ' not follow the rectangle passed in.
            Dim bmpBodyBG As New System.Drawing.Bitmap(m_BodyBGFilename)

            ' Compute ratio
            Dim bitmapwidth As Double = bmpBodyBG.Width
            Dim bitmapheight As Double = bmpBodyBG.Height

            ' Resize the bitmap filling the page
            Dim objw As Double = m_objectwrp.w
            Dim objh As Double = m_objectwrp.h

            ' Cover scaling, with ratios taken as height over width. For an 800 × 400 image (0.5)
            ' in a 300 × 300 object (1.0), the object is relatively taller, so height stays 300
            ' and width becomes 300 / 0.5 = 600. Otherwise width is kept and height grows.
            Dim bitmapratiotarget = bitmapheight / bitmapwidth
            Dim objratiotarget = objh / objw
            Dim neww, newh As Double

            If objratiotarget > bitmapratiotarget Then
                ' The bitmap is more horizontal than the container
                ' So respect height

                ' new w >  objw
                newh = objh
                neww = objh / bitmapratiotarget

            Else
                ' The bitmap is more vertical than the container
                ' So respect width

                'newh > objh
                neww = objw
                newh = objw * bitmapratiotarget

            End If

            Dim clonedBitmap As System.Drawing.Bitmap

            ' The image is scaled to neww × newh here, and the source bitmap is released at once
            ' because only the scaled copy is used afterwards.
            Dim targetImage As New Bitmap(bmpBodyBG, CInt(neww), CInt(newh))
            bmpBodyBG.Dispose()

            Dim cropRect As Rectangle

            Try
                ' The rectangle starts at half the overflow on each axis and is clamped so it ends
                ' no later than the scaled image's edge. In the 600 × 300 example it starts at x
                ' 150 and its width clamps to 600 − 150 = 450. A failure here is swallowed, and
                ' cropRect keeps its default.
                cropRect = New Rectangle(CInt(0.5 * Math.Abs(neww - objw)), CInt(0.5 * Math.Abs(newh - objh)), CInt(objw + 0.5 * Math.Abs(neww - objw)), CInt(objh + 0.5 * Math.Abs(newh - objh)))

                If (cropRect.Left + cropRect.Width) > (targetImage.Width - cropRect.Left) Then
                    cropRect.Width = targetImage.Width - cropRect.Left
                End If
                If (cropRect.Top + cropRect.Height) > (targetImage.Height - cropRect.Top) Then
                    cropRect.Height = targetImage.Height - cropRect.Top
                End If
            Catch ex As Exception
            End Try

            Try

                ' GDI+ reports a rectangle outside the bitmap as OutOfMemoryException. Catching it
                ' leaves clonedBitmap Nothing, so nothing is drawn.
                clonedBitmap = targetImage.Clone(cropRect, PixelFormat.Undefined)

            Catch e As OutOfMemoryException
            End Try


            If Not clonedBitmap Is Nothing Then
                graf.DrawImage(clonedBitmap, xi, yi)

                clonedBitmap.Dispose()
            End If
            targetImage.Dispose()
        End If

    End Sub


#Region "LMResized resize function"


    ''' <summary>
    ''' Works on the exported copy of the background image and writes at most one downscaled copy
    ''' beside it, using the smallest 240 px step that still covers the object. Returns the image's
    ''' width-over-height ratio, or 1.0 when it stops early. The chosen step goes back through
    ''' maxValue and minValue, which stay 0 when no copy is made.
    ''' </summary>
    Public Function GenerateSmallerImages(ByRef filename As String, ByRef maxValue As Integer, ByRef minValue As Integer) As Double
        Dim strpath As String = ""

        ' strpath receives the image's export location from the kernel, and the copies are written
        ' next to that file.
        m_kernel.GetExportName(m_BodyBGFilename, strpath)

        ' Get the extension
        Dim imageExt As String = strpath.Substring(strpath.LastIndexOf("."))

        ' To avoid problem when reduce a a GIF
        If imageExt.ToLower() = ".gif" Then
            ' GIFs are never resized: the steps are reset and 1.0 is returned, so the CSS keeps
            ' naming the original file.
            maxValue = 0
            minValue = 0
            Return 1.0 ' Force no reduction
        End If


        Dim ratio As Double = 1.0


        ' An object with no area gets ratio 1.0 and no copies, and the steps are left as the
        ' caller set them.
        If m_objectwrp.w <= 0 Or m_objectwrp.h <= 0 Then
            Return ratio
        End If

        Dim baseImage As Bitmap

        Try

            ' The image is opened inside the Try, so any load or save error ends the resizing with
            ' the ratio computed so far. Finally releases the file either way.
            baseImage = New Bitmap(strpath)
            If baseImage.Height <= 0 Or baseImage.Width <= 0 Then
                Return ratio
            End If

            maxValue = 0
            minValue = 0
            ' Complete the value given in argument and fill the array
            Dim useW As Boolean = False
            Dim fullValue As Integer = 0
            Dim baseimagevalue As Integer = 0

            ' The ratio is width over height, so it exceeds 1 only for landscape images. fullValue
            ' and baseimagevalue then pair the object side and the image side that a step will
            ' size: object height with image height for landscape, object width with image width
            ' otherwise.
            ratio = baseImage.Width / baseImage.Height

            If ratio <= 1.0 Then
                useW = False
                fullValue = m_objectwrp.w
                baseimagevalue = baseImage.Width
            Else
                useW = True
                fullValue = m_objectwrp.h
                baseimagevalue = baseImage.Height
            End If

            ' No copies are made unless the image is more than one step (240 px) larger than the
            ' block in both width and height. The ratio is still returned.
            If m_objectwrp.w + BASESIZE_WIDTH >= baseImage.Width Or m_objectwrp.h + BASESIZE_WIDTH >= baseImage.Height Then
                Return ratio
            End If
            ' The largest step is 1680 px, so no step could fit a bigger side.
            If fullValue > NumberOfResize * BASESIZE_WIDTH Then
                Return ratio
            End If

            If m_objectwrp.IsFullWidth = 0 Then
                ' Full-width canvases skip the search, leaving both steps at 0 so the CSS names
                ' the original file.
                For i As Integer = 1 To NumberOfResize
                    ' On garde la valeur width
                    If fullValue <= BASESIZE_WIDTH * i _
                    And baseimagevalue > BASESIZE_WIDTH * i _
                        AndAlso (useW = True And BASESIZE_WIDTH * i * ratio >= m_objectwrp.w _
                         Or useW = False And BASESIZE_WIDTH * i / ratio >= m_objectwrp.h) _
                         Then

                        ' A step is taken when it is at least the object's matching side, smaller
                        ' than the image's matching side, and, once the other side is scaled by
                        ' the ratio, still covers the object's other side. For a 2000 × 1000 image
                        ' (ratio 2) in a 600 × 400 object, step 1 (240) is under 400. Step 2 (480)
                        ' is at least 400, under 1000, and 480 × 2 = 960 ≥ 600, so step 2 is
                        ' chosen.
                        minValue = i
                        maxValue = i
                        Exit For
                    End If
                Next
            End If

            If maxValue <> 0 Then
                ' Both steps are equal after the search, so this loop writes a single file, for
                ' example bg_LMResized_2.jpg next to bg.jpg.
                Dim basefilename As String = strpath.Substring(0, strpath.LastIndexOf("."))

                For cRes As Integer = maxValue To minValue Step -1
                    GenerateImage(ratio, BASESIZE_WIDTH * cRes, basefilename + SIZE_STRING + cRes.ToString(), imageExt, baseImage)
                Next

            End If
        Catch ex As Exception
        Finally
            If baseImage IsNot Nothing Then baseImage.Dispose()
        End Try


        Return ratio
    End Function


    ''' <summary>
    ''' Scales baseImage so its shorter side equals newSmallestSize and the other side keeps the
    ''' ratio. In the example, ratio 2 and size 480 give a 960 × 480 bitmap; for ratio ≤ 1 the width
    ''' is the step and the height is step / ratio.
    ''' </summary>
    Public Sub GenerateImage(ratio As Double, newSmallestSize As Integer, ByRef imageName As String, ByRef imageExt As String, ByRef baseImage As Bitmap)
        Dim newbitmapw As Integer = 0, newbitmaph As Integer = 0
        If ratio > 1.0 Then
            newbitmaph = newSmallestSize
            newbitmapw = CInt(newSmallestSize * ratio)
        Else
            newbitmapw = newSmallestSize
            newbitmaph = CInt(newSmallestSize / ratio)
        End If

        ' Create the new bitmap
        Dim tmpBitmap As New Bitmap(newbitmapw, newbitmaph)

        ' Draw the original bitmap to the new bitmap
        Dim bmgraf As Graphics = Graphics.FromImage(tmpBitmap)
        ' Prepare everything to resize the bitmap
        bmgraf.InterpolationMode = InterpolationMode.HighQualityBicubic
        ' The whole source is drawn into the whole target with bicubic filtering. The Graphics
        ' object is disposed before saving, so it no longer holds the bitmap.
        bmgraf.DrawImage(baseImage, New Rectangle(0, 0, newbitmapw, newbitmaph), New Rectangle(0, 0, baseImage.Width, baseImage.Height), GraphicsUnit.Pixel)

        ' We can get rid of graphic
        bmgraf.Dispose()
        Dim saveFormat As ImageFormat = ImageFormat.Png
        ' The copy keeps the original extension in any case, as the CSS url names it. JPEG and
        ' bitmap extensions keep their encoding; the others are written as PNG.
        Select Case imageExt.ToLower()
            Case ".jpg", ".jpeg"
                saveFormat = ImageFormat.Jpeg
            ' GIF keeps the PNG default set above. The GenerateSmallerImages path returns before
            ' reaching here for GIFs.
            Case ".gif"
            Case ".bmp"
                saveFormat = ImageFormat.Bmp
            Case Else
                saveFormat = ImageFormat.Png
        End Select

        ' The name must match what GenerateOptionalMediaQueryString builds from the same base
        ' name, suffix, step and extension.
        tmpBitmap.Save(imageName + imageExt, saveFormat)

        tmpBitmap.Dispose()

    End Sub


#End Region

    Public Overrides Sub DrawThumbnail(ByVal graf As System.Drawing.Graphics, ByVal wi As Integer, ByVal hi As Integer)
        ' The thumbnail is the normal editor drawing at the origin, with the thumbnail size as the
        ' fill rectangle.
        Draw(graf, 0, 0, wi, hi)
    End Sub


    ''' <summary>
    ''' Writes the canvas CSS only when strCSSFrame is empty; when frame CSS is present, nothing is
    ''' written and True is returned. strCSSObj is edited by string replacement, so the width,
    ''' height and brace substitutions take effect only where those exact fragments appear.
    ''' </summary>
    Public Overrides Function ExportCSSObject(fio As KernFileIO.KernFileIO, strCSSObj As String, strCSSFrame As String, userid As String, zindex As Integer, visible As Boolean, x As Integer, y As Integer, w As Integer, h As Integer) As Boolean

        If FctOverwriteExportCSSObject IsNot Nothing Then
            Return FctOverwriteExportCSSObject(Me, fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)
        Else

            Dim strWidth As Integer = 0
            Dim strHeight As Integer = 0

            Dim strPaddingLeft As Integer = 0
            Dim strPaddingTop As Integer = 0
            Dim strPaddingRight As Integer = 0
            Dim strPaddingBottom As Integer = 0

            strWidth = m_objectwrp.w
            strHeight = m_objectwrp.h

            Call GetPadding(strPaddingLeft, strPaddingTop, strPaddingRight, strPaddingBottom)

            Dim strPaddingH As Integer = strPaddingLeft + strPaddingRight
            Dim strPaddingV As Integer = strPaddingTop + strPaddingBottom

            ' Padding is taken out of the declared size: w 300 with 10 px of left and right
            ' padding turns width:300 into width:280. Height is left alone for auto-height
            ' canvases.
            If strPaddingH > 0 Then
                strCSSObj = strCSSObj.Replace("width:" & strWidth, "width:" & (strWidth - strPaddingH))
            End If

            If strPaddingV > 0 And Not m_objectwrp.autoheight Then
                strCSSObj = strCSSObj.Replace("height:" & strHeight, "height:" & (strHeight - strPaddingV))
            End If

            ' Computed once and used by whichever background branch runs below.
            Dim Backgroundstyle As String = GetBackgroundColor()

            If m_kernel.isjQueryMobileVersion() And m_objectwrp.IsChildsAlign = 2 Then
                ' Replace inserts the text before every closing brace in strCSSObj, and so do the
                ' other brace insertions below.
                strCSSObj = strCSSObj.Replace("}", "text-align: center;}")
            End If

            If strCSSFrame.Count <= 0 Then
                ' Padding declarations are appended to the object's own rule. In jQuery Mobile
                ' mode the next block then builds a separate #id_container rule.
                strCSSObj = strCSSObj.Replace("}", GetPaddingCSSString() & "}")

                Dim strnewcss As String = ""

                ' jQuery Mobile mode wraps the object in an element with id userid_container,
                ' created by ExportToDHTML. This block moves float, margins and the outer size
                ' onto that wrapper's rule and adjusts the inner rule to fit.
                If m_kernel.isjQueryMobileVersion() Then

                    Dim destheight As String = CStr(strHeight) & "px"
                    Dim destwidth As String = CStr(strWidth) & "px"
                    Dim destcss As Dictionary(Of String, String)

                    Dim css_float = getCSSValFromStrCSSObj(strCSSObj, "float")
                    Dim destminheight As String = getCSSValFromStrCSSObj(strCSSObj, "min-height")
                    Dim destminwidth As String = getCSSValFromStrCSSObj(strCSSObj, "min-width")
                    Dim destwidthcontainer As String = getCSSValFromStrCSSObj(strCSSObj, "width")

                    ' Full width turns sizes into percentages of width plus both margins. With w
                    ' 300 and 50 px margins the base is 400, and each margin is CInt(12.5) = 12
                    ' (rounded to even), so the wrapper is 76% wide. 20 px paddings give 5% each,
                    ' so the inner width is 90%.
                    If m_objectwrp.IsFullWidth Then

                        Dim leftMargin As Integer = 0
                        Dim topMargin As Integer = 0
                        Dim rightMargin As Integer = 0
                        Dim bottomMargin As Integer = 0
                        Dim maxWi As Integer
                        Call GetMargin(leftMargin, topMargin, rightMargin, bottomMargin)

                        Dim intwidth As Integer = strWidth + leftMargin + rightMargin
                        Dim leftMarginpercent As Integer = CInt((leftMargin * 100) / intwidth)
                        Dim rightMarginpercent As Integer = CInt((rightMargin * 100) / intwidth)
                        Dim leftpaddingpercent As Integer = CInt((strPaddingLeft * 100) / intwidth)
                        Dim rightpaddingpercent As Integer = CInt((strPaddingRight * 100) / intwidth)
                        maxWi = 100 - leftMarginpercent - rightMarginpercent
                        destwidth = maxWi & "%"
                        destwidthcontainer = (100 - leftpaddingpercent - rightpaddingpercent) & "%" ' width - padding left - padding right
                    End If

                    Dim margin As String = getCSSValFromStrCSSObj(strCSSObj, "margin")
                    Dim margin_left As String = getCSSValFromStrCSSObj(strCSSObj, "margin-left")
                    Dim margin_right As String = getCSSValFromStrCSSObj(strCSSObj, "margin-right")
                    Dim margin_top As String = getCSSValFromStrCSSObj(strCSSObj, "margin-top")
                    Dim margin_bottom As String = getCSSValFromStrCSSObj(strCSSObj, "margin-bottom")

                    Dim padding As String = getCSSValFromStrCSSObj(strCSSObj, "padding")
                    Dim padding_left As String = getCSSValFromStrCSSObj(strCSSObj, "padding-left")
                    Dim padding_right As String = getCSSValFromStrCSSObj(strCSSObj, "padding-right")
                    Dim padding_top As String = getCSSValFromStrCSSObj(strCSSObj, "padding-top")
                    Dim padding_bottom As String = getCSSValFromStrCSSObj(strCSSObj, "padding-bottom")

                    strnewcss = "#" & userid & "_container{"
                    strnewcss += "display: inline-block;"

                    If css_float <> vbNullString Then
                        strnewcss += " float: " & css_float & ";"
                    End If


                    If m_objectwrp.autoheight Then
                        strnewcss += " height: auto;"
                    Else
                        ' Fixed height is the object height less the padding read back from the
                        ' rule, floored at 0. Double.Parse needs padding-top and padding-bottom to
                        ' be present in the rule as numbers with an optional px.
                        Dim calcheight As Double = Double.Parse(destheight.Replace("px", "")) - Double.Parse(padding_top.Replace("px", "")) - Double.Parse(padding_bottom.Replace("px", ""))
                        If calcheight < 0 Then
                            calcheight = 0
                        End If
                        If destheight <> vbNullString Then
                            strnewcss += " height: " & calcheight.ToString() & "px;"
                        End If
                    End If

                    If destwidth <> vbNullString Then
                        strnewcss += " width: " & destwidth & ";"
                    End If
                    Dim calcminheight As Double
                    ' min-height is reduced the same way and written to both rules. The inner rule
                    ' always gets it, as 0px when the rule had none.
                    If destminheight <> vbNullString Then
                        calcminheight = Double.Parse(destminheight.Replace("px", "")) - Double.Parse(padding_top.Replace("px", "")) - Double.Parse(padding_bottom.Replace("px", ""))
                    Else
                        calcminheight = 0
                    End If
                    If calcminheight < 0 Then
                        calcminheight = 0
                    End If
                    If destminheight <> vbNullString Then
                        strnewcss += " min-height: " & calcminheight.ToString() & "px;"
                    End If

                    destcss = New Dictionary(Of String, String)
                    destcss.Add("min-height", calcminheight.ToString() & "px")

                    strCSSObj = updateStrCSSObj(strCSSObj, destcss, Nothing)


                    If destminwidth <> vbNullString Then
                        strnewcss += " min-width: " & destminwidth & ";"
                    End If


                    If margin <> vbNullString Then
                        strnewcss += " margin: " & margin & ";"
                    End If
                    If margin_left <> vbNullString Then
                        strnewcss += " margin-left: " & margin_left & ";"
                    End If
                    If margin_right <> vbNullString Then
                        strnewcss += " margin-right: " & margin_right & ";"
                    End If
                    If margin_top <> vbNullString Then
                        strnewcss += " margin-top: " & margin_top & ";"
                    End If
                    If margin_bottom <> vbNullString Then
                        strnewcss += " margin-bottom: " & margin_bottom & ";"
                    End If

                    strnewcss += "overflow: hidden;"


                    ' Specific on container :
                    destcss = New Dictionary(Of String, String)
                    ' The inner rule's float and margins are passed with no value, since the
                    ' wrapper rule now carries them. Its width becomes the padded container width
                    ' when one was found.
                    destcss.Add("float", Nothing)
                    destcss.Add("margin", Nothing)
                    destcss.Add("margin-left", Nothing)
                    destcss.Add("margin-right", Nothing)
                    destcss.Add("margin-top", Nothing)
                    destcss.Add("margin-bottom", Nothing)

                    If destwidthcontainer <> vbNullString Then
                        destcss.Add("width", destwidthcontainer)
                    End If

                    strCSSObj = updateStrCSSObj(strCSSObj, destcss, Nothing)

                    ' Reset padding for child


                    If m_objectwrp.DockInParent Then
                        ' When docked, the wrapper also takes the padding, is forced to static
                        ' position and 100% width, and gets the unreduced object height unless
                        ' height is automatic. By CSS order, these later declarations win over
                        ' earlier ones in the same rule.
                        If padding <> vbNullString Then
                            strnewcss += " padding: " & padding & ";"
                        End If
                        If padding_left <> vbNullString Then
                            strnewcss += " padding-left: " & padding_left & ";"
                        End If
                        If padding_right <> vbNullString Then
                            strnewcss += " padding-right: " & padding_right & ";"
                        End If
                        If padding_top <> vbNullString Then
                            strnewcss += " padding-top: " & padding_top & ";"
                        End If
                        If padding_bottom <> vbNullString Then
                            strnewcss += " padding-bottom: " & padding_bottom & ";"
                        End If

                        ' force static position
                        strnewcss += " position: static; width: 100%;"

                        If Not m_objectwrp.autoheight Then
                            strnewcss += " height: " & strHeight & "px;"
                        End If

                    End If

                    ' Closes the wrapper rule, which is appended after the object's rule further
                    ' down.
                    strnewcss += "}"

                End If

                ' If the full width option, then create the object name targetId_container
                ' TargetId_container is a div position absolute which is the complete width
                ' The targetId remains and can overlap left and/or right with his margins

                If m_objectwrp.IsFullWidth And Not m_kernel.isjQueryMobileVersion Then


                    ' A floating canvas also gets a _placeholder rule: a copy of the object's
                    ' declarations, placed absolutely at the object's top relative to the page,
                    ' without vertical padding.
                    If m_objectwrp.floating > 0 Then
                        ' Create the _placeholder object

                        ' CSS object
                        Dim strCSSObjPlaceHolder As String = "#" & userid & "_placeholder" & strCSSObj.Substring(strCSSObj.IndexOf("{"))
                        Dim destcssplh As New Dictionary(Of String, String)
                        destcssplh.Add("position", "absolute")
                        destcssplh.Add("padding-top", "0px")
                        destcssplh.Add("padding-bottom", "0px")

                        destcssplh.Add("top", m_objectwrp.YRelativeToPage & "px")

                        strCSSObjPlaceHolder = updateStrCSSObj(strCSSObjPlaceHolder, destcssplh, Nothing)
                        fio.WriteString(strCSSObjPlaceHolder)
                    End If

                    ' CSS object
                    Dim desttargetcss As New Dictionary(Of String, String)
                    ' The object rule itself spans the page with left and right at 0 and width
                    ' 100%, but never shrinks below the object's width. Vertical padding moves to
                    ' the _extensible rule.
                    desttargetcss.Add("position", "absolute")
                    desttargetcss.Add("right", "0")
                    desttargetcss.Add("left", "0")
                    desttargetcss.Add("z-index", zindex)

                    desttargetcss.Add("padding-top", "0px")
                    desttargetcss.Add("padding-bottom", "0px")
                    desttargetcss.Add("min-width", CInt(m_objectwrp.w) & "px")
                    desttargetcss.Add("width", "100%")

                    strCSSObj = updateStrCSSObj(strCSSObj, desttargetcss, Nothing)

                    ' _extensible keeps the object's width, centred with margin auto. Its height
                    ' is h less the vertical padding, which it then adds back: h 400 with 20 and
                    ' 30 px padding gives height 350 plus 50 px of padding.
                    fio.WriteString("#" & userid & "_extensible {position:relative;left:0px;height:" & (m_objectwrp.h - m_objectwrp.padding_top - m_objectwrp.padding_bottom) & "px;top:0px;width:" & m_objectwrp.w & "px;" _
                             & "padding-top:" & m_objectwrp.padding_top & "px;;padding-bottom:" & m_objectwrp.padding_bottom & "px;margin:auto; overflow:hidden}")


                    If m_objectwrp.floating > 0 Then
                        ' Matches the _placeholder_extensible div that ExportHTMLLayoutObjectPre
                        ' writes for floating full-width canvases, at the object's full height.
                        fio.WriteString("#" & userid & "_placeholder_extensible {position:relative;left:0px;height:" & (m_objectwrp.h) & "px;top:0px;width:" & m_objectwrp.w & "px; margin:auto}")
                    End If

                End If

                ' Selon si la page possède des images, alors bien créer les bons fichiers css
                If m_objectwrp.ChildCount = 0 Then
                    ' Without children, the background goes on the object's own rule. With
                    ' children, it goes on a separate Alpha rule covering the whole object,
                    ' matching the empty Alpha and NoAlpha divs that ExportHTMLLayoutObjectPre
                    ' writes in that case.
                    Dim optionalMediaQuery As String = ""
                    If m_BodyBGFilename = "" Then
                        '- - - - - - - STANDARD TREATMENT - - - - - - - 
                        strCSSObj = strCSSObj.Replace("}", Backgroundstyle & "}")
                    Else
                        ' Filename for Smartphones and tablets
                        Dim imageForHTML As String = GetImageFilenameForHTML()
                        Dim maxValue As Integer = 0
                        Dim minValue As Integer = 0
                        Dim diffratio As Double = 1.0

                        ' Generate resized Images
                        If imageForHTML <> "" Then
                            ' GetImageFilenameForHTML copies the file into the web folder and
                            ' returns its web-relative path, and GenerateSmallerImages may add a
                            ' resized copy. Backslashes then become slashes for the CSS url.
                            diffratio = GenerateSmallerImages(imageForHTML, maxValue, minValue)
                            imageForHTML = imageForHTML.Replace("\", "/")
                        End If

                        ' If no usable image path came back, the plain colour background is used,
                        ' as if no image were set.
                        If imageForHTML = "" Then
                            optionalMediaQuery = ""
                            strCSSObj = strCSSObj.Replace("}", Backgroundstyle & "}")
                        Else
                            ' The result is a #userid rule with the colour and the cover image. It
                            ' is appended after the object's rule, so its background comes last.
                            optionalMediaQuery = GenerateOptionalMediaQueryString(userid, maxValue, minValue, diffratio, imageForHTML, Backgroundstyle)
                        End If
                        '- - - - - - - STANDARD TREATMENT - - - - - - - 
                    End If

                    strCSSObj += strnewcss
                    strCSSObj += optionalMediaQuery
                    MyBase.ExportCSSObject(fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)
                Else

                    strCSSObj += strnewcss
                    ' The base rule is written first, and the Alpha and NoAlpha rules follow it in
                    ' the stylesheet.
                    MyBase.ExportCSSObject(fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)

                    ' La page possède déjà les informations minimums : Ajouter après l'objet Canvas pour écraser
                    ' I don't need to draw the bg filename
                    If m_BodyBGFilename = "" Then
                        ' Alpha fills the whole object absolutely and carries the colour
                        ' background.
                        fio.WriteString("#" & userid & "Alpha {position:absolute;left:0px;top:0px;width:100%;height:100%;" & Backgroundstyle & "}")
                    Else

                        ' Filename for Smartphones and tablets
                        Dim imageForHTML As String = GetImageFilenameForHTML()
                        Dim maxValue As Integer = 0
                        Dim minValue As Integer = 0
                        Dim diffratio As Double = 1.0

                        ' Generate resized Images
                        If imageForHTML <> "" Then
                            diffratio = GenerateSmallerImages(imageForHTML, maxValue, minValue)
                            imageForHTML = imageForHTML.Replace("\", "/")
                        End If


                        ' With an image, Alpha gets only its position here. The rule that follows
                        ' targets #userid itself, and carries only the colour when no image path
                        ' came back.
                        fio.WriteString("#" & userid & "Alpha {position:absolute;left:0px;top:0px;width:100%;height:100%;}")
                        fio.WriteString(GenerateOptionalMediaQueryString(userid, maxValue, minValue, diffratio, imageForHTML, Backgroundstyle))

                    End If

                    fio.WriteString("#" & userid & "NoAlpha {position:relative;}")
                End If

            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one #target rule: the colour style alone when there is no image, otherwise the colour
    ''' plus a centred cover background. The url names the original file, or the resized copy when a
    ''' step was chosen for a canvas that is not full width; for example, images/bg.jpg with step 2
    ''' gives url("images/bg_LMResized_2.jpg").
    ''' </summary>
    Private Function GenerateOptionalMediaQueryString(ByRef target As String, maxValue As Integer, minValue As Integer, ratio As Double, ByRef baseImageFileName As String, ByRef colorstr As String) As String
        Dim imageExt As String
        Dim reponse As String = ""


        If (baseImageFileName Is Nothing) Or (baseImageFileName = "") Then
            Return "#" & target & "{ " & colorstr & "}"
        End If

        Dim baseFilename As String
        ' The extension and the base name are split at the last dot, so the path needs an
        ' extension.
        imageExt = baseImageFileName.Substring(baseImageFileName.LastIndexOf("."))

        baseFilename = baseImageFileName.Substring(0, baseImageFileName.LastIndexOf("."))

        Dim strsuffix As String = ""

        If m_objectwrp.IsFullWidth = 0 Then
            If maxValue = 0 Then
                strsuffix = ""
            Else
                strsuffix = SIZE_STRING & maxValue
            End If
        End If
        reponse += "#" & target & "{ " & colorstr & "; background-image: url(""" & baseFilename & strsuffix & imageExt & """); background-position: center center; background-size: cover}"

        Return reponse

    End Function


    ''' <summary>
    ''' Writes the opening markup. The object div, and the _extensible div for full width outside
    ''' jQuery Mobile, are left open and closed by ExportHTMLLayoutObjectNext.
    ''' </summary>
    Public Overrides Function ExportHTMLLayoutObjectPre(fio As KernFileIO.KernFileIO, strFrameStart As String, strFrameEnd As String, alt As String, userid As String, ByRef tab As Integer) As Boolean
        If FctOverwriteExportHTMLLayoutObjectPre IsNot Nothing Then
            Return FctOverwriteExportHTMLLayoutObjectPre(Me, fio, strFrameStart, strFrameEnd, alt, userid, tab)
        Else


            If m_objectwrp.IsFullWidth And m_objectwrp.floating > 0 And Not m_kernel.isjQueryMobileVersion Then
                ' The placeholder and its _placeholder_extensible child are opened and closed
                ' here, before the object, so the placeholder CSS rules have elements to apply to.
                fio.WriteString("<div id='" & userid & "_placeholder'>")
                ' Add _placeholder_extensible div
                fio.WriteString("<div id='" & userid & "_placeholder_extensible'></div></div>")
            End If

            Dim classcontainer As String = "object-is-container"
            If m_kernel.isjQueryMobileVersion() Then
                ' jQuery Mobile mode adds a second class to the object div.
                classcontainer += " action-on-element-container"
            End If


            fio.WriteString("<div class='" & classcontainer & "' id='" & userid & "'>")

            If m_objectwrp.ChildCount() <> 0 Then
                ' Written only when there are children, matching the Alpha and NoAlpha rules that
                ' ExportCSSObject writes in that case.
                fio.WriteString("   <div id='" & userid & "Alpha'></div>")
                fio.WriteString("   <div id='" & userid & "NoAlpha'></div>")
            End If
            If m_objectwrp.IsFullWidth And Not m_kernel.isjQueryMobileVersion Then
                ' Left open here; ExportHTMLLayoutObjectNext closes it before closing the object
                ' div.
                fio.WriteString("<div class='" & classcontainer & "' id='" & userid & "_extensible'>")
            End If

            Return True
        End If
    End Function

    Public Overrides Function ExportHTMLLayoutObjectNext(fio As KernFileIO.KernFileIO, strFrameEnd As String, ByRef tab As Integer) As Boolean

        If m_kernel.isjQueryMobileVersion() Then
        End If

        ' Closes in the reverse order of ExportHTMLLayoutObjectPre: first the _extensible div
        ' under the same condition, then the object div.
        If m_objectwrp.IsFullWidth And Not m_kernel.isjQueryMobileVersion Then
            fio.WriteString("    </div>")
        End If
        fio.WriteString("</div>")

        Return True
    End Function

    ''' <summary>
    ''' Writes only in jQuery Mobile mode: the base parameter text, then a jQuery call wrapping the
    ''' object in an anchor with id userid_container, which is the element the container rule in
    ''' ExportCSSObject styles.
    ''' </summary>
    Public Overrides Function ExportToDHTML(fio As KernFileIO.KernFileIO, userid As String, strBaseParam As String) As Boolean
        Dim offsetdiv As String = ""

        If m_kernel.isjQueryMobileVersion() Then

            offsetdiv += "<a id=""" & userid & "_container"" class=""element-container LMCanvas"""

            offsetdiv += "></a>"

        End If

        ' Wrap the content
        Dim wrapDHTML As String = ""
        wrapDHTML = "$(""#" & userid & """).wrap($('" & offsetdiv & "'));"

        'Margin top and bottom
        If m_objectwrp.DockInParent <> 0 Then
            ' A docked auto-height canvas also copies the object's measured height to the wrapper
            ' when the script runs.
            If m_objectwrp.autoheight Then
                ' Case if the height is auto for children, set the height of extensible else the content would be the min height.
                wrapDHTML &= " $(""#" & userid & "_container"").height($(""#" & userid & """).height());"
            End If
        End If
        If m_kernel.isjQueryMobileVersion() Then
            fio.WriteString(strBaseParam)
            fio.WriteString(wrapDHTML)
        End If
        Return True
    End Function


#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the web-relative path of the background image, first copying the file to its export
    ''' location when it lies outside the web folder. With no image, or an extension not in
    ''' validExtensions, it returns Nothing. The VB = and &lt;&gt; operators treat Nothing as equal
    ''' to an empty string, so callers' tests against "" still hold.
    ''' </summary>
    Public Function GetImageFilenameForHTML() As String
        Dim stringreponse As String
        If m_BodyBGFilename <> "" Then

            Dim objFileInfo As FileInfo
            objFileInfo = New FileInfo(m_BodyBGFilename)

            Dim fileExt As String = objFileInfo.Extension.ToLower
            Dim imageForHTML As String = ""

            If validExtensions.Contains(fileExt) Then

                ' Take the path of the original
                If m_BodyBGFilename.IndexOf(m_kernel.WebPath) >= 0 Then
                    ' The file is already in the webpath
                    imageForHTML = m_BodyBGFilename
                    stringreponse = m_kernel.FileToRelatifPathWeb(imageForHTML)
                Else
                    ' Export without resizing the image
                    Dim val As Integer = m_kernel.GetExportName(m_BodyBGFilename, imageForHTML)

                    ' The copy runs only for return values other than 0 and 1. In every case, the
                    ' web-relative form of the export name is returned.
                    If val <> 0 And val <> 1 Then

                        objFileInfo = New FileInfo(imageForHTML)

                        ' The target folder is created first, so the copy does not meet a missing
                        ' directory.
                        System.IO.Directory.CreateDirectory(objFileInfo.DirectoryName)
                        m_kernel.FCopyCheckDate(m_BodyBGFilename, imageForHTML)

                    End If
                    stringreponse = m_kernel.FileToRelatifPathWeb(imageForHTML)

                End If
            End If

        End If

        Return stringreponse
    End Function

    ''' <summary>
    ''' Builds the CSS background declarations for the current colours and gradient: rgba colours
    ''' for the standard and vendor-prefixed gradient syntax, and #AARRGGBB colours for the old IE
    ''' filter.
    ''' </summary>
    Public Function GetBackgroundColor() As String
        Dim strColor1 As String = ""
        Dim strColor2 As String = ""
        Dim strColor3 As String = ""
        Dim strColor4 As String = ""
        Dim typeGradient As Integer


        Dim Color1Alpha As Integer ' To convert to 0 - 255
        Dim Color1R As Integer
        Dim Color1G As Integer
        Dim Color1B As Integer
        Dim Color1Area As Double

        Dim Color2Alpha As Integer ' To convert to 0 - 255
        Dim Color2R As Integer
        Dim Color2G As Integer
        Dim Color2B As Integer
        Dim Color2Area As Double

        ' Extract bg color and alpha
        m_kernel.FindColorInPalette(m_BackgroundColor1, Color1Area, Color1R, Color1G, Color1B, Color1Alpha, -1)
        m_kernel.FindColorInPalette(m_BackgroundColor2, Color2Area, Color2R, Color2G, Color2B, Color2Alpha, -1)

        ' Convert the String to rgba
        strColor1 = "rgba(" & Color1R & ", " & Color1G & ", " & Color1B & ", " & Color1Area.ToString("N3", System.Globalization.CultureInfo.InvariantCulture) & ")"
        strColor2 = "rgba(" & Color2R & ", " & Color2G & ", " & Color2B & ", " & Color2Area.ToString("N3", System.Globalization.CultureInfo.InvariantCulture) & ")"

        Dim style As String

        Dim targetColor As Drawing.Color
        Dim targetColor2 As Drawing.Color

        ' The filter puts alpha first. Area 0.5 gives Convert.ToInt32(127.5) = 128 (rounded to
        ' even), which is hex 80, followed by red, green and blue.
        targetColor = Drawing.Color.FromArgb(Convert.ToInt32(Color1Area * 255), Color1R, Color1G, Color1B)
        targetColor2 = Drawing.Color.FromArgb(Convert.ToInt32(Color2Area * 255), Color2R, Color2G, Color2B)

        strColor3 = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", targetColor.A, targetColor.R, targetColor.G, targetColor.B)
        strColor4 = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", targetColor2.A, targetColor2.R, targetColor2.G, targetColor2.B)

        typeGradient = 1
        style = ""
        ' Styles outside 0 to 4, including the radial style 5 that Draw supports, leave style
        ' empty, so the export has only the filter and no background-color.
        Select Case m_GradientStyle
            Case 0 '"Unique"
                style = ""
                ' For a single colour, the IE filter gradient uses colour 1 at both ends, which
                ' makes it flat.
                strColor2 = strColor1
                strColor4 = strColor3
            Case 1 '"Horizontal (Bidirectional)"
                style = "background-image: -ms-linear-gradient(left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -moz-linear-gradient(left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -o-linear-gradient(left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -webkit-gradient(linear, left top, right top, color-stop(0, " & strColor1 & "), color-stop(1, " & strColor2 & "));" _
                        & "background-image: -webkit-linear-gradient(left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: linear-gradient(to right, " & strColor1 & " 0%, " & strColor2 & " 100%);"
            Case 2 '"Vertical (Top-Down)"
                ' gradientType 0 is vertical for the IE filter; every other style, diagonals
                ' included, keeps 1.
                typeGradient = 0
                style = "background-image: -ms-linear-gradient(top, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -moz-linear-gradient(top, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -o-linear-gradient(top, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -webkit-gradient(linear, left top, left bottom, color-stop(0, " & strColor1 & "), color-stop(1, " & strColor2 & "));" _
                        & "background-image: -webkit-linear-gradient(top, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: linear-gradient(to bottom, " & strColor1 & " 0%, " & strColor2 & " 100%);"
            Case 3 '"Diagonal (Top-Left)"
                style = "background-image: -ms-linear-gradient(top left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -moz-linear-gradient(top left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -o-linear-gradient(top left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -webkit-gradient(linear, left top, right bottom, color-stop(0, " & strColor1 & "), color-stop(1, " & strColor2 & "));" _
                        & "background-image: -webkit-linear-gradient(top left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: linear-gradient(to bottom right, " & strColor1 & " 0%, " & strColor2 & " 100%);"
            Case 4 '("Diagonal (Bottom-Left)")
                style = "background-image: -ms-linear-gradient(bottom left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -moz-linear-gradient(bottom left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -o-linear-gradient(bottom left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: -webkit-gradient(linear, left bottom, right top, color-stop(0, " & strColor1 & "), color-stop(1, " & strColor2 & "));" _
                        & "background-image: -webkit-linear-gradient(bottom left, " & strColor1 & " 0%, " & strColor2 & " 100%);" _
                        & "background-image: linear-gradient(to top right, " & strColor1 & " 0%, " & strColor2 & " 100%);"

        End Select

        ' Check if the background is an image and override the previous background color to show the image.
        If m_BodyBGFilename <> "" Then
            ' An image replaces the IE gradient filter with AlphaImageLoader. Calling
            ' GetImageFilenameForHTML here repeats its copy to the export location.
            style += "filter:progid:DXImageTransform.Microsoft.AlphaImageLoader(src=" & Replace(GetImageFilenameForHTML(), "\", "/") & ");"

        Else

            ' fix for IE8
            style += "filter:progid:DXImageTransform.Microsoft.gradient(startColorstr=" & strColor3 & ",endColorstr=" & strColor4 & ", gradientType=" & typeGradient & ");"
        End If

        Dim simplebg As String = ""


        ' Only the single-colour style sets background-color, placed before the filter text;
        ' gradients rely on background-image alone.
        If m_GradientStyle = 0 Then
            simplebg = "background-color: " & strColor1 & "; "

        End If

        Return simplebg & " " & style

    End Function
#End Region

#Region " EXPORT TO MULTI DEVICES "

    ''' <summary>
    ''' Calls the base class writer directly, skipping both the canvas handling and any
    ''' FctOverwriteExportCSSObject delegate in ExportCSSObject.
    ''' </summary>
    Public Function BaseExportCSSObject(fio As KernFileIO.KernFileIO, strCSSObj As String, strCSSFrame As String, userid As String, zindex As Integer, visible As Boolean, x As Integer, y As Integer, w As Integer, h As Integer) As Boolean


        Return MyBase.ExportCSSObject(fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)

    End Function


#End Region

    Public Overrides Function GetPresetName() As String
        Return "Canvas"
    End Function

#Region "Determine if a link target is necessary or not"

    Public Overrides Function WantLink() As Integer
        Return 0
    End Function

#End Region

#Region "Properties"


    Public Overrides Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
        w = 0
        h = 0
    End Sub


#End Region

#Region "Galtaro Property Widget"

    Public Overrides Function GetPropertyClass() As Object
        Return Me.m_netcomclass
    End Function

    Public Overrides Sub ShowTabElement(tab As System.Windows.Forms.TabPage)
        ' A canvas shows only the position tab; the element, options, actions and roll-over tabs
        ' are hidden.
        tab.Visible = False
    End Sub

    Public Overrides Sub SetTabOptions(tab As Object)
        tab.Visible = False
    End Sub

    Public Overrides Sub SetTabActions(tab As Object)
        tab.Visible = False
    End Sub

    Public Overrides Sub SetTabRollOver(tab As Object)
        tab.Visible = False
    End Sub

    Public Overrides Sub SetTabPosition(tab As Object)
        ' tab is typed as Object, so InitTP is resolved late, at run time.
        tab.InitTP(Me.m_objectwrp, True, True, True, True, True, True, True, True, True)
        tab.Visible = True
    End Sub

#End Region

    Public Overrides Sub CopyFrom(obj As CLMManageObject)
        ' DirectCast throws InvalidCastException when obj is not an OBJCanvas. Only the colour,
        ' gradient and image fields are copied; the title and export delegates stay as they are.
        Dim source As OBJCanvas = DirectCast(obj, OBJCanvas)
        Me.m_BackgroundColor1 = source.m_BackgroundColor1
        Me.m_BackgroundColor2 = source.m_BackgroundColor2
        Me.m_GradientStyle = source.m_GradientStyle
        Me.m_BodyBGFilename = source.m_BodyBGFilename

        Me.m_BodyBGBitmapKeepRatio = source.m_BodyBGBitmapKeepRatio

    End Sub


#Region "GetBrush"

    ''' <summary>
    ''' Maps a gradient style to a GDI+ brush over the given frame: 0 solid, 1 left to right, 2 top
    ''' to bottom, 3 top-left to bottom-right, 4 bottom-left to top-right, 5 radial from the centre.
    ''' Any other value returns Nothing, and the caller disposes the brush.
    ''' </summary>
    Private Function GetBrush(GradientStyle As Integer, col1 As Color, col2 As Color, ByVal frx As Integer, ByVal fry As Integer, ByVal frw As Integer, ByVal frh As Integer) As Brush
        Dim b As Brush = Nothing
        Select Case GradientStyle
            Case 0
                b = New SolidBrush(col1)

            Case 1
                Dim p1, p2 As Point

                p1 = New Point(frx, fry)
                p2 = New Point(frx + frw, fry)

                Dim linGrBrush As LinearGradientBrush = New LinearGradientBrush(p1, p2, col1, col2)
                linGrBrush.GammaCorrection = True

                b = linGrBrush

            Case 2
                Dim p1, p2 As Point

                p1 = New Point(frx, fry)
                p2 = New Point(frx, fry + frh)

                Dim linGrBrush As LinearGradientBrush = New LinearGradientBrush(p1, p2, col1, col2)
                linGrBrush.GammaCorrection = True

                b = linGrBrush

            Case 3
                Dim p1, p2 As Point

                p1 = New Point(frx, fry)
                p2 = New Point(frx + frw, fry + frh)

                Dim linGrBrush As LinearGradientBrush = New LinearGradientBrush(p1, p2, col1, col2)
                linGrBrush.GammaCorrection = True

                b = linGrBrush

            Case 4
                Dim p1, p2 As Point

                p1 = New Point(frx, fry + frh)
                p2 = New Point(frx + frw, fry)

                Dim linGrBrush As LinearGradientBrush = New LinearGradientBrush(p1, p2, col1, col2)
                linGrBrush.GammaCorrection = True

                b = linGrBrush

            Case 5
                Dim wayPath As GraphicsPath = New GraphicsPath()
                Dim centerPoint As PointF
                Dim maxdist As Double

                ' The circle's radius is half the frame diagonal, so it covers every corner. For a
                ' 400 × 300 frame, maxdist is √(40000 + 22500) = 250, giving a 500 × 500 circle
                ' drawn from the frame's top-left.
                maxdist = System.Math.Sqrt(frw * frw / 4.0 + frh * frh / 4.0)
                wayPath.AddEllipse(New Rectangle(frx, fry, Int(2 * maxdist), Int(2 * maxdist)))
                Dim pthGrBrush As PathGradientBrush = New PathGradientBrush(wayPath)
                ' Set the color at the center of the path.
                pthGrBrush.CenterColor = col1

                ' Set the color along the entire boundary
                ' of the path.
                Dim colors() As Color = {col2}
                pthGrBrush.SurroundColors = colors

                centerPoint = pthGrBrush.CenterPoint
                centerPoint.X = frx + maxdist
                centerPoint.Y = fry + maxdist

                ' The centre is first set to the circle's centre. The brush is then shifted by
                ' (200 − 250, 150 − 250) = (−50, −100) in that example, which moves the circle's
                ' centre onto the frame's centre.
                pthGrBrush.CenterPoint = centerPoint
                centerPoint.X = Int(frw / 2.0 - maxdist)
                centerPoint.Y = Int(frh / 2.0 - maxdist)

                pthGrBrush.TranslateTransform(centerPoint.X, centerPoint.Y)
                b = pthGrBrush


        End Select
        Return b
    End Function

#End Region



#Region "Anchors"

    ' This function is used to know which anchor to display
    ' Set to false if the anchor is not necessary
    Public Overrides Sub GetAnchorFlags(ByRef bMove As Boolean, ByRef bForceProportional As Boolean, ByRef bLeft As Boolean, ByRef bTop As Boolean, ByRef bRight As Boolean, ByRef bBottom As Boolean)
        MyBase.GetAnchorFlags(bMove, bForceProportional, bLeft, bTop, bRight, bBottom)
    End Sub

#End Region

    ''' <summary>
    ''' Applies a JSON property bag after the base class has applied it. Each key is used only when
    ''' present and not the literal NULL, and the image path is made absolute with backslash
    ''' separators. Any exception silently ends the updates, keeping the values already applied.
    ''' </summary>
    Protected Overrides Sub ApplyPropertyBagToObject(ByRef jsonDataContent As JsonData)
        MyBase.ApplyPropertyBagToObject(jsonDataContent)

        Try
            If jsonDataContent.ContainsKey("BackgroundColor1") = True Then
                Dim s As String = CType(jsonDataContent("BackgroundColor1"), String)
                If s <> "NULL" Then
                    m_BackgroundColor1 = CType(jsonDataContent("BackgroundColor1"), String)
                End If
            End If
            If jsonDataContent.ContainsKey("BackgroundColor2") = True Then
                Dim s As String = CType(jsonDataContent("BackgroundColor2"), String)
                If s <> "NULL" Then
                    m_BackgroundColor2 = CType(jsonDataContent("BackgroundColor2"), String)
                End If
            End If
            If jsonDataContent.ContainsKey("DivBgImg") = True Then
                Dim s As String = CType(jsonDataContent("DivBgImg"), String)
                If s <> "NULL" Then
                    m_BodyBGFilename = m_kernel.FileToAbsolutePath(CType(jsonDataContent("DivBgImg"), String))
                    m_BodyBGFilename = m_BodyBGFilename.Replace("/", "\")
                End If
            End If
        Catch
        End Try

    End Sub
End Class
