''' <summary>
''' The canvas's properties as the host's property panel shows and sets them.
''' </summary>
Public Class CanvasPropertyClass

    Private m_objectwrp As LMHypKernelWrp10.CLMObject
    Private m_canvas As OBJCanvas

    Public Sub New(objectwrp As LMHypKernelWrp10.CLMObject, canvas As OBJCanvas)
        m_objectwrp = objectwrp
        m_canvas = canvas
    End Sub

    ' "ARGB:AARRGGBB"
    Public Property BackgroundColor1 As String
        Get
            Return m_canvas.m_BackgroundColor1
        End Get
        Set(value As String)
            m_canvas.m_BackgroundColor1 = value
        End Set
    End Property

    Public Property BackgroundColor2 As String
        Get
            Return m_canvas.m_BackgroundColor2
        End Get
        Set(value As String)
            m_canvas.m_BackgroundColor2 = value
        End Set
    End Property

    ' The background image's file, "" for none.
    Public Property DivBgImg As String
        Get
            Return m_canvas.m_BodyBGFilename
        End Get
        Set(value As String)
            m_canvas.m_BodyBGFilename = value
        End Set
    End Property

    ' 0 solid, 1 horizontal, 2 vertical, 3 and 4 diagonal, 5 radial.
    Public Property GradientStyle As Integer
        Get
            Return m_canvas.m_GradientStyle
        End Get
        Set(value As Integer)
            m_canvas.m_GradientStyle = value
        End Set
    End Property

End Class
