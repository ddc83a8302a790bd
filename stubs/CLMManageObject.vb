' Stand-in for the host's plug-in SDK: the base class of the page objects that plug-ins provide.
Imports System.Drawing
Imports LitJson

Namespace KernelManageObject

    Public MustInherit Class CLMManageObject

        ' The host's wrapper of the block (LMHypKernelWrp10.CLMObject).
        Public m_privateobjectwrp As Object
        Public SupportsApparition As Boolean

        Public Shared ReadOnly validExtensions As String() = {".jpg", ".jpeg", ".png", ".gif"}

        Public MustOverride Sub Init(objet As Object)
        Public MustOverride ReadOnly Property ObjectName As String
        Public MustOverride Function GetInfo() As String
        Public MustOverride Function Load(fio As KernFileIO.KernFileIO) As Boolean
        Public MustOverride Function Save(fio As KernFileIO.KernFileIO) As Boolean
        Public MustOverride Function SetPageMarkerTag() As String
        Public MustOverride Sub PreSave()
        Public MustOverride Sub Draw(graf As Graphics, xi As Integer, yi As Integer, wi As Integer, hi As Integer)
        Public MustOverride Sub DrawThumbnail(graf As Graphics, wi As Integer, hi As Integer)
        Public MustOverride Function ExportHTMLLayoutObjectPre(fio As KernFileIO.KernFileIO, strFrameStart As String, strFrameEnd As String, alt As String, userid As String, ByRef tab As Integer) As Boolean
        Public MustOverride Function ExportHTMLLayoutObjectNext(fio As KernFileIO.KernFileIO, strFrameEnd As String, ByRef tab As Integer) As Boolean
        Public MustOverride Function ExportToDHTML(fio As KernFileIO.KernFileIO, userid As String, strBaseParam As String) As Boolean
        Public MustOverride Function GetPresetName() As String
        Public MustOverride Function WantLink() As Integer
        Public MustOverride Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
        Public MustOverride Function GetPropertyClass() As Object
        Public MustOverride Sub ShowTabElement(tab As System.Windows.Forms.TabPage)
        Public MustOverride Sub SetTabOptions(tab As Object)
        Public MustOverride Sub SetTabActions(tab As Object)
        Public MustOverride Sub SetTabRollOver(tab As Object)
        Public MustOverride Sub SetTabPosition(tab As Object)
        Public MustOverride Sub CopyFrom(obj As CLMManageObject)

        ' Writes the block's rule, then the frame's rule when there is one.
        Public Overridable Function ExportCSSObject(fio As KernFileIO.KernFileIO, strCSSObj As String, strCSSFrame As String, userid As String, zindex As Integer, visible As Boolean, x As Integer, y As Integer, w As Integer, h As Integer) As Boolean
            fio.WriteString(strCSSObj)
            If strCSSFrame <> "" Then
                fio.WriteString(strCSSFrame)
            End If
            Return True
        End Function

        ' Which anchors the editor shows on the block: all of them.
        Public Overridable Sub GetAnchorFlags(ByRef bMove As Boolean, ByRef bForceProportional As Boolean, ByRef bLeft As Boolean, ByRef bTop As Boolean, ByRef bRight As Boolean, ByRef bBottom As Boolean)
            bMove = True
            bForceProportional = True
            bLeft = True
            bTop = True
            bRight = True
            bBottom = True
        End Sub

        ' The host hands in the property bag that its panel edited, as JSON.
        Public Sub ApplyPropertyBag(json As String)
            ApplyPropertyBagToObject(JsonMapper.ToObject(json))
        End Sub

        Protected Overridable Sub ApplyPropertyBagToObject(ByRef jsonDataContent As JsonData)
        End Sub

        Private ReadOnly Property Wrapper As LMHypKernelWrp10.CLMObject
            Get
                Return DirectCast(m_privateobjectwrp, LMHypKernelWrp10.CLMObject)
            End Get
        End Property

        Public Sub GetPadding(ByRef left As Integer, ByRef top As Integer, ByRef right As Integer, ByRef bottom As Integer)
            left = Wrapper.padding_left
            top = Wrapper.padding_top
            right = Wrapper.padding_right
            bottom = Wrapper.padding_bottom
        End Sub

        Public Sub GetMargin(ByRef left As Integer, ByRef top As Integer, ByRef right As Integer, ByRef bottom As Integer)
            left = Wrapper.margin_left
            top = Wrapper.margin_top
            right = Wrapper.margin_right
            bottom = Wrapper.margin_bottom
        End Sub

        Public Function GetPaddingCSSString() As String
            Return "padding-left:" & Wrapper.padding_left & "px;padding-top:" & Wrapper.padding_top & "px;padding-right:" & Wrapper.padding_right & "px;padding-bottom:" & Wrapper.padding_bottom & "px;"
        End Function

        ' The value of exactly that property in a rule such as "#c1{width:500px;}"; Nothing when
        ' absent.
        Public Function getCSSValFromStrCSSObj(rule As String, name As String) As String
            For Each declaration As String In CSSDeclarations(rule)
                Dim colon As Integer = declaration.IndexOf(":")
                If colon > 0 AndAlso declaration.Substring(0, colon).Trim() = name Then
                    Return declaration.Substring(colon + 1).Trim()
                End If
            Next
            Return Nothing
        End Function

        ' Sets each property, replacing its value or adding it before "}"; a value of Nothing
        ' removes the property.
        Public Function updateStrCSSObj(rule As String, values As Dictionary(Of String, String), other As Object) As String
            Dim declarations As New List(Of String)
            Dim seen As New HashSet(Of String)
            For Each declaration As String In CSSDeclarations(rule)
                Dim name As String = declaration.Split(":"c)(0).Trim()
                seen.Add(name)
                If Not values.ContainsKey(name) Then
                    declarations.Add(declaration)
                ElseIf values(name) IsNot Nothing Then
                    declarations.Add(name & ":" & values(name))
                End If
            Next
            For Each pair As KeyValuePair(Of String, String) In values
                If pair.Value IsNot Nothing And Not seen.Contains(pair.Key) Then
                    declarations.Add(pair.Key & ":" & pair.Value)
                End If
            Next
            Return rule.Substring(0, rule.IndexOf("{") + 1) & String.Join(";", declarations) & ";" & rule.Substring(rule.LastIndexOf("}"))
        End Function

        Private Shared Function CSSDeclarations(rule As String) As List(Of String)
            Dim body As String = rule.Substring(rule.IndexOf("{") + 1, rule.LastIndexOf("}") - rule.IndexOf("{") - 1)
            Return body.Split(";"c).Where(Function(d) d.Trim() <> "").ToList()
        End Function

    End Class

End Namespace
