''' <summary>The object's property class, which the host takes through GetPropertyClass.</summary>
Public Class jQListviewPropertyClass
    Public m_objectwrp As LMHypKernelWrp11.CLMObject
    Public m_jQListview As OBJjQListview

    Public Sub New(ByVal objectwrp As LMHypKernelWrp11.CLMObject, ByVal listview As OBJjQListview)
        m_objectwrp = objectwrp
        m_jQListview = listview
    End Sub
End Class
