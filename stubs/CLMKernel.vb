' Stand-in for the host's plug-in SDK: the editor's kernel for one open project.
Imports System.IO

Namespace LMHypKernelWrp10

    Public Class CLMKernel

        ' Set by the host: the project folder, the export folder, the open page and its version,
        ' and whether the site is a mobile (jQuery Mobile) one.
        Public ProjectPath As String = ""
        Public WebPath As String = ""
        Public CurrentPageFilename As String = ""
        Public CurPageVersion As String = "10.1.0.14"
        Public IsMobileSite As Boolean = False

        Public Function GetCurPageVersion() As Double
            Return VersionStringToDouble(CurPageVersion)
        End Function

        ' "a.b.c.d" to a number in version order, each part below 1000.
        Public Function VersionStringToDouble(version As String) As Double
            Dim result As Double = 0
            For Each part As String In version.Split("."c)
                result = result * 1000 + CDbl(part)
            Next
            Return result
        End Function

        Public Function isjQueryMobileVersion() As Boolean
            Return IsMobileSite
        End Function

        Public Function GetCurrentPageFilename() As String
            Return CurrentPageFilename
        End Function

        Public Function FileToAbsolutePath(file As String) As String
            Return Path.Combine(ProjectPath, file)
        End Function

        Public Function FileToRelatifPath(file As String) As String
            Return RelativeTo(ProjectPath, file)
        End Function

        Public Function FileToRelatifPathWeb(file As String) As String
            Return RelativeTo(WebPath, file)
        End Function

        Private Shared Function Inside(folder As String, file As String) As Boolean
            Return folder <> "" AndAlso file.StartsWith(folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
        End Function

        Private Shared Function RelativeTo(folder As String, file As String) As String
            If Inside(folder, file) Then
                Return file.Substring(folder.TrimEnd(Path.DirectorySeparatorChar).Length + 1)
            End If
            Return file
        End Function

        ' Copies a file that lies outside the project into the project's subfolder and points
        ' file at the copy.
        Public Sub ImportFileToProject(ByRef file As String, folder As String)
            If Inside(ProjectPath, file) Then
                Return
            End If
            Dim target As String = Path.Combine(ProjectPath, folder, Path.GetFileName(file))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            System.IO.File.Copy(file, target, True)
            file = target
        End Sub

        Public Function CheckFile(file As String, line As Integer, mode As Integer, page As String, objectName As String, message As String) As Boolean
            If System.IO.File.Exists(file) Then
                Return True
            End If
            Console.Error.WriteLine(message & " (" & page & ", " & objectName & "): " & file)
            Return False
        End Function

        ' Parses "ARGB:AARRGGBB"; area is the alpha as a fraction of 255.
        Public Sub FindColorInPalette(colour As String, ByRef area As Double, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer, ByRef a As Integer, index As Integer)
            Dim argb As String = colour.Substring(colour.IndexOf(":") + 1)
            a = Convert.ToInt32(argb.Substring(0, 2), 16)
            r = Convert.ToInt32(argb.Substring(2, 2), 16)
            g = Convert.ToInt32(argb.Substring(4, 2), 16)
            b = Convert.ToInt32(argb.Substring(6, 2), 16)
            area = a / 255.0
        End Sub

        ' The file's copy in the export folder: 0 when the file is missing, 1 when nothing needs
        ' copying, 2 when the copy must be made.
        Public Function GetExportName(file As String, ByRef exportName As String) As Integer
            If Not System.IO.File.Exists(file) Then
                Return 0
            End If
            If Inside(WebPath, file) Then
                exportName = file
                Return 1
            End If
            exportName = Path.Combine(WebPath, "images", Path.GetFileName(file))
            Return 2
        End Function

        Public Sub FCopyCheckDate(source As String, target As String)
            If Not System.IO.File.Exists(target) OrElse System.IO.File.GetLastWriteTimeUtc(target) < System.IO.File.GetLastWriteTimeUtc(source) Then
                System.IO.File.Copy(source, target, True)
            End If
        End Sub

    End Class

End Namespace
