' Stand-in for the host program (the web-page designer): the object protocol that a plug-in
' object overrides. The host calls these members; here they do what the plug-in needs of them.

Namespace KernelManageObject
    Public Class CLMManageObject
        ''' <summary>One settings panel per plug-in dll name, shared by every object.</summary>
        Public Shared m_tabelems As New Dictionary(Of String, Object)

        Public m_kernel As LMHypKernelWrp11.CLMKernel
        Public m_privateobjectwrp As Object
        Public m_netcomclass As Object
        Public SupportsApparition As Boolean
        Public SupportsFrame As Boolean
        Public m_doDraw As Boolean = True

        Public Overridable Sub Init(ByVal objet As Object)
            m_privateobjectwrp = objet
            DirectCast(objet, LMHypKernelWrp11.CLMObject).GetKernel(m_kernel)
        End Sub

        Public Overridable ReadOnly Property ObjectName() As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
            Return True
        End Function
        Public Overridable Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
            Return True
        End Function
        Public Overridable Function SetPageMarkerTag() As String
            Return ""
        End Function
        Public Overridable Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
            Return True
        End Function
        Public Overridable Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
            Return True
        End Function
        Public Overridable Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
            Return True
        End Function
        Public Overridable Function GetPresetName() As String
            Return ""
        End Function
        Public Overridable Function GetPropertyClass() As Object
            Return Nothing
        End Function
        Public Overridable Sub GetAnchorFlags(ByRef bMove As Boolean, ByRef bForceProportional As Boolean, ByRef bLeft As Boolean, ByRef bTop As Boolean, ByRef bRight As Boolean, ByRef bBottom As Boolean)
        End Sub
        Public Overridable Sub ShowTabElement(ByVal tab As TabPage)
        End Sub
        Public Overridable Sub SetTabOptions(ByVal tab As Object)
        End Sub
        Public Overridable Sub SetTabActions(ByVal tab As Object)
        End Sub
        Public Overridable Sub SetTabPosition(ByVal tab As Object)
        End Sub
        Public Overridable Sub CopyFrom(ByVal obj As CLMManageObject)
        End Sub
        Public Overridable Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
        End Sub
        Public Overridable Function WantLink() As Integer
            Return 0
        End Function
        Public Overridable Function WantDefaultMouseEvents() As Boolean
            Return True
        End Function
        Public Overridable Function WantDefaultVisualActions() As Boolean
            Return True
        End Function
        Public Overridable Function WantDefaultControlBarActions() As Boolean
            Return True
        End Function
    End Class
End Namespace

Namespace LMWebCreatorKernelRes11
    Public Class CLMManageObjectSnap
        Inherits KernelManageObject.CLMManageObject

        Protected Overridable Function AutoHeightCSS() As Boolean
            Return False
        End Function
        Protected Overridable Function BuildCSSString(Optional ByVal str As String = "") As String
            Return ""
        End Function
        Protected Overridable Function BuildHTMLString(Optional ByVal rgbString As String = "") As String
            Return ""
        End Function

        ''' <summary>The host's renderer: hands the object's CSS and HTML, in a white box, to the host.</summary>
        Public Sub ReGenerate()
            If Not m_doDraw Then Return
            m_kernel.Render(ObjectName, BuildCSSString(), "<div style=""background-color: #FFFFFF"">" & BuildHTMLString("#FFFFFF"))
        End Sub

        ''' <summary>
        ''' Sets each property in the rule "selector { name: value; … }", or takes it out when its
        ''' value is Nothing. The frame's rule is the host's own and is left as it is.
        ''' </summary>
        Protected Function updateStrCSSObj(ByVal strCSSObj As String, ByVal props As Dictionary(Of String, String), ByVal frameProps As Dictionary(Of String, String)) As String
            For Each p As KeyValuePair(Of String, String) In props
                strCSSObj = Regex.Replace(strCSSObj, "(?<=[{;]\s*)" & Regex.Escape(p.Key) & "\s*:[^;}]*;?\s*", "")
                If p.Value IsNot Nothing Then
                    Dim i As Integer = strCSSObj.LastIndexOf("}"c)
                    strCSSObj = strCSSObj.Insert(i, p.Key & ": " & p.Value & "; ")
                End If
            Next
            Return strCSSObj
        End Function
    End Class
End Namespace
