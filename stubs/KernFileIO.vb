' Stand-in for the host's plug-in SDK: the page or export file that the editor hands a plug-in.
Imports System.IO

Namespace KernFileIO

    Public Class KernFileIO

        Private ReadOnly m_writer As TextWriter
        Private ReadOnly m_reader As TextReader

        ' Saving or exporting.
        Public Sub New(writer As TextWriter)
            m_writer = writer
        End Sub

        ' Loading.
        Public Sub New(reader As TextReader)
            m_reader = reader
        End Sub

        Public Sub WriteString(s As String)
            m_writer.WriteLine(s)
        End Sub

        ' Reads the next line; Nothing at the end of the file.
        Public Sub LoadStringW(ByRef s As String)
            s = m_reader.ReadLine()
        End Sub

    End Class

End Namespace
