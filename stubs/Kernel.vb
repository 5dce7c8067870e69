' Stand-in for the host program (the web-page designer): its kernel library LMHypKernelWrp11.
' Not the real host: it holds the page, palette and paths that the plug-in asks for, and what
' only the whole host does (canvas, undo history, rendering) is a plain record of the calls.
Namespace LMHypKernelWrp11

    Public Class CLMKernel
        Public PageFile As String = ""
        Public WebPath As String = ""
        Public HTMLFile As String = ""
        Public PageVersion As Double = VersionStringToDouble("9.0.0.21")
        Public Language As String = "en-US"
        ''' <summary>Name → {opacity, r, g, b, lightness in percent}.</summary>
        Public Palette As New Dictionary(Of String, Double())
        Public Gadgets As New Dictionary(Of Integer, String)
        Public UndoCount As Integer
        ''' <summary>The canvas calls that the host would act on, in order.</summary>
        Public Log As New List(Of String)

        Public Event Rendered(ByVal objectname As String, ByVal css As String, ByVal html As String)

        ''' <summary>
        ''' In this stub, rendering only raises Rendered with the object name, CSS and HTML for a
        ''' listener to inspect; the host itself draws them on its canvas.
        ''' </summary>
        Public Sub Render(ByVal objectname As String, ByVal css As String, ByVal html As String)
            RaiseEvent Rendered(objectname, css, html)
        End Sub

        Public Sub FindColorInPalette(ByVal name As String, ByRef opac As Double, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer, ByRef a As Integer, ByVal flags As Integer)
            Dim c As Double() = Palette(name)
            opac = c(0) : r = CInt(c(1)) : g = CInt(c(2)) : b = CInt(c(3)) : a = CInt(c(4))
        End Sub

        Private Function PageFolder() As String
            Return IO.Path.GetDirectoryName(PageFile) & IO.Path.DirectorySeparatorChar
        End Function

        Private Shared Function IsFilePath(ByVal path As String) As Boolean
            Return path <> "" And Not path.Contains(":") And Not path.StartsWith("#") And Not path.StartsWith("www.")
        End Function

        Public Function FileToAbsolutePath(ByVal path As String) As String
            If Not IsFilePath(path) OrElse IO.Path.IsPathRooted(path) Then Return path
            Return PageFolder() & path
        End Function

        Public Function FileToRelatifPath(ByVal path As String) As String
            Dim folder As String = PageFolder()
            If IsFilePath(path) AndAlso path.StartsWith(folder) Then Return path.Substring(folder.Length)
            Return path
        End Function

        Public Function FileToRelatifPathWeb(ByVal path As String) As String
            Dim folder As String = (IO.Path.GetDirectoryName(HTMLFile) & "/").Replace("\"c, "/"c)
            path = path.Replace("\"c, "/"c)
            If path.StartsWith(folder) Then Return path.Substring(folder.Length)
            Return path
        End Function

        Public Function GetCurPageVersion() As Double
            Return PageVersion
        End Function

        Public Function VersionStringToDouble(ByVal version As String) As Double
            Dim v As Double = 0
            For Each part As String In version.Split("."c)
                v = v * 1000 + CInt(part)
            Next
            Return v
        End Function

        Public Function CheckFile(ByVal filename As String, ByVal flag1 As Integer, ByVal flag2 As Integer, ByVal page As String, ByVal objectname As String, ByVal message As String) As Boolean
            If filename = "" OrElse IO.File.Exists(filename) Then Return True
            Log.Add(message & ": " & filename)
            Return False
        End Function

        Public Function GetCurrentPageFilename() As String
            Return PageFile
        End Function

        Public Sub GetCurrentHTMLName(ByRef filename As String)
            filename = HTMLFile
        End Sub

        ''' <summary>0: no such file; 1: already in the web folder; 2: to be copied to dest.</summary>
        Public Function GetExportName(ByVal source As String, ByRef dest As String) As Integer
            If Not IO.File.Exists(source) Then Return 0
            dest = source
            If source.StartsWith(WebPath) Then Return 1
            dest = IO.Path.Combine(WebPath, "images", IO.Path.GetFileName(source))
            Return 2
        End Function

        Public Function FCopyCheckDate(ByVal source As String, ByVal dest As String) As Boolean
            If IO.File.Exists(dest) AndAlso IO.File.GetLastWriteTimeUtc(dest) >= IO.File.GetLastWriteTimeUtc(source) Then Return False
            IO.File.Copy(source, dest, True)
            Return True
        End Function

        ''' <summary>
        ''' In this stub, ReflectSizeChange, PlaceFloatingBoxs and ReflectPropertyChange only append
        ''' a line to Log, so a test can check which canvas calls were made and in what order; the
        ''' host itself acts on its canvas.
        ''' </summary>
        Public Sub ReflectSizeChange(ByVal objectname As String)
            Log.Add("ReflectSizeChange " & objectname)
        End Sub

        Public Sub PlaceFloatingBoxs()
            Log.Add("PlaceFloatingBoxs")
        End Sub

        Public Sub ReflectPropertyChange(ByVal objectname As String)
            Log.Add("ReflectPropertyChange " & objectname)
        End Sub

        Public Sub GetAppliactionLanguage(ByRef lang As String)
            lang = Language
        End Sub

        ''' <summary>
        ''' In this stub, the undo step is only counted in UndoCount, and obj and flag are ignored;
        ''' the host keeps an undo history instead.
        ''' </summary>
        Public Sub PushUndoModifyObject(ByVal obj As CLMObject, ByVal flag As Boolean)
            UndoCount += 1
        End Sub

        Public Sub GetListGadget(ByRef tabID() As Integer, ByRef tabLabel() As String)
            tabID = New List(Of Integer)(Gadgets.Keys).ToArray()
            tabLabel = New List(Of String)(Gadgets.Values).ToArray()
        End Sub
    End Class

    Public Class CLMObject
        Public IsCanBeParent As Boolean
        Public floating As Integer
        Public margin_top As Integer
        Public margin_bottom As Integer
        Public margin_left As Integer
        Public margin_right As Integer
        Public IsFullWidth As Integer
        Public objectname As String
        Public dllname As String
        Public h As Integer
        Private m_kernel As CLMKernel

        Public Sub New(ByVal kernel As CLMKernel, ByVal objectname As String, ByVal dllname As String)
            m_kernel = kernel
            Me.objectname = objectname
            Me.dllname = dllname
        End Sub

        Public Sub GetKernel(ByRef kern As CLMKernel)
            kern = m_kernel
        End Sub
    End Class

    Public Class CLMBranch
        Public LinkTo As String = ""
        Public jQEffect As String = ""
        Public Parameter As String = ""
        Public GadgetID As Integer

        Public Function IsBranchingSomewhere() As Boolean
            Return LinkTo <> ""
        End Function

        ''' <summary>A page (.pag) link becomes the name of its published page; any other link stays.</summary>
        Public Function GetLinkToForjQuery() As String
            If Not LinkTo.ToLower().EndsWith(".pag") Then Return LinkTo
            Dim name As String = LinkTo.Substring(LinkTo.LastIndexOfAny({"\"c, "/"c}) + 1)
            Return name.Substring(0, name.Length - 4) & ".html" & Parameter
        End Function

        Public Sub CopyTo(ByVal b As CLMBranch)
            b.LinkTo = LinkTo
            b.jQEffect = jQEffect
            b.Parameter = Parameter
            b.GadgetID = GadgetID
        End Sub
    End Class
End Namespace

Namespace KernFileIO
    ''' <summary>A page file: strings written one per line and read back in the same order.</summary>
    Public Class KernFileIO
        Private m_lines As New List(Of String)
        Private m_pos As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal filename As String)
            m_lines.AddRange(IO.File.ReadAllText(filename).Replace(vbCr, "").Split(ChrW(10)))
        End Sub

        Public Sub LoadStringW(ByRef s As String)
            If m_pos >= m_lines.Count Then Throw New IO.EndOfStreamException("Read past the end of the page file")
            s = m_lines(m_pos)
            m_pos += 1
        End Sub

        Public Sub WriteString(ByVal s As String)
            m_lines.Add(s)
        End Sub

        Public Sub WriteTo(ByVal filename As String)
            IO.File.WriteAllText(filename, String.Join(vbLf, m_lines))
        End Sub
    End Class
End Namespace
