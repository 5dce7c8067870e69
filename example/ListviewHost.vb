''' <summary>
''' ListviewHost PAGE: does the host's part for one list object. Loads it from the page file PAGE
''' (or makes a new one), shows its settings panel beside a preview of its CSS and HTML, and when
''' the window closes saves PAGE and publishes it as HTML beside it.
''' </summary>
Module ListviewHost
    ''' <summary>
    ''' WithEvents lets m_kernel_Rendered handle the kernel's Rendered event, so each render of the
    ''' object refreshes the preview and the status line.
    ''' </summary>
    Private WithEvents m_kernel As New LMHypKernelWrp11.CLMKernel
    Private m_preview As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private m_status As New Label With {.Dock = DockStyle.Bottom}

    Sub Main(ByVal args() As String)
        ' The full path fixes the folder that the other paths derive from: for example,
        ' C:\site\a.pag gives the web path C:\site and the HTML file C:\site\a.html.
        Dim page As String = IO.Path.GetFullPath(args(0))
        m_kernel.PageFile = page
        m_kernel.WebPath = IO.Path.GetDirectoryName(page)
        m_kernel.HTMLFile = IO.Path.ChangeExtension(page, ".html")
        ' UCLibColorCombo.Init lists these palette keys as its choices, so the panel's colour
        ' lists offer these four names.
        m_kernel.Palette("GlobalColor1") = {1, 255, 255, 255, 100}
        m_kernel.Palette("GlobalRollover") = {1, 56, 152, 216, 55}
        m_kernel.Palette("GlobalSelect") = {1, 240, 240, 240, 90}
        m_kernel.Palette("GlobalText") = {1, 34, 34, 34, 13}

        Dim obj As New OBJjQListview()
        obj.Init(New LMHypKernelWrp11.CLMObject(m_kernel, "listview1", "LMjQListview.dll"))
        ' A missing page means a new, blank object. An existing page that fails to load ends the
        ' program before the close handler is attached, so the unread file is never overwritten.
        If IO.File.Exists(page) AndAlso Not obj.Load(New KernFileIO.KernFileIO(page)) Then
            MessageBox.Show("Could not read " & page)
            Return
        End If

        Dim form As New Form With {.Text = "ListviewHost - " & page, .ClientSize = New Size(900, 700)}
        Dim tabs As New TabControl With {.Dock = DockStyle.Left, .Width = 320}
        Dim tab As New TabPage("Object")
        tabs.TabPages.Add(tab)
        ' The Fill control goes first because WinForms docks from the end of the collection.
        ' m_status takes the bottom, tabs takes the left, and m_preview fills what remains.
        form.Controls.AddRange({m_preview, tabs, m_status})
        obj.ShowTabElement(tab)
        ' The preview is filled at once, through the Rendered event, instead of waiting for the
        ' first edit.
        obj.ReGenerate()
        ' Publish runs only after the window has closed, so the saved page holds every edit made
        ' in the panel.
        AddHandler form.FormClosed, Sub() Publish(obj, page)
        Application.Run(form)
    End Sub

    Private Sub m_kernel_Rendered(ByVal objectname As String, ByVal css As String, ByVal html As String) Handles m_kernel.Rendered
        ' The first Replace turns CRLF into LF so that the second does not double it. The
        ' multiline TextBox breaks lines only on CRLF.
        m_preview.Text = (css & vbLf & vbLf & html).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        m_preview.Select(0, 0)
        ' UndoCount rises by one on each PushUndoModifyObject, so the status counts the edits
        ' made.
        m_status.Text = "Undo steps: " & m_kernel.UndoCount
    End Sub

    Private Sub Publish(ByVal obj As OBJjQListview, ByVal page As String)
        Dim fio As New KernFileIO.KernFileIO()
        obj.Save(fio)
        fio.WriteTo(page)

        Dim css As New KernFileIO.KernFileIO()
        obj.ExportCSSObject(css, "#" & obj.ObjectName & " { position: relative; height: 0px; }", "", "", 1, True, 0, 0, 0, 0)
        Dim html As New KernFileIO.KernFileIO()
        html.WriteString("<!DOCTYPE html>" & vbLf & "<html><head><meta charset=""utf-8""><style>")
        Dim s As String = Nothing
        css.LoadStringW(s)
        html.WriteString(s)
        ' data-role "page" and "content" are the jQuery Mobile page and content wrappers around
        ' the object's markup.
        html.WriteString("</style></head><body><div data-role=""page""><div data-role=""content"">")
        obj.ExportHTMLLayoutObjectPre(html, "", "", "", "", 0)
        html.WriteString("</div></div></body></html>")
        ' HTMLFile is the page path with a .html extension, as set in Main.
        html.WriteTo(m_kernel.HTMLFile)
    End Sub
End Module
