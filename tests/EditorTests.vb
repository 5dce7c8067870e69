''' <summary>Jobs 10–11: the item tree editor and the item panel, with the pointer where a user puts it.</summary>
<Collection("panel")>
Public Class EditorTests

    ''' <summary>
    ''' Calls a protected On… method of Control through reflection, which fires the control's events
    ''' as real mouse or drag input would. Invoke dispatches virtually, so an override in the
    ''' panel's own class runs too.
    ''' </summary>
    Private Shared Sub Raise(ByVal c As Control, ByVal method As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>Presses and releases the left button x pixels into the row.</summary>
    Friend Shared Sub ClickRow(ByVal mi As UCItemEditor.MIstruct, ByVal x As Integer)
        ' The system pointer is also moved to the same point, so handlers that read
        ' Cursor.Position instead of the event's X and Y see where the click landed. y is always
        ' 5.
        Cursor.Position = mi.m_panel.PointToScreen(New Point(x, 5))
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, 5, 0)
        Raise(mi.m_panel, "OnMouseDown", e)
        Raise(mi.m_panel, "OnMouseUp", e)
    End Sub

    Private Shared Function Row(ByVal i As Integer) As UCItemEditor.MIstruct
        ' Row i is the root's child i + 1, so the root's first child is never reached through Row.
        Return DirectCast(UCItemEditor.MIstruct.root.children(i + 1), UCItemEditor.MIstruct)
    End Function

    Private Shared Function Captions(ByVal o As OBJjQListview) As String
        Dim s As New List(Of String)
        For i As Integer = 0 To o.GetListItemCount() - 1
            s.Add(o.GetListItem(i).m_caption)
        Next
        Return String.Join(",", s)
    End Function

    Private Shared Function DragOnto(ByVal target As UCItemEditor.MIstruct, ByVal id As String, ByVal method As String) As DragDropEffects
        ' The row id travels as plain text, with Move allowed and Effect starting at None. The
        ' returned Effect is whatever the handler set, so None means the target refused the drag.
        Dim e As New DragEventArgs(New DataObject(DataFormats.Text, id), 0, 0, 0, DragDropEffects.Move, DragDropEffects.None)
        Raise(target.m_panel, method, e)
        Return e.Effect
    End Function

    <Fact>
    Public Sub TreeEditorAddsDeletesAndMovesRows()
        Dim o As OBJjQListview = NewList(PanelTests.k)
        Dim p As TabjQListview = PanelTests.OpenPanel(o)
        ClickRow(Row(3), 10)
        Assert.Equal("Item3", Row(3).m_itemID)
        ' A click 10 pixels from the right edge is expected to make row 4 a category. The list
        ' then ends with the captions Item and Category.
        ClickRow(Row(4), Row(4).m_panel.Width - 10)
        Assert.Equal(UCItemEditor.ITEM_TYPE.CATEGORY, Row(4).m_jQListItem.m_itemType)
        Assert.Equal("Category1,Item1,Item2,Item,Category", Captions(o))
        ' A click 9 pixels from the right edge of row 1 is expected to delete it: Item1 drops out
        ' of the captions.
        ClickRow(Row(1), Row(1).m_panel.Width - 9)
        Assert.Equal("Category1,Item2,Item,Category", Captions(o))
        ' The row with id Category2 is the one captioned Category. Dropping it on row 0 moves it
        ' to the front.
        Assert.Equal(DragDropEffects.Move, DragOnto(Row(0), "Category2", "OnDragEnter"))
        DragOnto(Row(0), "Category2", "OnDragDrop")
        Assert.Equal("Category,Category1,Item2,Item", Captions(o))
        ' Text that names no row leaves the order unchanged.
        DragOnto(Row(0), "text from another program", "OnDragDrop")
        Assert.Equal("Category,Category1,Item2,Item", Captions(o))
    End Sub

    <Fact>
    Public Sub ItemPanelEditsTheSelectedRow()
        Dim o As OBJjQListview = NewList(PanelTests.k)
        ' The link is set before the panel opens, so the panel starts out showing an existing link
        ' that it later deletes.
        o.GetListItem(1).m_branchLeft.LinkTo = "http://x.org"
        Dim p As TabjQListview = PanelTests.OpenPanel(o)
        ClickRow(Row(1), 10)
        Assert.Equal("Item1", p.txtCaption.Text)
        Assert.True(p.panProps.Enabled)
        p.txtCaption.Text = "First row"
        PanelTests.PressKey(p.txtCaption, Keys.Enter)
        p.CheckBubbleVisible.Checked = True
        p.txtBubbleCount.Text = "7"
        PanelTests.PressKey(p.txtBubbleCount, Keys.Enter)
        ' An empty bubble count is not taken: the box goes back to 7 and the item keeps 7.
        p.txtBubbleCount.Text = ""
        PanelTests.PressKey(p.txtBubbleCount, Keys.Enter)
        Assert.Equal("7", p.txtBubbleCount.Text)
        p.butLinkLeftDelete.PerformClick()
        Dim li As jQListItem = o.GetListItem(1)
        ' CStr turns the Boolean and the Integer into "True" and "7", so all four fields compare
        ' as one string array.
        Assert.Equal({"First row", "True", "7", ""}, {li.m_caption, CStr(li.m_bubbleVisible), CStr(li.m_bubbleCount), li.m_branchLeft.LinkTo})
        Assert.Equal("", p.txtLinkLeft.Text)
        ' PanelSplit stays hidden here. LinkBoxShowsMailAnchorsAndGadgets sets m_splitbutton and
        ' expects it to be shown.
        Assert.False(p.PanelSplit.Visible)
    End Sub

    <Fact>
    Public Sub CommitWritesChildrenAfterTheirParentAndSkipsPlaceholders()
        Dim o As OBJjQListview = NewList(PanelTests.k)
        PanelTests.OpenPanel(o)
        ' The editor is taken as the row panel's grandparent, because row panels sit in a
        ' container inside the editor.
        Dim editor As UCItemEditor = Row(0).m_panel.Parent.Parent
        Dim child As New jQListItem(PanelTests.k, UCItemEditor.ITEM_TYPE.ITEM, "Child")
        ' A second child with no list item stands for a placeholder row. The commit is expected to
        ' write Child right after Category1 and to leave the placeholder out.
        Row(0).children.Add(New UCItemEditor.MIstruct(editor, editor.panDraw, Row(0), child))
        Row(0).children.Add(New UCItemEditor.MIstruct(editor, editor.panDraw, Row(0), Nothing))
        editor.CommitItemsToListLisview()
        Assert.Equal("Category1,Child,Item1,Item2", Captions(o))
        ' Dragging Category1 onto its own child, or onto itself, is expected to be refused.
        Assert.Equal(DragDropEffects.None, DragOnto(DirectCast(Row(0).children(1), UCItemEditor.MIstruct), "Category1", "OnDragEnter"))
        Assert.Equal(DragDropEffects.None, DragOnto(Row(0), "Category1", "OnDragEnter"))
    End Sub

    <Fact>
    Public Sub LinkBoxShowsMailAnchorsAndGadgets()
        ' PanelTests.k is shared by the tests of the panel collection, which xUnit runs one at a
        ' time. Gadget 5 stays in that shared kernel after this test.
        PanelTests.k.Gadgets(5) = "Map"
        Dim o As OBJjQListview = NewList(PanelTests.k)
        o.GetListItem(1).m_branchLeft.LinkTo = "mailto:a@b.c"
        o.GetListItem(1).m_branchRight.LinkTo = "#"
        o.GetListItem(2).m_branchLeft.LinkTo = "/site/org_menu.PAG"
        ' The page link and its parameter are expected joined in the box, with the extension's
        ' case kept: /site/org_menu.PAG#anchor_58.
        o.GetListItem(2).m_branchLeft.Parameter = "#anchor_58"
        o.m_splitbutton = True
        ' A GADGET link with GadgetID 5 is expected to show as GADGET followed by the name that
        ' the kernel's gadget list gives for 5, which is Map.
        o.GetListItem(2).m_branchRight.LinkTo = "GADGET"
        o.GetListItem(2).m_branchRight.GadgetID = 5
        Dim p As TabjQListview = PanelTests.OpenPanel(o)
        ClickRow(Row(1), 10)
        Assert.Equal({"mailto:a@b.c", "#"}, {p.txtLinkLeft.Text, p.txtLinkRight.Text})
        ClickRow(Row(2), 10)
        Assert.Equal({"/site/org_menu.PAG#anchor_58", "GADGET : Map"}, {p.txtLinkLeft.Text, p.txtLinkRight.Text})
        Assert.True(p.PanelSplit.Visible)
    End Sub
End Class
