' Stand-in for the host's plug-in SDK: the editor's wrapper of one block on a page.
Namespace LMHypKernelWrp10

    Public Class CLMObject

        Private ReadOnly m_kernel As CLMKernel

        Public Sub New(kernel As CLMKernel)
            m_kernel = kernel
        End Sub

        Public Sub GetKernel(ByRef kernel As CLMKernel)
            kernel = m_kernel
        End Sub

        Public Property objectname As String = ""
        Public Property w As Integer
        Public Property h As Integer
        Public Property floating As Integer
        Public Property display As Integer
        Public Property autoheight As Boolean
        Public Property min_height As Integer
        Public Property IsCanBeParent As Boolean
        Public Property IsDockInParentAllowed As Boolean
        Public Property HasAutoHeight As Boolean
        Public Property IsFullWidth As Boolean
        Public Property IsChildsAlign As Integer
        Public Property DockInParent As Boolean
        Public Property YRelativeToPage As Integer
        Public Property padding_left As Integer
        Public Property padding_top As Integer
        Public Property padding_right As Integer
        Public Property padding_bottom As Integer
        Public Property margin_left As Integer
        Public Property margin_top As Integer
        Public Property margin_right As Integer
        Public Property margin_bottom As Integer
        ' How many child blocks the host put in this one.
        Public Property ChildCount As Integer

    End Class

End Namespace
