''' <summary>What the host does before it hands an object to the plug-in: a page, its web folder and a palette.</summary>
Module TestHost
    Function NewKernel() As CLMKernel
        ' Each kernel gets its own random temp folder with a web subfolder, so tests that copy or
        ' write files do not share state.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "web"))
        Dim k As New CLMKernel With {.PageFile = IO.Path.Combine(dir, "page.pag"), .WebPath = IO.Path.Combine(dir, "web"), .HTMLFile = IO.Path.Combine(dir, "web", "page.html")}
        ' Every list starts with these two palette entries. Several tests replace or remove one of
        ' them before building a list.
        k.Palette("GlobalRollover") = {0.5, 255, 0, 0, 50}
        k.Palette("GlobalSelect") = {1, 200, 50, 50, 95}
        Return k
    End Function

    Function NewList(ByVal k As CLMKernel, Optional ByVal name As String = "list1") As OBJjQListview
        Dim o As New OBJjQListview()
        ' The object is given the kernel, its name and the plug-in file, which
        ' HostQueriesAndListCalls reads back through ObjectName and GetKernel.
        o.Init(New CLMObject(k, name, "LMjQListview.dll"))
        Return o
    End Function

    ''' <summary>
    ''' Appends a row at the end and sets its caption and type. The type defaults to an ordinary
    ''' item.
    ''' </summary>
    Function Item(ByVal o As OBJjQListview, ByVal caption As String, Optional ByVal type As UCItemEditor.ITEM_TYPE = UCItemEditor.ITEM_TYPE.ITEM) As jQListItem
        Dim li As jQListItem = Nothing
        o.AppendListItem(li)
        li.m_caption = caption
        li.m_itemType = type
        Return li
    End Function
End Module
