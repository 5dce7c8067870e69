''' <summary>Jobs 8–9: the settings panel as ShowTabElement opens it. The panel tests run in one collection, since the panel cache and the tree root are shared.</summary>
<Collection("panel")>
Public Class PanelTests
    ''' <summary>The host has one kernel, and the cached panel keeps the one it was built with.</summary>
    Friend Shared ReadOnly k As CLMKernel = NewKernel()

    ''' <summary>
    ''' The form is shown before ShowTabElement runs. The panel then sits as the first control on
    ''' the tab page.
    ''' </summary>
    Friend Shared Function OpenPanel(ByVal o As OBJjQListview) As TabjQListview
        Dim tab As New TabPage()
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        tabs.TabPages.Add(tab)
        Dim f As New Form With {.ClientSize = New Size(320, 700)}
        f.Controls.Add(tabs)
        f.Show()
        o.ShowTabElement(tab)
        Return DirectCast(tab.Controls(0), TabjQListview)
    End Function

    ''' <summary>
    ''' KeyDown cannot be raised from outside a control, so the protected OnKeyDown is called
    ''' through reflection.
    ''' </summary>
    Friend Shared Sub PressKey(ByVal c As Control, ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New KeyEventArgs(key)})
    End Sub

    <Fact>
    Public Sub OpeningThePanelShowsTheObjectsOptionsAndRows()
        ' Clearing the panel cache makes this test build a fresh panel rather than reuse one from
        ' another test.
        KernelManageObject.CLMManageObject.m_tabelems.Clear()
        Dim o As OBJjQListview = NewList(k)
        o.m_splitbutton = True
        o.m_searchQ = "Find"
        Dim undo As Integer = k.UndoCount
        Dim p As TabjQListview = OpenPanel(o)
        Assert.True(p.CheckSplit.Checked And p.CheckRoundedCorners.Checked And Not p.CheckSearch.Checked)
        Assert.Equal("Find", p.txtSearchQ.Text)
        Assert.Equal({"GlobalRollover", "GlobalSelect"}, {p.UCStyleCSS1.Couleur, p.UCStyleCSS2.Couleur})
        ' The tree root holds the three rows plus one trailing blank entry, which the next test
        ' lists.
        Assert.Equal(4, UCItemEditor.MIstruct.root.children.Count)
        ' Opening the panel adds no undo steps.
        Assert.Equal(undo, k.UndoCount)
    End Sub

    <Fact>
    Public Sub TheCachedPanelIsResetForTheNextObject()
        Dim first As OBJjQListview = NewList(k)
        Dim p As TabjQListview = OpenPanel(first)
        ' Selecting a row enables the properties pane. Opening the panel for the next object must
        ' disable it again.
        EditorTests.ClickRow(DirectCast(UCItemEditor.MIstruct.root.children(2), UCItemEditor.MIstruct), 10)
        Assert.True(p.panProps.Enabled)
        Dim second As OBJjQListview = NewList(k, "list2")
        second.RemoveListItem(0)
        second.m_auto_categorie = True
        Assert.Same(p, OpenPanel(second))
        Dim rows As New List(Of String)
        For Each mi As UCItemEditor.MIstruct In UCItemEditor.MIstruct.root.children
            rows.Add(mi.m_itemID)
        Next
        ' The reused panel shows only the second list's rows, whose category was removed, followed
        ' by the blank entry.
        Assert.Equal({"Item1", "Item2", ""}, rows)
        Assert.True(p.CheckAutoCats.Checked)
        Assert.False(p.panProps.Enabled)
        p.CheckNumberedItems.Checked = True
        ' A change in the reused panel goes to the second object only.
        Assert.True(second.m_numberedItems)
        Assert.False(first.m_numberedItems)
    End Sub

    <Fact>
    Public Sub AutomaticCategoriesDisableAutomaticBubblesAndEnterCommitsThePlaceholder()
        Dim o As OBJjQListview = NewList(k)
        Dim p As TabjQListview = OpenPanel(o)
        Dim html As String = "", undo As Integer = k.UndoCount
        AddHandler k.Rendered, Sub(n, css, h) html = h
        ' Checking automatic categories sets the field, disables automatic bubbles and renders
        ' again with autodividers.
        p.CheckAutoCats.Checked = True
        Assert.True(o.m_auto_categorie)
        Assert.False(p.CheckAutoBubbles.Enabled)
        Assert.Contains("data-autodividers=""true""", html)
        p.CheckAutoCats.Checked = False
        Assert.True(p.CheckAutoBubbles.Enabled)
        p.txtSearchQ.Text = "Find a row"
        PressKey(p.txtSearchQ, Keys.Enter)
        Assert.Equal("Find a row", o.m_searchQ)
        ' Three undo steps are counted across the two checkbox changes and the Enter commit.
        Assert.Equal(undo + 3, k.UndoCount)
    End Sub
End Class
