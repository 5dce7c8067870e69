' Stand-in for the host program (the web-page designer): the controls and dialogs of its
' LMWebCreatorKernelRes11 library that the plug-in's panel uses, as plain working WinForms.
Namespace LMWebCreatorKernelRes11

    ''' <summary>A list of the kernel's palette colours; SettingChanged when the user picks one.</summary>
    Public Class UCLibColorCombo
        Inherits UserControl
        Public Event SettingChanged()
        Public CheckBoxTrans As Boolean
        Public ComboOffsetX As Integer
        Public HideTrans As Boolean
        Public LabelOffsetX As Integer
        Public NoPalette As Boolean
        Private WithEvents m_combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private m_couleur As String = ""

        Public Sub New()
            Controls.Add(m_combo)
        End Sub

        Public Sub Init(ByVal kernel As LMHypKernelWrp11.CLMKernel)
            m_combo.Items.Clear()
            For Each name As String In kernel.Palette.Keys
                m_combo.Items.Add(name)
            Next
            Couleur = m_couleur
        End Sub

        Public Property Couleur() As String
            Get
                Return m_couleur
            End Get
            Set(ByVal value As String)
                m_couleur = value
                m_combo.SelectedItem = value
            End Set
        End Property

        Private Sub m_combo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles m_combo.SelectionChangeCommitted
            m_couleur = CStr(m_combo.SelectedItem)
            RaiseEvent SettingChanged()
        End Sub
    End Class

    ''' <summary>The jQuery Mobile icon names, "None" first; IconChanged when the user picks one.</summary>
    Public Class UCjQueryIcon
        Inherits UserControl
        Public Event IconChanged(ByVal value As String)
        Private WithEvents m_combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Sub New()
            Controls.Add(m_combo)
        End Sub

        Public Sub Init()
            m_combo.Items.Clear()
            m_combo.Items.AddRange({"None", "arrow-l", "arrow-r", "arrow-u", "arrow-d", "delete", "plus", "minus", "check", "gear", "refresh", "forward", "back", "grid", "star", "alert", "info", "home", "search"})
        End Sub

        Public Sub SelectIcon(ByVal name As String)
            m_combo.SelectedItem = name
        End Sub

        Private Sub m_combo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles m_combo.SelectionChangeCommitted
            RaiseEvent IconChanged(CStr(m_combo.SelectedItem))
        End Sub
    End Class

    ''' <summary>Shows the object's name.</summary>
    Public Class UCManageNameAndAlt
        Inherits UserControl
        Private m_name As New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}

        Public Sub New()
            Controls.Add(m_name)
        End Sub

        Public Sub Init(ByVal kernel As LMHypKernelWrp11.CLMKernel, ByVal obj As LMHypKernelWrp11.CLMObject, ByVal presetName As String)
            m_name.Text = obj.objectname
        End Sub
    End Class

    ''' <summary>The link dialog: the branch's target and its jQuery Mobile transition.</summary>
    Public Class FormBranch
        Inherits Form
        Private m_branch As LMHypKernelWrp11.CLMBranch
        Private m_link As New TextBox With {.Left = 10, .Top = 10, .Width = 280}
        Private m_effect As New ComboBox With {.Left = 10, .Top = 40, .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}

        Public Sub New(ByVal lang As String, ByVal kernel As LMHypKernelWrp11.CLMKernel)
            Text = "Link"
            ClientSize = New Size(300, 110)
            m_effect.Items.AddRange({"", "fade", "pop", "flip", "turn", "flow", "slidefade", "slide", "slideup", "slidedown", "none"})
            Dim ok As New Button With {.Text = "OK", .Left = 130, .Top = 75, .DialogResult = DialogResult.OK}
            Dim cancel As New Button With {.Text = "Cancel", .Left = 215, .Top = 75, .DialogResult = DialogResult.Cancel}
            Controls.AddRange({m_link, m_effect, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        Public Sub SetKernelBranch(ByVal kernel As LMHypKernelWrp11.CLMKernel, ByVal branch As LMHypKernelWrp11.CLMBranch)
            m_branch = branch
            m_link.Text = branch.LinkTo
            m_effect.SelectedItem = branch.jQEffect
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                m_branch.LinkTo = m_link.Text
                m_branch.jQEffect = CStr(m_effect.SelectedItem)
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>The font dialog, on a font string of LMUtilRes11.CLogFont.</summary>
    Public Class FormChooseFont
        Public Sub New(ByVal kernel As LMHypKernelWrp11.CLMKernel)
        End Sub

        Public Function ChooseFontStr(ByRef fontcolorStr As String) As Boolean
            Dim lf As New LMUtilRes11.CLogFont("", 0, 0)
            lf.fontcolorStr = fontcolorStr
            Using dlg As New FontDialog With {.ShowColor = True, .Font = lf.CreateFont(), .Color = lf.col}
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                lf.lfFaceName = dlg.Font.Name
                lf.lfHeight = -CInt(Math.Round(dlg.Font.SizeInPoints * 96 / 72))
                lf.lfWeight = If(dlg.Font.Bold, 700, 400)
                lf.lfItalic = If(dlg.Font.Italic, 1, 0)
                lf.lfUnderline = If(dlg.Font.Underline, 1, 0)
                lf.col = dlg.Color
            End Using
            fontcolorStr = lf.fontcolorStr
            Return True
        End Function
    End Class

    Public Class ClassOpenFile
        Public m_kernel As LMHypKernelWrp11.CLMKernel

        ''' <summary>An open-file dialog for images; "" when cancelled.</summary>
        Public Function GetImageFile(ByVal owner As IWin32Window, ByVal current As String, ByVal flag As Boolean) As String
            Using dlg As New OpenFileDialog With {.Filter = "Images|*.png;*.jpg;*.jpeg;*.gif|All files|*.*", .FileName = current}
                If dlg.ShowDialog(owner) <> DialogResult.OK Then Return ""
                Return dlg.FileName
            End Using
        End Function
    End Class
End Namespace
