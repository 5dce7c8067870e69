' Provides an editor panel for a list view object: global options (rounded corners, numbering,
' split buttons, search, automatic categories and bubbles, colours and fonts) and the properties
' of whichever item is selected in an embedded item editor. The constructor reads the application
' language. Init loads the object's values into the controls and rebuilds the item editor. The
' option handlers check m_blnInitDone, and the item handlers check that an item is selected, so
' that loading values into controls does not write them back. Each real change first pushes an
' undo snapshot of the kernel object, then mutates the model, commits the items through the editor
' where they are involved, and regenerates the output. Reset swaps in a new object and clears the
' flag so that Init runs again.
Imports LMWebCreatorKernelRes11

Public Class TabjQListview
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Kernel object wrapper; it is the target of every undo snapshot, and its objectname is passed
    ''' to ReflectPropertyChange.
    ''' </summary>
    Public m_objwrp As LMHypKernelWrp11.CLMObject
    Public m_kernel As LMHypKernelWrp11.CLMKernel
    ''' <summary>
    ''' Model being edited; every handler writes its m_ fields and then calls ReGenerate on it.
    ''' </summary>
    Public m_jQListview As OBJjQListview
    ''' <summary>
    ''' Language part of the application language code, taken before the first hyphen; for example
    ''' "en-US" gives "en".
    ''' </summary>
    Public lang As String
    ''' <summary>
    ''' Region part after the first hyphen ("US" in "en-US"); anything after a second hyphen is
    ''' dropped.
    ''' </summary>
    Public slang As String

    ''' <summary>
    ''' Stays False while controls are being filled, so that the CheckedChanged events raised by
    ''' that filling leave the model untouched.
    ''' </summary>
    Private m_blnInitDone As Boolean = False
    ''' <summary>
    ''' File chooser helper; its kernel is assigned in FilljQListviewTab before any image selection
    ''' can use it.
    ''' </summary>
    Private OpenFile As New ClassOpenFile
    ''' <summary>
    ''' Declared WithEvents so that assigning panScroller to it in Init hooks m_panel_SizeChanged to
    ''' that panel.
    ''' </summary>
    Private WithEvents m_panel As System.Windows.Forms.Panel
    Private ResMan As Resources.ResourceManager = New Resources.ResourceManager("LMjQListview.strings", Me.GetType.Assembly)

    Public Sub New(ByVal objmanage As OBJjQListview, _
                   ByVal obj As LMHypKernelWrp11.CLMObject)
        m_jQListview = objmanage
        m_objwrp = obj

        Dim lang As String
        Dim tabLanguage() As String

        ' The kernel must be fetched first, because the language query below goes through it.
        m_objwrp.GetKernel(m_kernel)
        m_kernel.GetAppliactionLanguage(lang)
        ' Requires a hyphen in the language code, because element 1 is read unconditionally.
        tabLanguage = lang.Split("-"c)
        Me.lang = tabLanguage(0)
        Me.slang = tabLanguage(1)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LMInitControls(Me.Controls, m_kernel)

    End Sub

    ' ***************************************************************************************
    ' Init Panel
    ' ***************************************************************************************
    Public Sub Init()
        ' Init does nothing after a successful first run; only Reset clears the flag to allow a
        ' reload.
        If m_blnInitDone Then
            Exit Sub
        End If

        ' Failures while setting the name/alt control or filling the option controls are
        ' swallowed, so the item editor below is still rebuilt.
        Try

            UcManageNameAndAlt1.Init(m_kernel, m_objwrp, m_jQListview.GetPresetName)

            FilljQListviewTab()
        Catch ex As Exception

        End Try


        m_panel = panScroller
        ' Any previous editor is removed and disposed, and a new one is created, so that after
        ' Reset the tree reflects only the new object.
        If Not (UcItemEditor1 Is Nothing) Then
            panScroller.Controls.Remove(UcItemEditor1)
            UcItemEditor1.Dispose()
        End If
        UcItemEditor1 = New UCItemEditor
        panScroller.Controls.Add(UcItemEditor1)
        UcItemEditor1.Name = "UcItemEditor1"
        UcItemEditor1.Init(m_jQListview, panScroller)
        UCjQueryIcon1.Init()

        ' Called once directly so the scrollbars match the content before any resize happens.
        m_panel_SizeChanged(Nothing, Nothing)

        ' Set last, so every control change made above is ignored by the handlers.
        m_blnInitDone = True
    End Sub

    ' ***************************************************************************************
    ' Init Panel
    ' ***************************************************************************************
    Public Sub Reset(ByVal objmanage As OBJjQListview, ByVal obj As LMHypKernelWrp11.CLMObject)

        m_blnInitDone = False
        ' The item properties panel stays disabled until the editor reports a selected item.
        panProps.Enabled = False

        m_jQListview = objmanage
        m_objwrp = obj

        Init()

    End Sub

    ' ***************************************************************************************
    ' fill panels
    ' ***************************************************************************************
    Private Sub RedrawPage()
        ' Regenerates only; RedrawObject additionally notifies the kernel of the property change
        ' first.
        m_jQListview.ReGenerate()
    End Sub

    Private Sub RedrawObject()
        ' Crée le canvas
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        RedrawPage()
    End Sub

    Private Sub FilljQListviewTab()
        ' The chooser helper needs the kernel before butFNSelUp_Click can open it.
        OpenFile.m_kernel = m_kernel

        ' Setting Checked raises CheckedChanged, but the handlers return early because
        ' m_blnInitDone is still False here.
        CheckRoundedCorners.Checked = m_jQListview.m_roundedcorners
        CheckNumberedItems.Checked = m_jQListview.m_numberedItems
        CheckSplit.Checked = m_jQListview.m_splitbutton
        CheckSearch.Checked = m_jQListview.m_search
        txtSearchQ.Text = m_jQListview.m_searchQ
        CheckAutoCats.Checked = m_jQListview.m_auto_categorie
        CheckAutoBubbles.Checked = m_jQListview.m_auto_bubbles

        ' When categories are generated automatically, the bubble option cannot be changed; its
        ' stored value is kept, only the box is greyed.
        If m_jQListview.m_auto_categorie = True Then
            CheckAutoBubbles.Enabled = False
        Else
            CheckAutoBubbles.Enabled = True
        End If

        UCStyleCSS1.Init(m_kernel)
        UCStyleCSS2.Init(m_kernel)
        ' Transparency is left visible in both colour controls.
        UCStyleCSS1.HideTrans = False
        UCStyleCSS2.HideTrans = False

        UCStyleCSS1.Couleur = m_jQListview.m_ColorItem
        UCStyleCSS2.Couleur = m_jQListview.m_ColorCategory
    End Sub

    Private Sub m_panel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_panel.SizeChanged
        Try

            ' AutoScrollPosition is read back as negative offsets but must be set with positive
            ' ones, hence the negation: a panel scrolled 40 pixels down reads (0,-40) and is
            ' restored with (0,40).
            Dim pt As Point = panScroller.AutoScrollPosition

            ' Resizing the editor's content can reset the scroll position, which is why it is
            ' saved above and restored below.
            UcItemEditor1.ReajustScrollbars()

            panScroller.AutoScrollPosition = New Point(-pt.X, -pt.Y)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UcItemEditor1_SelectionChanged(ByRef newitem As jQListItem) Handles UcItemEditor1.SelectionChanged
        ' A Nothing selection disables the properties panel instead of filling it; the tree is
        ' refreshed from the root in both cases.
        If Not (newitem Is Nothing) Then
            FillItemPanel(newitem)
        Else
            panProps.Enabled = False
        End If
        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
    End Sub

    Private Sub UcItemEditor1_NeedsRefresh() Handles UcItemEditor1.NeedsRefresh
        RedrawObject()
    End Sub

    Private Sub CSSCategorie_SelectionChanged(ByVal value As String)
        If Not m_blnInitDone Then Exit Sub

        ' The undo snapshot is taken before the field changes, so undoing restores the previous
        ' theme; the same order is used by every handler below.
        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_themeCategorie = value
        RedrawObject()
    End Sub

    Private Sub CSSBubbleCategorie_SelectionChanged(ByVal value As String)
        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_themeBubbleCategorie = value
        RedrawObject()
    End Sub

    Private Sub CSSItem_SelectionChanged(ByVal value As String)
        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_themeItem = value
        RedrawObject()
    End Sub

    Private Sub CSSBubbleItem_SelectionChanged(ByVal value As String)
        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_themeBubbleItem = value
        RedrawObject()
    End Sub

    Private Sub CheckRoundedCorners_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckRoundedCorners.CheckedChanged

        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_roundedcorners = CheckRoundedCorners.Checked
        RedrawObject()

    End Sub

    Private Sub CheckNumberedItems_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckNumberedItems.CheckedChanged
        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_numberedItems = CheckNumberedItems.Checked
        RedrawObject()
    End Sub

    Private Sub CheckSplit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckSplit.CheckedChanged
        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_splitbutton = CheckSplit.Checked
        RedrawObject()

        ' The split option decides whether PanelSplit appears, so the selected item's panel is
        ' refilled to show or hide it.
        If Not (UcItemEditor1.mis_edit Is Nothing) Then
            FillItemPanel(UcItemEditor1.mis_edit.m_jQListItem)
        End If

    End Sub

    Private Sub CheckSearch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckSearch.CheckedChanged
        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_search = CheckSearch.Checked
        ' Only regenerates, without the kernel property notification that RedrawObject adds.
        RedrawPage()

    End Sub

    Private Sub txtSearchQ_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSearchQ.KeyDown
        If Not m_blnInitDone Then Exit Sub

        ' Enter commits the search text through the same path as leaving the field, and
        ' SuppressKeyPress keeps the key out of the text box.
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return Then
            ' this prevents the ding
            e.SuppressKeyPress = True
            txtSearchQ_LostFocus(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtSearchQ_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchQ.LostFocus
        If Not m_blnInitDone Then Exit Sub
        ' Unchanged text returns before the undo push, so Enter followed by a focus change creates
        ' only one undo entry.
        If m_jQListview.m_searchQ = txtSearchQ.Text Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_searchQ = txtSearchQ.Text
        m_kernel.ReflectPropertyChange(m_jQListview.ObjectName)
        RedrawObject()

    End Sub

    Private Sub CheckAutoCats_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckAutoCats.CheckedChanged

        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_auto_categorie = CheckAutoCats.Checked

        ' Same enable rule as in FilljQListviewTab, kept in step when the option is toggled.
        If m_jQListview.m_auto_categorie = True Then
            CheckAutoBubbles.Enabled = False
        Else
            CheckAutoBubbles.Enabled = True
        End If


        RedrawPage()

    End Sub

    Private Sub CheckAutoBubbles_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckAutoBubbles.CheckedChanged

        If Not m_blnInitDone Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)
        m_jQListview.m_auto_bubbles = CheckAutoBubbles.Checked

        RedrawObject()
    End Sub


    ''' <summary>
    ''' Loads one item into the properties panel. Assigning the check boxes raises their
    ''' CheckedChanged handlers, which return without change because the item already holds those
    ''' values.
    ''' </summary>
    Private Sub FillItemPanel(ByRef item As jQListItem)

        txtCaption.Text = item.m_caption
        txtCaption.SelectAll()
        ' Focus and full selection let the user type a new caption at once after picking an item.
        txtCaption.Focus()

        txtBubbleCount.Text = item.m_bubbleCount.ToString
        CheckBubbleVisible.Checked = item.m_bubbleVisible
        ' The count field is usable only when the bubble is shown; the same pattern applies to the
        ' image panel below.
        PanelBubbleCount.Enabled = item.m_bubbleVisible

        CheckImgVisible.Checked = item.m_imgVisible
        ImagePanel.Enabled = item.m_imgVisible
        txtFilename.Text = item.m_imgSrc

        ' Only items of type ITEM can toggle an image or bubble; any other type has both boxes
        ' disabled.
        If item.m_itemType = UCItemEditor.ITEM_TYPE.ITEM Then
            CheckImgVisible.Enabled = True
            CheckBubbleVisible.Enabled = True
        Else
            CheckImgVisible.Enabled = False
            CheckBubbleVisible.Enabled = False
        End If

        UCjQueryIcon1.SelectIcon(item.m_data_icon)

        RefreshTextLinkInPanel(item.m_branchLeft, txtLinkLeft)
        RefreshTextLinkInPanel(item.m_branchRight, txtLinkRight)

        panProps.Enabled = True

        ' Categories have no left link, so that row is hidden for them and shown for every other
        ' type.
        If item.m_itemType = UCItemEditor.ITEM_TYPE.CATEGORY Then
            Label8.Visible = False
            txtLinkLeft.Visible = False
            butLinkLeft.Visible = False
            butLinkLeftDelete.Visible = False

        Else
            Label8.Visible = True
            txtLinkLeft.Visible = True
            butLinkLeft.Visible = True
            butLinkLeftDelete.Visible = True
        End If

        ' The split (right link) panel follows the global split option, not the item type.
        PanelSplit.Visible = m_jQListview.m_splitbutton
    End Sub

    Private Sub txtCaption_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCaption.KeyDown
        ' Item field handlers are guarded by the presence of a selected item rather than by the
        ' init flag.
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return Then
            ' this prevents the ding
            e.SuppressKeyPress = True
            txtCaption_LostFocus(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtCaption_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCaption.LostFocus
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        ' Is there a real modification ?
        If UcItemEditor1.mis_edit.m_jQListItem.m_caption = txtCaption.Text Then Exit Sub


        ' Once the caption has really changed, it is pushed to undo, stored, committed to the
        ' list, and shown in the tree before regeneration.
        m_kernel.PushUndoModifyObject(m_objwrp, False)

        UcItemEditor1.mis_edit.m_jQListItem.m_caption = txtCaption.Text
        UcItemEditor1.CommitItemsToListLisview()

        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
        RedrawObject()
    End Sub


    Private Sub CheckBubbleVisible_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBubbleVisible.CheckedChanged
        If Not m_blnInitDone Then Exit Sub

        ' The comparison stops the undo push when FillItemPanel sets the box to the item's own
        ' value.
        If UcItemEditor1.mis_edit.m_jQListItem.m_bubbleVisible = CheckBubbleVisible.Checked Then
            Exit Sub
        End If

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        PanelBubbleCount.Enabled = CheckBubbleVisible.Checked
        UcItemEditor1.mis_edit.m_jQListItem.m_bubbleVisible = CheckBubbleVisible.Checked
        UcItemEditor1.CommitItemsToListLisview()

        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
        RedrawObject()
    End Sub

    Private Sub txtBubbleCount_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtBubbleCount.KeyDown
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return Then
            ' this prevents the ding
            e.SuppressKeyPress = True
            txtBubbleCount_LostFocus(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtBubbleCount_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBubbleCount.LostFocus
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        ' CInt rounds a decimal entry to the nearest integer, so "3.7" is stored as 4. Text that
        ' is not a number is replaced by the item's count.
        If Not IsNumeric(txtBubbleCount.Text) Then
            txtBubbleCount.Text = UcItemEditor1.mis_edit.m_jQListItem.m_bubbleCount.ToString
            Exit Sub
        End If
        ' An equal count, after CInt rounding, creates no undo entry and no redraw.
        If UcItemEditor1.mis_edit.m_jQListItem.m_bubbleCount = CInt(txtBubbleCount.Text) Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        UcItemEditor1.mis_edit.m_jQListItem.m_bubbleCount = CInt(txtBubbleCount.Text)
        UcItemEditor1.CommitItemsToListLisview()

        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
        RedrawObject()
    End Sub


    Private Sub UCjQueryIcon1_IconChanged(ByVal value As String) Handles UCjQueryIcon1.IconChanged

        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        ' Re-selecting the current icon, for example when FillItemPanel calls SelectIcon, makes no
        ' change.
        If UcItemEditor1.mis_edit.m_jQListItem.m_data_icon = value Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        UcItemEditor1.mis_edit.m_jQListItem.m_data_icon = value
        UcItemEditor1.CommitItemsToListLisview()

        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
        RedrawObject()
    End Sub

    ''' <summary>
    ''' Builds the text that shows a branch's link. Every prefix or suffix rule copies LinkTo as-is,
    ''' a gadget link shows its label, and a page link with an anchor parameter shows both joined,
    ''' for example "menu.pag" with "#anchor_5" gives "menu.pag#anchor_5". Any other non-empty
    ''' LinkTo is shown unchanged.
    ''' </summary>
    Private Sub RefreshTextLinkInPanel(ByVal b As LMHypKernelWrp11.CLMBranch, ByVal tb As TextBox)
        ' Cleared first, so a missing branch or an empty link leaves the box blank.
        tb.Text = ""
        If b Is Nothing Then Exit Sub
        If b.LinkTo = "" Then Exit Sub

        ' Mid returns whatever characters exist, so links shorter than the prefix simply do not
        ' match.
        If UCase(Mid(b.LinkTo, 1, 6)) = "MAILTO" Then tb.Text = b.LinkTo
        If UCase(Mid(b.LinkTo, 1, 4)) = "TEL:" Then tb.Text = b.LinkTo
        If UCase(Mid(b.LinkTo, 1, 8)) = "#ANCHOR_" Then tb.Text = b.LinkTo
        If UCase(Mid(b.LinkTo, 1, 11)) = "JAVASCRIPT:" Then tb.Text = b.LinkTo

        If IsExternalLink(b.LinkTo) Then tb.Text = b.LinkTo

        If UCase$(b.LinkTo).EndsWith("PAG") Then tb.Text = b.LinkTo
        If UCase$(b.LinkTo).EndsWith("EXE") Then tb.Text = b.LinkTo
        If UCase$(b.LinkTo).EndsWith("COM") Then tb.Text = b.LinkTo

        ' The gadget label is looked up by ID in the kernel's list; the last match wins, and with
        ' no match the text is "GADGET : " with nothing after it.
        If UCase$(Mid$(b.LinkTo, 1, 6)) = "GADGET" And b.GadgetID > 0 Then

            Dim tabID() As Integer
            Dim tabLabel() As String
            Dim i As Integer
            Dim n As String
            m_kernel.GetListGadget(tabID, tabLabel)
            For i = 0 To UBound(tabID)
                If tabID(i) = b.GadgetID Then n = tabLabel(i)
            Next

            tb.Text = "GADGET : " & n
        End If

        ' ancre du fichier courant
        ' ex: #anchor_org_menu.pag
        ' renvoyée sous la forme de 
        ' b.linkto = #anchor_org_menu.pag b.parameter=""
        ' renvoyée sous la forme de 
        ' b.linkto = org_menu.pag b.parameter="#anchor-58"

        Dim c As String
        c = b.LinkTo
        ' Lower-cased so the ".pag" test below ignores case.
        c = c.ToLower()
        If UCase$(Mid$(b.Parameter, 1, 8)) = "#ANCHOR_" And c.EndsWith(".pag") Then
            tb.Text = b.LinkTo & b.Parameter
        End If

        ' Fallback for any link that no rule above matched.
        If tb.Text = "" Then tb.Text = b.LinkTo
    End Sub

    Private Sub butLinkLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butLinkLeft.Click
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        Dim lang As String

        m_kernel.GetAppliactionLanguage(lang)

        Dim mbranch As New LMHypKernelWrp11.CLMBranch
        ' The dialog edits a copy, so Cancel leaves the item untouched; undo is pushed and the
        ' copy written back only on OK.
        UcItemEditor1.mis_edit.m_jQListItem.m_branchLeft.CopyTo(mbranch)

        Dim frm As New FormBranch(lang, m_kernel)
        frm.SetKernelBranch(m_kernel, mbranch)

        ' The first open application form is the dialog owner.
        Dim owner As Form = Application.OpenForms(0)
        If frm.ShowDialog(owner) = Windows.Forms.DialogResult.OK Then

            m_kernel.PushUndoModifyObject(m_objwrp, False)

            mbranch.CopyTo(UcItemEditor1.mis_edit.m_jQListItem.m_branchLeft)

            UcItemEditor1.CommitItemsToListLisview()

            RefreshTextLinkInPanel(mbranch, txtLinkLeft)
            RedrawObject()

        End If
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Sub butLinkLeftDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butLinkLeftDelete.Click
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        ' Only LinkTo is cleared; the branch's other fields are left as they were.
        UcItemEditor1.mis_edit.m_jQListItem.m_branchLeft.LinkTo = ""
        UcItemEditor1.CommitItemsToListLisview()

        RefreshTextLinkInPanel(UcItemEditor1.mis_edit.m_jQListItem.m_branchLeft, txtLinkLeft)
        RedrawObject()
    End Sub
    ' ***************************************************************************************
    ' Link right
    ' ***************************************************************************************
    Private Sub butLinkRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butLinkRight.Click
        ' Same flow as the left link, applied to the right branch and its text box.
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        Dim lang As String

        m_kernel.GetAppliactionLanguage(lang)

        Dim mbranch As New LMHypKernelWrp11.CLMBranch
        UcItemEditor1.mis_edit.m_jQListItem.m_branchRight.CopyTo(mbranch)

        Dim frm As New FormBranch(lang, m_kernel)
        frm.SetKernelBranch(m_kernel, mbranch)

        Dim owner As Form = Application.OpenForms(0)
        If frm.ShowDialog(owner) = Windows.Forms.DialogResult.OK Then

            m_kernel.PushUndoModifyObject(m_objwrp, False)

            mbranch.CopyTo(UcItemEditor1.mis_edit.m_jQListItem.m_branchRight)

            UcItemEditor1.CommitItemsToListLisview()

            RefreshTextLinkInPanel(mbranch, txtLinkRight)
            RedrawObject()

        End If
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Sub butLinkRightDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butLinkRightDelete.Click
        If UcItemEditor1.mis_edit Is Nothing Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        UcItemEditor1.mis_edit.m_jQListItem.m_branchRight.LinkTo = ""
        UcItemEditor1.CommitItemsToListLisview()

        RefreshTextLinkInPanel(UcItemEditor1.mis_edit.m_jQListItem.m_branchRight, txtLinkRight)
        RedrawObject()
    End Sub


    ''' <summary>
    ''' Performs the same steps as RedrawObject inline: undo, store the colour, notify the kernel,
    ''' regenerate.
    ''' </summary>
    Private Sub UCStyleCSS1_SettingChanged() Handles UCStyleCSS1.SettingChanged
        m_kernel.PushUndoModifyObject(m_objwrp, False)

        m_jQListview.m_ColorItem = UCStyleCSS1.Couleur
        ' Crée le canvas
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_jQListview.ReGenerate()
    End Sub

    Private Sub UCStyleCSS2_SettingChanged() Handles UCStyleCSS2.SettingChanged
        m_kernel.PushUndoModifyObject(m_objwrp, False)

        m_jQListview.m_ColorCategory = UCStyleCSS2.Couleur
        ' Crée le canvas
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_jQListview.ReGenerate()

    End Sub

    Private Sub Label6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label6.Click


    End Sub

    Private Sub ButPrjH1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButPrjH1.Click
        ' Shows the font dialog with the item font's colour string; the undo push and regeneration
        ' happen whatever the dialog result is.
        Dim lf As LMUtilRes11.CLogFont = m_jQListview.m_textFontItem

        Dim frm As New FormChooseFont(m_kernel)
        m_kernel.PushUndoModifyObject(m_objwrp, False)
        frm.ChooseFontStr(lf.fontcolorStr)

        ' Crée le canvas
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_jQListview.ReGenerate()

    End Sub

    Private Sub UCStyleCSS1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UCStyleCSS1.Load

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Same as ButPrjH1_Click, but for the category font.
        Dim lf As LMUtilRes11.CLogFont = m_jQListview.m_textFontCategory

        Dim frm As New FormChooseFont(m_kernel)
        m_kernel.PushUndoModifyObject(m_objwrp, False)
        frm.ChooseFontStr(lf.fontcolorStr)

        ' Crée le canvas
        m_kernel.ReflectPropertyChange(m_objwrp.objectname)
        m_jQListview.ReGenerate()
    End Sub

    Private Sub butFNSelUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butFNSelUp.Click
        ' *** this code deals with Image list
        Dim selFn As String
        ' The chooser starts from the current file name; an empty result means it was cancelled.
        selFn = OpenFile.GetImageFile(Me, txtFilename.Text, True)
        If selFn = "" Then Exit Sub
        ' Picking the same file again makes no change.
        If selFn = txtFilename.Text Then
            Exit Sub
        End If

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        txtFilename.Text = selFn

        ' The selected file becomes the item's image source and is committed to the list before
        ' the tree and output refresh.
        UcItemEditor1.mis_edit.m_jQListItem.m_imgSrc = txtFilename.Text
        UcItemEditor1.CommitItemsToListLisview()

        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
        RedrawObject()

    End Sub

    Private Sub CheckImgVisible_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckImgVisible.CheckedChanged
        If Not m_blnInitDone Then Exit Sub

        ' Equal values return early, which is what happens when FillItemPanel sets the box.
        If UcItemEditor1.mis_edit.m_jQListItem.m_imgVisible = CheckImgVisible.Checked Then Exit Sub

        m_kernel.PushUndoModifyObject(m_objwrp, False)

        ' The image panel is enabled together with the flag, mirroring FillItemPanel.
        ImagePanel.Enabled = CheckImgVisible.Checked
        UcItemEditor1.mis_edit.m_jQListItem.m_imgVisible = CheckImgVisible.Checked
        UcItemEditor1.CommitItemsToListLisview()

        UcItemEditor1.RefreshTree(UCItemEditor.MIstruct.root)
        RedrawObject()

    End Sub

End Class
