''' <summary>
''' Edits a list of jQListItem entries as a tree of MIstruct nodes. Each node is drawn as its own
''' top-docked Panel inside panDraw, and a trailing placeholder node turns into a new item or
''' category when clicked. Init copies the listview's items under a shared root. The mouse, drag and
''' paint handlers on each node then reorder, add, delete or select nodes, while mis_over and
''' mis_edit track the hovered and the selected node. After a drop, a deletion or a placeholder
''' promotion, the handlers push an undo snapshot, reposition panels through RefreshTree and
''' ReajustScrollbars, and call RaiseNeedsRefreshEvent, which rewrites the listview from the tree
''' depth first before raising NeedsRefresh.
''' </summary>
Public Class UCItemEditor

    ''' <summary>
    ''' Does the job of the Win32 call of the same name through Control.PointToScreen on the control
    ''' behind hwnd. lpPoint is overwritten with screen coordinates and the result is always 1. The
    ''' handle must belong to a control of this process, or FromHandle yields Nothing.
    ''' </summary>
    Private Shared Function ClientToScreen(ByVal hwnd As Integer, ByRef lpPoint As POINTAPI) As Integer
        Dim p As Point = Control.FromHandle(New IntPtr(hwnd)).PointToScreen(New Point(lpPoint.X, lpPoint.Y))
        lpPoint.X = p.X
        lpPoint.Y = p.Y
        Return 1
    End Function

    Private Structure POINTAPI
        Public X As Integer
        Public Y As Integer
    End Structure

    Public Enum ITEM_TYPE
        ITEM
        CATEGORY
    End Enum

    ''' <summary>
    ''' One node of the editor tree. The constructor, GenerateID, Indentation and the layout
    ''' functions all compare against root or walk to it, so root must be assigned before other
    ''' nodes are built. Nodes whose bidon flag is True are placeholders with an empty ID; they are
    ''' never dragged, deleted or committed.
    ''' </summary>
    Public Class MIstruct

        Public Shared root As MIstruct
        Dim m_editor As UCItemEditor
        Public m_mainpanel As Panel
        Public WithEvents m_panel As Panel
        Dim m_g As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Public m_itemID As String
        Public m_Indentation As Integer
        Public bidon As Boolean
        Public m_jQListItem As jQListItem
        ''' <summary>
        ''' Stays -1 until BidonMouseMove first runs, then holds 0 while the pointer is in the left
        ''' half and 1 while it is in the right half.
        ''' </summary>
        Dim lastMousePos As Integer = -1

        Public parent As MIstruct
        ''' <summary>
        ''' A 1-based VB Collection whose order is both the vertical order of the panels and the
        ''' order CommitBranch writes items back.
        ''' </summary>
        Public children As Collection = New Collection

        ''' <summary>
        ''' m_jQListItem is a new object filled by CopyFrom, not mi itself. The copy must happen
        ''' before GenerateID, because the item type picks the ID base. With mi Nothing the node
        ''' becomes a placeholder with an empty ID.
        ''' </summary>
        Sub New(ByRef editor As UCItemEditor, ByVal pan As Panel, ByVal par As MIstruct, ByRef mi As jQListItem)
            m_mainpanel = pan
            parent = par
            m_editor = editor
            Dim kern As LMHypKernelWrp11.CLMKernel = Nothing
            editor.m_jQListview.m_objectwrp.GetKernel(kern)
            m_jQListItem = New jQListItem(kern)
            If mi Is Nothing Then
                m_itemID = ""
                bidon = True
                m_jQListItem.Init()

            Else
                m_jQListItem.CopyFrom(mi)
                m_itemID = GenerateID()
                bidon = False
            End If
            ' Only non-root nodes get a panel; on the first Init the root is built while root is
            ' still Nothing, so it stays panel-less. Only direct children of root start visible,
            ' and deeper ones appear when MouseEnter on their parent shows them.
            If Not root Is Nothing And Not root Is Me Then
                m_panel = New Panel()

                m_panel.AllowDrop = True


                If parent Is root Then
                    m_panel.Visible = True
                Else
                    m_panel.Visible = False
                End If
                m_mainpanel.Controls.Add(m_panel)
                ' With Dock Top, WinForms lays out docked controls by z-order, so bringing each
                ' new panel to the front places it below those added before it.
                m_panel.BringToFront()
                m_panel.Dock = DockStyle.Top
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Depth-first search below rendu (rendu itself is not checked) that detaches the first
        ''' node whose ID equals idToCut and returns it with its subtree, or returns Nothing.
        ''' Removing inside the For loop does no harm because the function returns at once. The
        ''' returned node's parent field still points at its old parent.
        ''' </summary>
        Private Function CutItem(ByRef rendu As MIstruct, ByVal idToCut As String) As MIstruct
            Dim i As Integer
            For i = 1 To rendu.children.Count
                Dim nitem As MIstruct = rendu.children(i)
                If nitem.m_itemID = idToCut Then
                    rendu.children.Remove(i)
                    Return nitem
                Else
                    Dim res As MIstruct
                    res = CutItem(nitem, idToCut)
                    If Not res Is Nothing Then Return res
                End If
            Next i
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs on the hovered node from every MouseMove and repaints it only when the pointer
        ''' crosses between the left and right halves, so the placeholder's half highlight updates
        ''' without a repaint on every move.
        ''' </summary>
        Sub BidonMouseMove()
            If IsInLeftSection() Then
                If lastMousePos <> 0 Then
                    m_editor.mis_over.Invalidate()
                End If
                lastMousePos = 0
            Else
                If lastMousePos <> 1 Then
                    m_editor.mis_over.Invalidate()
                End If
                lastMousePos = 1
            End If


        End Sub

        ''' <summary>
        ''' Appends 1, 2, ... to the resource name for the node's type until no node under root has
        ''' that ID; if base1 and base2 exist, the result is base3. m_itemType must be set before
        ''' the call.
        ''' </summary>
        Function GenerateID() As String
            Dim i As Integer = 1
            Dim newid As String

            Dim baseID As String
            baseID = m_editor.ResMan.GetString("RES_ITEMNAME")
            If m_jQListItem.m_itemType = ITEM_TYPE.CATEGORY Then baseID = m_editor.ResMan.GetString("RES_CATNAME")


            Do
                newid = baseID & i
                i = i + 1
            Loop While ItemExists(root, newid)
            Return newid
        End Function

        ''' <summary>
        ''' r itself counts, so ItemExists(root, id) searches the whole tree.
        ''' </summary>
        Function ItemExists(ByVal r As MIstruct, ByVal id As String) As Boolean
            If r.m_itemID = id Then Return True
            For Each mi As MIstruct In r.children
                If ItemExists(mi, id) Then
                    Return True
                End If
            Next
            Return False
        End Function


        ''' <summary>
        ''' Counts the ancestors between this node and root: 0 for a child of root, 1 for a
        ''' grandchild, and -1 for root itself.
        ''' </summary>
        Function Indentation() As Integer
            If parent Is Nothing Then Return -1
            Dim ti As Integer = 0
            Dim curmi As MIstruct = parent
            While Not curmi Is root
                ti = ti + 1
                curmi = curmi.parent
            End While
            Return ti
        End Function

        ''' <summary>
        ''' Children of root and their children both get X = 0. From the third level on, each level
        ''' is shifted right by its parent's full width W.
        ''' </summary>
        Function X() As Integer
            If parent Is Nothing Then
                Return 0
            Else
                Dim res As Integer = 0
                Select Case Indentation()
                    Case 1
                        res = parent.X()
                    Case Is > 1
                        res = parent.X() + parent.W()
                End Select
                Return res
            End If
        End Function

        ''' <summary>
        ''' The first child of a top-level node sits just below its parent, and the first child of
        ''' any other node shares its parent's Y. Every later child sits at its previous sibling's Y
        ''' + H. For root's children, an ITEM then a CATEGORY then a third node give Y = 0, 30 and
        ''' 50.
        ''' </summary>
        Function Y() As Integer
            If parent Is Nothing Then
                Return 0
            Else
                If parent.children.Count = 0 Then Return 0
                If parent.parent Is root Then
                    If parent.children(1) Is Me Then
                        Return parent.Y + parent.H
                    End If
                Else
                    If parent.children(1) Is Me Then
                        Return parent.Y
                    End If
                End If

                Dim i As Integer
                For i = 1 To parent.children.Count
                    Dim b As MIstruct
                    b = parent.children(i)
                    If b Is Me Then
                        Dim bb As MIstruct
                        ' Here i is at least 2, because a first child has already returned above.
                        bb = parent.children(i - 1)
                        Return bb.Y + bb.H
                    End If
                Next
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Fills the editor's parent Panel, less both 3D borders and, when shown, the vertical
        ''' scrollbar. The cast requires the editor to sit in a Panel.
        ''' </summary>
        Function W() As Integer
            Dim wi As Integer = m_editor.Parent.Width - SystemInformation.Border3DSize.Width * 2
            Dim pp As Panel = m_editor.Parent
            If pp.VerticalScroll.Visible Then wi = wi - SystemInformation.VerticalScrollBarWidth
            Return wi
        End Function
        Function H() As Integer
            If m_jQListItem.m_itemType = ITEM_TYPE.ITEM Then
                Return 30
            Else
                Return 20
            End If
        End Function

        ''' <summary>
        ''' Root has no panel, so the call returns at once for it.
        ''' </summary>
        Sub Invalidate()
            If m_panel Is Nothing Then Return
            m_panel.Left = X()
            m_panel.Top = Y()
            m_panel.Width = W()
            m_panel.Height = H()
            m_panel.Invalidate()
        End Sub

        ''' <summary>
        ''' Places the dragged node, found by the ID text set in MouseMove, directly above this node
        ''' among this node's siblings, even when it comes from another branch. The undo snapshot is
        ''' pushed after the cut but before RaiseNeedsRefreshEvent rewrites the listview.
        ''' </summary>
        Private Sub m_panel_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles m_panel.DragDrop
            If Not e.AllowedEffect = DragDropEffects.Move Then Exit Sub
            If Not e.Data.GetDataPresent(DataFormats.Text, False) Then Exit Sub


            Dim movingItem As MIstruct = CutItem(root, e.Data.GetData(DataFormats.Text))
            If movingItem Is Nothing Then
                Exit Sub
            ElseIf movingItem.m_itemID <> e.Data.GetData(DataFormats.Text) Then
                MsgBox("TODO: Item does not match??? expected: " + m_itemID + " but got: " + e.Data.GetData(DataFormats.Text))
            End If

            Dim kern As LMHypKernelWrp11.CLMKernel = Nothing
            m_editor.m_jQListview.m_objectwrp.GetKernel(kern)
            kern.PushUndoModifyObject(m_editor.m_jQListview.m_objectwrp, False)
            Dim newcol As Collection
            newcol = New Collection()
            Dim b As MIstruct
            ' Rebuilds the sibling collection with the moved node inserted right before this one;
            ' siblings A, B, C with a drop on B give A, moved, B, C.
            For Each b In parent.children
                If b.m_itemID = m_itemID Then
                    newcol.Add(movingItem)
                    movingItem.parent = parent
                End If
                newcol.Add(b)
            Next
            parent.children = newcol

            m_editor.RefreshTree(root)
            dragOver = False
            ' Re-shows and brings forward every sibling in collection order, so the docked stack
            ' matches the new order.
            For Each b In parent.children
                b.Invalidate()
                b.m_panel.Visible = True
                b.m_panel.BringToFront()
            Next

            m_editor.RaiseNeedsRefreshEvent()
        End Sub

        ''' <summary>
        ''' True while an acceptable drag hovers this panel; Paint then draws the insertion marker
        ''' along the top edge.
        ''' </summary>
        Dim dragOver As Boolean = False

        ''' <summary>
        ''' The effect starts at None, so any early exit refuses the drop. The walk from this node
        ''' up to, but not including, root rejects a drop onto the dragged node itself or onto any
        ''' of its descendants, which would detach the target together with the moved subtree.
        ''' </summary>
        Private Sub m_panel_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles m_panel.DragEnter

            e.Effect = DragDropEffects.None
            ' Calling MouseEnter makes hovering during a drag expand the target's children just as
            ' a plain hover does.
            m_panel_MouseEnter(sender, Nothing)
            If Not e.AllowedEffect = DragDropEffects.Move Then Exit Sub
            If Not e.Data.GetDataPresent(DataFormats.Text, False) Then Exit Sub
            Dim curmi As MIstruct = Me
            Do
                If curmi.m_itemID = e.Data.GetData(DataFormats.Text, False) Then
                    Exit Sub
                End If
                curmi = curmi.parent
            Loop Until curmi Is root

            e.Effect = DragDropEffects.Move
            dragOver = True
            m_panel.Invalidate()
        End Sub

        Private Sub m_panel_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_panel.DragLeave
            m_panel_MouseLeave(sender, Nothing)

            dragOver = False
            m_panel.Invalidate()
        End Sub


        ''' <summary>
        ''' Set by MouseDown and cleared by MouseUp, MouseLeave and the start of a drag. MouseMove
        ''' reads it to start a drag, and Paint reads it to draw the delete button pressed.
        ''' </summary>
        Dim mouseDown As Boolean = False

        Private Sub m_panel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_panel.MouseDown
            m_panel.Focus()
            mouseDown = True
            m_panel.Invalidate()
        End Sub

        ''' <summary>
        ''' Collapses every branch that holds neither the hovered nor the selected node, then shows
        ''' this node's direct children, so hovering opens one level at a time.
        ''' </summary>
        Private Sub m_panel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_panel.MouseEnter
            m_editor.mis_over = Me
            m_panel.Invalidate()

            CollapseBranch(root, False)
            Dim b As MIstruct
            For Each b In children
                b.m_panel.Visible = True
                b.m_panel.BringToFront()
                b.Invalidate()
            Next

        End Sub

        Private Sub m_panel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_panel.MouseLeave
            m_editor.mis_over = Nothing
            m_panel.Invalidate()
            mouseDown = False

        End Sub


        ''' <summary>
        ''' Returns True when item or a descendant is mis_over or mis_edit, which is ignored when
        ''' force is True; otherwise it hides item's direct children. A child of root always reports
        ''' True, so root's children are never hidden, while force True hides every deeper level.
        ''' </summary>
        Public Shared Function CollapseBranch(ByVal item As MIstruct, ByVal force As Boolean) As Boolean
            Dim isVisible As Boolean = False
            Dim b As MIstruct
            If (item.m_editor.mis_over Is item Or item.m_editor.mis_edit Is item) And Not force Then
                isVisible = True
            End If
            For Each b In item.children
                If CollapseBranch(b, force) Then isVisible = True
            Next
            If Not isVisible Then
                For Each b In item.children
                    b.m_panel.Visible = False
                Next
            End If
            If item.parent Is root Then isVisible = True
            Return isVisible
        End Function

        ''' <summary>
        ''' Converts the panel's top centre to screen coordinates and tests the pointer against the
        ''' left half over the full height. With Width 200, the section spans from the panel's left
        ''' edge to 100 pixels right of it.
        ''' </summary>
        Private Function IsInLeftSection() As Boolean
            Dim p As New POINTAPI
            p.X = m_panel.Width / 2
            p.Y = 0
            ClientToScreen(m_panel.Handle.ToInt32, p)
            If MousePosition.X <= p.X And MousePosition.X >= p.X - m_panel.Width / 2 And MousePosition.Y >= p.Y And MousePosition.Y <= p.Y + m_panel.Height Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True when the pointer is in the 18-pixel strip at the right edge, over the full
        ''' height. m_panel_Paint calls this too.
        ''' </summary>
        Private Function InsideDeleteButton() As Boolean
            Dim p As New POINTAPI
            p.X = m_panel.Width - 18
            p.Y = 0
            ClientToScreen(m_panel.Handle.ToInt32, p)
            If MousePosition.X >= p.X And MousePosition.X <= p.X + 18 And MousePosition.Y >= p.Y And MousePosition.Y <= p.Y + m_panel.Height Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Hides every descendant panel recursively; the panels stay in the Controls collection.
        ''' </summary>
        Sub FlushChildren()
            Dim b As MIstruct
            For Each b In children
                b.m_panel.Visible = False
                b.FlushChildren()
            Next
        End Sub

        ''' <summary>
        ''' The payload is the node's ID as text, which DragEnter and DragDrop read back. mouseDown
        ''' is cleared before the blocking DoDragDrop, so later moves do not start a second drag.
        ''' </summary>
        Private Sub m_panel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_panel.MouseMove
            If Not m_editor.mis_over Is Nothing Then
                m_editor.mis_over.BidonMouseMove()
            End If

            If mouseDown Then
                If bidon Then Exit Sub
                Dim d As DataObject
                d = New DataObject()
                d.SetData(DataFormats.Text, False, m_itemID)
                mouseDown = False
                m_panel.DoDragDrop(d, DragDropEffects.Move)
            End If

        End Sub

        ''' <summary>
        ''' Deletes this node when the button is released over its delete strip, and selects it
        ''' otherwise. A placeholder is first promoted to an ITEM (left half) or a CATEGORY (right
        ''' half), and a new placeholder is added after it.
        ''' </summary>
        Private Sub m_panel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_panel.MouseUp
            Dim b As MIstruct, i As Integer

            Dim lmi As MIstruct = m_editor.mis_edit
            mouseDown = False
            ' An undo snapshot is pushed before the deletion happens.
            If Not bidon And InsideDeleteButton() Then
                Dim kern As LMHypKernelWrp11.CLMKernel = Nothing
                m_editor.m_jQListview.m_objectwrp.GetKernel(kern)
                kern.PushUndoModifyObject(m_editor.m_jQListview.m_objectwrp, False)
                ' Only the entry in the parent's collection is removed; descendants go with it and
                ' are hidden by FlushChildren.
                For i = 1 To parent.children.Count
                    b = parent.children(i)
                    If b Is Me Then
                        parent.children.Remove(i)
                        Exit For
                    End If
                Next
                FlushChildren()
                m_panel.Visible = False
                m_editor.mis_edit = Nothing


                ' The selection is cleared even when a node other than the deleted one was
                ' selected.
                m_editor.RaiseSelectionChanged(Nothing, Nothing)


                m_editor.RefreshTree(root)
                m_editor.ReajustScrollbars()

                m_editor.RaiseNeedsRefreshEvent()
            Else

                If bidon Then
                    bidon = False

                    ' The type must be set before GenerateID, which picks the name base from it.
                    If IsInLeftSection() Then
                        m_jQListItem.m_itemType = ITEM_TYPE.ITEM
                        m_jQListItem.m_caption = m_editor.ResMan.GetString("RES_ITEMNAME")
                    Else
                        m_jQListItem.m_itemType = ITEM_TYPE.CATEGORY
                        m_jQListItem.m_caption = m_editor.ResMan.GetString("RES_CATNAME")
                    End If

                    m_itemID = GenerateID()


                    Invalidate()
                    Dim kern As LMHypKernelWrp11.CLMKernel = Nothing
                    m_editor.m_jQListview.m_objectwrp.GetKernel(kern)
                    kern.PushUndoModifyObject(m_editor.m_jQListview.m_objectwrp, False)
                    ' The new placeholder is created here but added to the collection only after
                    ' the reorder below.
                    b = New MIstruct(m_editor, m_editor.panDraw, parent, Nothing)
                    ' Moves the promoted node to just after the previously selected node, keeping
                    ' the other siblings in order; A, B, C, P with A selected give A, P, B, C.
                    If Not lmi Is Nothing Then
                        Dim col As Collection
                        col = New Collection()
                        Dim cur As MIstruct
                        For Each cur In parent.children
                            If cur.m_itemID <> Me.m_itemID Then
                                col.Add(cur)
                            End If
                            If cur.m_itemID = lmi.m_itemID Then
                                col.Add(Me)
                            End If
                        Next
                        parent.children = col
                    End If


                    parent.children.Add(b)
                    b.Invalidate()
                    b.m_panel.Visible = True
                    b.m_panel.BringToFront()

                    ' Re-shows and brings forward the siblings in collection order, so the docked
                    ' stack ends with the new placeholder.
                    For i = 1 To parent.children.Count
                        b = parent.children(i)
                        b.Invalidate()
                        b.m_panel.Visible = True
                        b.m_panel.BringToFront()
                    Next


                    m_editor.RaiseNeedsRefreshEvent()

                End If

                ' Promoted and already existing nodes share this selection path.
                m_editor.mis_edit = Me
                m_panel.Invalidate()
                ' Repaints the old selection and folds its branch unless it still holds the hover.
                If Not lmi Is Nothing Then
                    lmi.Invalidate()
                    CollapseBranch(lmi, False)

                End If
                CollapseBranch(root, False)
                m_editor.RefreshTree(root)


                m_editor.RaiseSelectionChanged(lmi, m_editor.mis_edit)


                ' Size and scroll position are captured before resizing so growth can be detected.
                ' If the editor grew wider it scrolls fully right; otherwise, if it grew taller,
                ' it scrolls to the bottom. A height going from 230 to 260 gives dYBar 30 and a
                ' scroll to Y = Height, bringing the new node into view.
                Dim oldsize As Size
                Dim oldsizescroll As Point
                oldsize = m_editor.Size
                oldsizescroll = m_editor.m_container.AutoScrollPosition


                m_editor.ReajustScrollbars()

                Dim dYBar As Integer
                Dim dXBar As Integer
                dXBar = m_editor.Width - oldsize.Width
                dYBar = m_editor.Height - oldsize.Height

                If dXBar < 0 Then dXBar = 0
                If dYBar < 0 Then dYBar = 0

                If dXBar > 0 Then
                    m_editor.m_container.AutoScrollPosition = New Point(m_editor.Width, oldsizescroll.Y)
                ElseIf dYBar > 0 Then
                    m_editor.m_container.AutoScrollPosition = New Point(oldsizescroll.X, m_editor.Height)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The highlight is red when the node is selected and the system highlight when it is only
        ''' hovered; both are suppressed while dragOver is set.
        ''' </summary>
        Private Sub m_panel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles m_panel.Paint
            Dim g As Graphics = e.Graphics
            Dim brc As Brush, brtxt As Brush

            Dim rc As Rectangle

            Select Case m_jQListItem.m_itemType
                Case UCItemEditor.ITEM_TYPE.ITEM
                    Dim lgb As Drawing2D.LinearGradientBrush
                    lgb = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, m_panel.Height), Color.FromArgb(255, 255, 255), Color.FromArgb(220, 220, 220))
                    g.FillRectangle(lgb, 0, 0, m_panel.Width, m_panel.Height)
                    lgb.Dispose()

                Case UCItemEditor.ITEM_TYPE.CATEGORY
                    Dim lgb As Drawing2D.LinearGradientBrush
                    lgb = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, m_panel.Height), Color.FromArgb(110, 171, 212), Color.FromArgb(76, 127, 177))
                    g.FillRectangle(lgb, 0, 0, m_panel.Width, m_panel.Height)
                    lgb.Dispose()
            End Select

            brc = SystemBrushes.Highlight
            If m_jQListItem.m_itemType = ITEM_TYPE.CATEGORY Then
                brtxt = Brushes.White
            Else
                brtxt = Brushes.Black
            End If

            rc = New Rectangle(1, 1, m_panel.Width - 2, m_panel.Height - 2)

            If m_editor.mis_edit Is Me Then
                brc = Brushes.Red
            End If
            If (m_editor.mis_edit Is Me Or m_editor.mis_over Is Me) And Not dragOver Then
                brtxt = Brushes.White
            End If
            ' A placeholder draws inside a 5-pixel inset, and only the half under the pointer is
            ' filled.
            If bidon Then rc = New Rectangle(5, 5, m_panel.Width - 10, m_panel.Height - 10)

            If (m_editor.mis_edit Is Me Or m_editor.mis_over Is Me) And Not dragOver Then
                If bidon Then
                    If IsInLeftSection() Then
                        g.FillRectangle(brc, New Rectangle(rc.X, rc.Y, rc.Width / 2 - 5, rc.Height))
                    Else
                        g.FillRectangle(brc, New Rectangle(rc.X + rc.Width / 2 + 2, rc.Y, rc.Width / 2 - 2, rc.Height))
                    End If
                Else
                    g.FillRectangle(brc, rc)
                End If
            End If
            Dim txt As String
            ' if it's "edition mode" element
            If bidon Then
                Dim brc1 As Brush
                Dim brc2 As Brush

                brc1 = Brushes.Black
                brc2 = Brushes.Black
                If m_editor.mis_over Is Me Then
                    If IsInLeftSection() Then
                        brc1 = Brushes.White
                    Else
                        brc2 = Brushes.White
                    End If
                End If

                ControlPaint.DrawFocusRectangle(g, New Rectangle(3, 3, m_panel.Width / 2 - 6, m_panel.Height - 6))
                g.DrawString(m_editor.ResMan.GetString("RES_ADDITEM"), New Font(m_panel.Font, FontStyle.Regular), brc1, 10, 8)
                ControlPaint.DrawFocusRectangle(g, New Rectangle(m_panel.Width / 2, 3, m_panel.Width / 2 - 3, m_panel.Height - 6))
                g.DrawString(m_editor.ResMan.GetString("RES_ADDCAT"), New Font(m_panel.Font, FontStyle.Regular), brc2, m_panel.Width / 2 + 6, 8)

            Else

                ' Falls back to the ID when the caption is empty.
                If m_jQListItem.m_caption = "" Then
                    txt = m_itemID
                Else
                    txt = m_jQListItem.m_caption
                End If

                If m_jQListItem.m_itemType = ITEM_TYPE.CATEGORY Then


                    g.DrawString(txt, New Font(m_panel.Font, FontStyle.Bold), brtxt, 3, 3)
                Else
                    g.DrawString(txt, New Font(m_panel.Font, FontStyle.Regular), brtxt, 3, 8)

                End If

            End If

            ' A two-pixel line across rows 2 and 3, with small triangles at both ends, marks where
            ' DragDrop will insert: directly above this node.
            If dragOver Then
                Dim p As Pen = Pens.Black
                g.DrawLine(p, 1, 0, 1, 5)
                g.DrawLine(p, 2, 1, 2, 4)
                g.DrawLine(p, 3, 2, 3, 3)
                g.DrawLine(p, m_panel.Width - 4, 2, m_panel.Width - 4, 3)
                g.DrawLine(p, m_panel.Width - 3, 1, m_panel.Width - 3, 4)
                g.DrawLine(p, m_panel.Width - 2, 0, m_panel.Width - 2, 5)
                g.DrawLine(p, 1, 2, m_panel.Width - 2, 2)
                g.DrawLine(p, 1, 3, m_panel.Width - 2, 3)
            End If

            If Not bidon And m_editor.mis_over Is Me And Not dragOver Then
                ' A 16-pixel square centred vertically, with its top at 7 for an ITEM (H 30) and
                ' at 2 for a CATEGORY (H 20), shown only on the hovered node.
                rc = New Rectangle(m_panel.Width - 18, (H() - 16) / 2, 16, 16)
                g.FillRectangle(SystemBrushes.Control, rc)


                ' While the button is pressed inside the strip, it is drawn inset and the X is
                ' shifted one pixel, so it looks pushed.
                If InsideDeleteButton() And mouseDown Then
                    ControlPaint.DrawBorder(g, rc, SystemColors.ControlLightLight, ButtonBorderStyle.Inset)
                    g.DrawString("X", New Font("MS Sans Serif", 8, FontStyle.Bold, GraphicsUnit.Point), Brushes.Red, m_panel.Width - 16, (H() - 16) / 2 + 2)
                Else

                    ControlPaint.DrawBorder(g, rc, SystemColors.ControlLightLight, ButtonBorderStyle.Outset)
                    g.DrawString("X", New Font("MS Sans Serif", 8, FontStyle.Bold, GraphicsUnit.Point), Brushes.Red, m_panel.Width - 17, (H() - 16) / 2 + 1)
                End If
            End If

        End Sub

    End Class


    ''' <summary>
    ''' The list the tree is loaded from and written back to; it is set by Init.
    ''' </summary>
    Dim m_jQListview As OBJjQListview = Nothing

    ''' <summary>
    ''' The selected node, set by MouseUp and cleared on deletion; mis_over below holds the hovered
    ''' node.
    ''' </summary>
    Public mis_edit As MIstruct = Nothing
    Public mis_over As MIstruct = Nothing

    ''' <summary>
    ''' Scrolling host whose width sizes the editor and whose AutoScrollPosition MouseUp adjusts.
    ''' </summary>
    Public m_container As Panel = Nothing


    ''' <summary>
    ''' Supplies the default item and category names and the placeholder labels.
    ''' </summary>
    Public ResMan As System.Resources.ResourceManager = New System.Resources.ResourceManager("LMjQListview.strings", Me.GetType().Assembly)

    ''' <summary>
    ''' Must run before any other member, since the nodes, ReajustScrollbars and the commits all use
    ''' m_jQListview, m_container and root. Every list item becomes a direct child of root in list
    ''' order, followed by one placeholder.
    ''' </summary>
    Public Sub Init(ByVal menu As OBJjQListview, ByVal container As Panel)
        m_jQListview = menu
        m_container = container
        MIstruct.root = New MIstruct(Me, panDraw, Nothing, Nothing)
        For Each mi As jQListItem In m_jQListview.m_items
            MIstruct.root.children.Add(New MIstruct(Me, panDraw, MIstruct.root, mi))
        Next

        MIstruct.root.children.Add(New MIstruct(Me, panDraw, MIstruct.root, Nothing))



        ReajustScrollbars()
    End Sub

    ''' <summary>
    ''' Recomputes the position and size of every node's panel recursively. SuspendLayout and
    ''' ResumeLayout nest, so layout runs once when the outermost call resumes.
    ''' </summary>
    Sub RefreshTree(ByVal root As MIstruct)
        SuspendLayout()
        root.Invalidate()
        Dim b As MIstruct
        For Each b In root.children
            RefreshTree(b)
        Next
        ResumeLayout()
    End Sub


    ''' <summary>
    ''' Empties the listview by removing index 0 as many times as it had entries, then rewrites it
    ''' from the tree in depth-first order.
    ''' </summary>
    Sub CommitItemsToListLisview()
        Dim helpcount As Integer
        Dim i As Integer

        helpcount = m_jQListview.GetListItemCount()

        For i = 1 To helpcount
            m_jQListview.RemoveListItem(0)
        Next
        CommitBranch(MIstruct.root, -1)

    End Sub

    ''' <summary>
    ''' indent -1 marks the root, which is skipped; its children are written with 0, theirs with 1,
    ''' and so on. Placeholders are skipped, but their children are still walked. The code relies on
    ''' AppendListItem handing back the new entry through li.
    ''' </summary>
    Sub CommitBranch(ByVal mi As MIstruct, ByVal indent As Integer)

        If Not indent = -1 And Not mi.bidon Then
            Dim li As jQListItem
            li = Nothing
            m_jQListview.AppendListItem(li)
            mi.m_Indentation = indent
            li.CopyFrom(mi.m_jQListItem)
        End If
        Dim curmi As MIstruct
        For Each curmi In mi.children
            CommitBranch(curmi, indent + 1)
        Next
    End Sub


    Friend Event SelectionChanged(ByRef newsel As jQListItem)

    ''' <summary>
    ''' oldsel is not passed on; listeners get the new selection's jQListItem, or Nothing.
    ''' </summary>
    Sub RaiseSelectionChanged(ByRef oldsel As MIstruct, ByRef newsel As MIstruct)
        Dim li As jQListItem
        li = Nothing
        If Not newsel Is Nothing Then
            li = newsel.m_jQListItem
        End If
        RaiseEvent SelectionChanged(li)
    End Sub

    ''' <summary>
    ''' Sizes the editor to the container width, less borders and a visible vertical scrollbar, and
    ''' to the lowest node bottom plus one border height. It then repositions root's direct
    ''' children.
    ''' </summary>
    Sub ReajustScrollbars()
        Dim extrem As Point
        extrem = RecurseFindBottomRight(MIstruct.root, 0, 0)
        Dim wi As Integer
        wi = m_container.Size.Width - SystemInformation.Border3DSize.Width * 2
        If m_container.VerticalScroll.Visible Then wi = wi - SystemInformation.VerticalScrollBarWidth
        Size = New Size(wi, extrem.Y + SystemInformation.Border3DSize.Height)

        Dim b As MIstruct
        For Each b In MIstruct.root.children
            b.Invalidate()
            b.m_panel.Invalidate()
        Next

    End Sub

    ''' <summary>
    ''' Returns the largest X + W and Y + H over root and all its descendants, hidden ones included,
    ''' since X and Y do not depend on visibility.
    ''' </summary>
    Function RecurseFindBottomRight(ByVal root As MIstruct, ByVal curX As Integer, ByVal curY As Integer) As Point
        If root.X + root.W > curX Then curX = root.X + root.W
        If root.Y + root.H > curY Then curY = root.Y + root.H

        Dim b As MIstruct
        For Each b In root.children
            Dim p As Point
            p = RecurseFindBottomRight(b, curX, curY)
            If p.X > curX Then curX = p.X
            If p.Y > curY Then curY = p.Y
        Next
        Return New Point(curX, curY)
    End Function

    Private Sub panDraw_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles panDraw.MouseEnter

    End Sub

    Friend Event NeedsRefresh()

    ''' <summary>
    ''' Commits before raising, so handlers of NeedsRefresh read the updated list.
    ''' </summary>
    Public Sub RaiseNeedsRefreshEvent()
        CommitItemsToListLisview()
        RaiseEvent NeedsRefresh()
    End Sub


End Class
