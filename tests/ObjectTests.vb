''' <summary>Jobs 1–7: the list object as the host drives it.</summary>
Public Class ObjectTests

    ''' <summary>
    ''' With a light GlobalRollover colour, the item text comes out black, while category text stays
    ''' white from NewKernel's GlobalSelect entry. So item text follows GlobalRollover and category
    ''' text follows GlobalSelect, as the defaults that later tests override also show.
    ''' </summary>
    <Fact>
    Public Sub NewObjectHasOneCategoryTwoItemsAndPaletteTextColours()
        Dim k As CLMKernel = NewKernel()
        k.Palette("GlobalRollover") = {1, 200, 200, 50, 50}
        Dim o As OBJjQListview = NewList(k)
        Assert.Equal({"Category1", "Item1", "Item2"}, {o.GetListItem(0).m_caption, o.GetListItem(1).m_caption, o.GetListItem(2).m_caption})
        Assert.Equal(UCItemEditor.ITEM_TYPE.CATEGORY, o.GetListItem(0).m_itemType)
        ' The default object is full width (-1). HostQueriesAndListCalls sets this to 0 to show
        ' how it changes the anchor flags.
        Assert.Equal(-1, o.m_objectwrp.IsFullWidth)
        Assert.Equal(7, o.m_objectwrp.margin_top)
        Assert.Equal(1, o.m_objectwrp.floating)
        Assert.Equal(Color.FromArgb(255, 0, 0, 0), o.m_textFontItem.col)
        Assert.Equal(Color.FromArgb(255, 255, 255, 255), o.m_textFontCategory.col)
    End Sub

    ''' <summary>
    ''' Swapping the rollover channels flips the item text to white. Removing GlobalSelect shows
    ''' that a palette name the kernel lacks leaves the category font exactly as a bare new object
    ''' has it.
    ''' </summary>
    <Fact>
    Public Sub DarkPaletteColourGivesWhiteTextAndAFailedLookupLeavesTheFont()
        Dim k As CLMKernel = NewKernel()
        k.Palette("GlobalRollover") = {1, 50, 50, 200, 50}
        k.Palette.Remove("GlobalSelect")
        Dim o As OBJjQListview = NewList(k)
        Assert.Equal(Color.FromArgb(255, 255, 255, 255), o.m_textFontItem.col)
        Assert.Equal(New OBJjQListview().m_textFontCategory.col, o.m_textFontCategory.col)
    End Sub

    ''' <summary>
    ''' Saves into a fresh stream and loads into a second list on the same kernel, so paths relative
    ''' to that kernel's page resolve back to the same absolute files.
    ''' </summary>
    Private Function SaveAndLoad(ByVal k As CLMKernel, ByVal o As OBJjQListview) As OBJjQListview
        Dim fio As New KernFileIO.KernFileIO()
        o.Save(fio)
        Dim loaded As OBJjQListview = NewList(k)
        Assert.True(loaded.Load(fio))
        Return loaded
    End Function

    <Fact>
    Public Sub SaveThenLoadGivesTheSameList()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        o.m_themeCategorie = "b"
        o.m_splitbutton = True
        o.m_search = True
        o.m_searchQ = "find a row"
        o.m_ColorItem = "GlobalSelect"
        ' The font string is a tilde-joined family, then size, weight, flags and three colour
        ' values. PublishedCssHasGradientsFontsAndNoHeight shows how each part reaches the CSS.
        o.m_textFontItem.fontcolorStr = "Times~New~Roman -20 700 1 0 10 20 30"
        Dim li As jQListItem = o.GetListItem(1)
        li.m_caption = "First item"
        li.m_bubbleVisible = True
        li.m_bubbleCount = 12
        li.m_data_icon = "star"
        ' Links and images are given as absolute paths under the page folder, so the save can
        ' store them relative to it, as the raw line checked at the end shows.
        li.m_branchLeft.LinkTo = IO.Path.Combine(IO.Path.GetDirectoryName(k.PageFile), "other page.pag")
        li.m_branchLeft.jQEffect = "slide"
        li.m_branchRight.LinkTo = "mailto:a@b.c"
        li.m_imgVisible = True
        li.m_imgSrc = IO.Path.Combine(IO.Path.GetDirectoryName(k.PageFile), "pics", "a b.png")
        Dim l As OBJjQListview = SaveAndLoad(k, o)
        Assert.Equal({"b", "find a row", "GlobalSelect", "Times~New~Roman -20 700 1 0 10 20 30"}, {l.m_themeCategorie, l.m_searchQ, l.m_ColorItem, l.m_textFontItem.fontcolorStr})
        ' Rounded corners are on by default and numbering off, and both survive the round trip
        ' without being set.
        Assert.True(l.m_splitbutton And l.m_search And l.m_roundedcorners And Not l.m_numberedItems)
        Assert.Equal(3, l.GetListItemCount())
        Dim r As jQListItem = l.GetListItem(1)
        Assert.Equal({"First item", "12", "True", "star", li.m_branchLeft.LinkTo, "slide", "mailto:a@b.c", "True", li.m_imgSrc},
                     {r.m_caption, CStr(r.m_bubbleCount), CStr(r.m_bubbleVisible), r.m_data_icon, r.m_branchLeft.LinkTo, r.m_branchLeft.jQEffect, r.m_branchRight.LinkTo, CStr(r.m_imgVisible), r.m_imgSrc})
        ' A row with no links reloads with empty strings rather than Nothing.
        Assert.Equal({"", ""}, {l.GetListItem(2).m_branchLeft.LinkTo, l.GetListItem(2).m_branchRight.LinkTo})
        Dim line As String = Nothing
        Dim fio As New KernFileIO.KernFileIO()
        o.Save(fio)
        ' The eighth string written is the row at index 1, after six header strings and the
        ' category row. Saved spaces become "~_~", and paths are relative to the page folder with
        ' forward slashes.
        For i As Integer = 1 To 8 : fio.LoadStringW(line) : Next
        Assert.StartsWith("[item First~_~item 0 12 1 star other~_~page.pag slide 1 pics/a~_~b.png", line)
    End Sub

    ''' <summary>
    ''' With m_splitbutton left off, a right link is not written, so it reloads as empty.
    ''' </summary>
    <Fact>
    Public Sub RightLinksAreSavedOnlyWithSplitButtons()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        o.GetListItem(1).m_branchRight.LinkTo = "http://x.org"
        Assert.Equal("", SaveAndLoad(k, o).GetListItem(1).m_branchRight.LinkTo)
    End Sub

    ''' <summary>
    ''' An older PageVersion makes Load read the shorter row layout that has no image fields. The
    ''' image then defaults to hidden with an empty source, while the right link and its effect
    ''' still load from their positions.
    ''' </summary>
    <Fact>
    Public Sub OldPagesHaveNoImageFields()
        Dim k As CLMKernel = NewKernel()
        k.PageVersion = k.VersionStringToDouble("9.0.0.20")
        Dim fio As New KernFileIO.KernFileIO()
        ' The stream holds six header strings, one row, the "[~]" row terminator, two colour names
        ' and two font strings.
        For Each s As String In {"None", "None", "None", "None", "1 0 1 0 0 0 ", "NULL", "[item Old~_~one 0 3 1 None NULL NULL http://r.org fade ]", "[~]", "GlobalRollover", "GlobalSelect", "Arial -16 400 0 0 0 0 0", "Arial -16 700 0 0 0 0 0"}
            fio.WriteString(s)
        Next
        Dim o As OBJjQListview = NewList(k)
        Assert.True(o.Load(fio))
        Dim r As jQListItem = o.GetListItem(0)
        Assert.Equal({"Old one", "False", "", "http://r.org", "fade"}, {r.m_caption, CStr(r.m_imgVisible), r.m_imgSrc, r.m_branchRight.LinkTo, r.m_branchRight.jQEffect})
    End Sub

    ''' <summary>
    ''' Without the "[~]" line after the rows, Load returns False instead of reading on.
    ''' </summary>
    <Fact>
    Public Sub LoadWithoutTheItemTerminatorFails()
        Dim fio As New KernFileIO.KernFileIO()
        For Each s As String In {"None", "None", "None", "None", "1 0 0 0 0 0 ", "NULL", "[item A 0 0 0 None NULL NULL 0 NULL ]"}
            fio.WriteString(s)
        Next
        Assert.False(NewList(NewKernel()).Load(fio))
    End Sub

    ''' <summary>
    ''' Reads every string the export wrote. The loop ends only when LoadStringW throws
    ''' EndOfStreamException at the end of the stream.
    ''' </summary>
    Private Function ExportHTML(ByVal o As OBJjQListview) As String
        Dim fio As New KernFileIO.KernFileIO()
        o.ExportHTMLLayoutObjectPre(fio, "", "", "", "", 0)
        Dim html As String = ""
        Try
            Do
                Dim s As String = Nothing
                fio.LoadStringW(s)
                html &= s
            Loop
        Catch ex As IO.EndOfStreamException
        End Try
        Return html
    End Function

    <Fact>
    Public Sub PublishedHtmlHasTheListItsOptionsAndItsRows()
        Dim o As OBJjQListview = NewList(NewKernel())
        o.m_numberedItems = True
        o.m_themeCategorie = "b"
        o.m_search = True
        o.m_searchQ = "Find"
        o.m_auto_bubbles = True
        o.m_splitbutton = True
        o.m_themeBubbleItem = "e"
        o.m_textFontItem.lfItalic = 1
        Dim li As jQListItem = o.GetListItem(1)
        li.m_branchLeft.LinkTo = "/site/next.pag"
        li.m_branchLeft.jQEffect = "pop"
        li.m_data_icon = "star"
        li.m_bubbleVisible = True
        li.m_bubbleCount = 4
        li.m_branchRight.LinkTo = "tel:123"
        Dim html As String = ExportHTML(o)
        ' Numbering turns the list into an ol. The list theme is the object's name, and the
        ' divider theme is m_themeCategorie. The filter attributes come from m_search and
        ' m_searchQ.
        Assert.StartsWith("<ol id=""list1"" data-role=""listview"" data-theme=""list1"" data-dividertheme=""b"" data-inset=""true"" data-filter=""true"" data-filter-placeholder = ""Find"">", html)
        ' With m_auto_bubbles, the category row carries a count of the two item rows under it.
        Assert.Contains("<li data-theme=""list1"" data-role=""list-divider"" class = """">Category1<span class=""ui-li-count"">2</span></li>", html)
        ' A link to a .pag file is published as the page's .html name with the folder dropped. The
        ' explicit bubble uses m_themeBubbleItem, and the split button adds a second anchor for
        ' the right link.
        Assert.Contains("<li data-icon=""star"" class = "" text-italic "">" & "<a href=""next.html"" data-transition=""pop"">Item1<span class=""ui-li-count"" data-count-theme=""e"">4</span></a><a href=""tel:123"" data-transition=""""></a></li>", html)
        ' A row without an icon gets data-icon="false", and a row without a link still gets an
        ' empty href.
        Assert.Contains("<li data-icon=""false"" class = "" text-italic ""><a href=''>Item2</a></li>", html)
        Assert.EndsWith("</ol>" & vbCrLf, html)
    End Sub

    ''' <summary>
    ''' Rows are 0 Category1, 1 Item1, 2 Item2, 3 Cat2, 4 Item3. From 0 the count stops at Cat2,
    ''' giving 2. From 3 it reaches the end, giving 1. From the last row nothing follows, giving 0.
    ''' </summary>
    <Fact>
    Public Sub CountBubblesCountTheRowsUpToTheNextCategory()
        Dim o As OBJjQListview = NewList(NewKernel())
        Item(o, "Cat2", UCItemEditor.ITEM_TYPE.CATEGORY)
        Item(o, "Item3")
        Assert.Equal(2, o.CountBubblesFrom(0))
        Assert.Equal(1, o.CountBubblesFrom(3))
        Assert.Equal(0, o.CountBubblesFrom(4))
    End Sub

    ''' <summary>
    ''' Automatic categories publish data-autodividers, and no bubble count is written even though
    ''' m_auto_bubbles is set.
    ''' </summary>
    <Fact>
    Public Sub AutomaticBubblesAreSkippedUnderAutomaticCategories()
        Dim o As OBJjQListview = NewList(NewKernel())
        o.m_auto_bubbles = True
        o.m_auto_categorie = True
        Dim html As String = ExportHTML(o)
        Assert.Contains("data-autodividers=""true""", html)
        Assert.DoesNotContain("ui-li-count", html)
    End Sub

    ''' <summary>
    ''' With every row removed, the export writes nothing. ReGenerate still renders one blank
    ''' &amp;nbsp; row, but it does not add that row to the list.
    ''' </summary>
    <Fact>
    Public Sub AnEmptyListPublishesNothingAndRendersOneBlankRow()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        While o.GetListItemCount() > 0
            o.RemoveListItem(0)
        End While
        Assert.Equal("", ExportHTML(o))
        Dim rendered As String = ""
        AddHandler k.Rendered, Sub(n, css, html) rendered = html
        o.ReGenerate()
        Assert.Contains("<a href=''>&nbsp;</a></li>", rendered)
        Assert.Equal(0, o.GetListItemCount())
    End Sub

    <Fact>
    Public Sub PublishedCssHasGradientsFontsAndNoHeight()
        Dim o As OBJjQListview = NewList(NewKernel())
        o.m_textFontCategory.fontcolorStr = "Times~New~Roman -20 700 0 0 1 2 3"
        Dim fio As New KernFileIO.KernFileIO()
        ' The incoming rule has its height declaration removed, while left and width pass through.
        o.ExportCSSObject(fio, "#list1 { left: 10px; height: 200px; width: 300px; }", "", "", 1, True, 10, 20, 300, 200)
        Dim css As String = Nothing
        fio.LoadStringW(css)
        Assert.StartsWith("#list1 { left: 10px; width: 300px; }#list1 .ui-li, #list1 .ui-li .ui-btn-text a { color: rgb(255, 255, 255)", css)
        ' The 80 prefix in the filter colours and the 0.500 alpha in the gradient match the 0.5
        ' that NewKernel puts first in GlobalRollover.
        Assert.Contains("startColorstr=#80FF3333,endColorstr=#80CC0000", css)
        Assert.Contains("linear-gradient(to bottom, rgba(255, 51, 51, 0.500) 0%, rgba(204, 0, 0, 0.500) 100%)", css)
        Assert.Contains("border-bottom: 1px solid rgba(204, 0, 0, 0.500);", css)
        ' The category font string becomes CSS. Tildes turn back into spaces, -20 becomes 20px,
        ' 700 becomes the weight, and the last three numbers become the rgb colour.
        Assert.Contains("#list1 .ui-li.ui-li-divider, #list1 .ui-li.ui-li-divider .ui-btn-text a { color: rgb(1, 2, 3); text-shadow: 0 0px;" & vbCrLf & "font-weight: 700;" & vbCrLf & "font-family: ""Times New Roman"";" & vbCrLf & "font-size: 20px !important;", css)
        Assert.Contains("rgba(255, 255, 255, 1.000) 0%, rgba(240, 194, 194, 1.000) 100%", css)
    End Sub

    ''' <summary>
    ''' An image outside the web folder is copied into web/images, and one already inside keeps its
    ''' relative name. A .bmp comes back as a png path named from the page and the object, and a URL
    ''' passes through unchanged.
    ''' </summary>
    <Fact>
    Public Sub ItemImagesAreCopiedIntoTheWebFolder()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        Dim outside As String = IO.Path.Combine(IO.Path.GetDirectoryName(k.PageFile), "photo.png")
        IO.File.WriteAllText(outside, "png")
        Assert.Equal("images/photo.png", o.GetImageFilenameForHTML(outside))
        Assert.True(IO.File.Exists(IO.Path.Combine(k.WebPath, "images", "photo.png")))
        Dim inside As String = IO.Path.Combine(k.WebPath, "own.gif")
        Assert.Equal("own.gif", o.GetImageFilenameForHTML(inside))
        Assert.Equal("images/page_list1.png", o.GetImageFilenameForHTML(IO.Path.Combine(k.WebPath, "doc.bmp")))
        Assert.Equal("http://x.org/a.png", o.GetImageFilenameForHTML("http://x.org/a.png"))
    End Sub

    ''' <summary>
    ''' CopyFrom copies the settings and the link details of each row. The asserts after the copy
    ''' show that the copy's font and rows are separate objects, so editing them leaves the source
    ''' unchanged.
    ''' </summary>
    <Fact>
    Public Sub CopyHasEverySettingAndItsOwnItems()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        o.m_splitbutton = True
        o.m_searchQ = "q"
        o.m_ColorCategory = "GlobalRollover"
        o.GetListItem(1).m_branchLeft.LinkTo = "http://x.org"
        o.GetListItem(1).m_branchLeft.Parameter = "#anchor_1"
        Dim c As OBJjQListview = NewList(k, "list2")
        c.CopyFrom(o)
        Assert.True(c.m_splitbutton)
        Assert.Equal({"q", "GlobalRollover", "http://x.org", "#anchor_1"}, {c.m_searchQ, c.m_ColorCategory, c.GetListItem(1).m_branchLeft.LinkTo, c.GetListItem(1).m_branchLeft.Parameter})
        c.m_textFontItem.fontcolorStr = "Times -20 700 0 0 1 2 3"
        Assert.Equal("Arial -16 400 0 0 255 255 255", o.m_textFontItem.fontcolorStr)
        c.GetListItem(1).m_caption = "changed"
        c.GetListItem(1).m_branchLeft.LinkTo = "changed"
        Assert.Equal({"Item1", "http://x.org"}, {o.GetListItem(1).m_caption, o.GetListItem(1).m_branchLeft.LinkTo})
    End Sub

    ''' <summary>
    ''' Records what the list does to its tab object. Init and InitTP keep their arguments, and
    ''' Visible shows whether SetTabActions hid it.
    ''' </summary>
    Public Class TabStandIn
        Public Visible As Boolean = True
        Public Args As Object()
        Public Sub Init(ByVal obj As CLMObject, ByVal name As String)
            Args = {obj, name}
        End Sub
        Public Sub InitTP(ParamArray args As Object())
            Me.Args = args
        End Sub
    End Class

    <Fact>
    Public Sub HostQueriesAndListCalls()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        Assert.Equal({"list1", "jQListview {", "ListView"}, {o.ObjectName, o.SetPageMarkerTag(), o.GetPresetName()})
        Assert.Same(o, DirectCast(o.GetPropertyClass(), jQListviewPropertyClass).m_jQListview)
        Dim f(5) As Boolean
        ' At full width only the first anchor flag is set. Once IsFullWidth is 0, the third and
        ' fifth flags are set as well.
        o.GetAnchorFlags(f(0), f(1), f(2), f(3), f(4), f(5))
        Assert.Equal({True, False, False, False, False, False}, f)
        o.m_objectwrp.IsFullWidth = 0
        o.GetAnchorFlags(f(0), f(1), f(2), f(3), f(4), f(5))
        Assert.True(f(2) And f(4))
        Dim w As Integer = 5, h As Integer = 5
        ' Both sizes are overwritten with 0, even though they were passed in as 5.
        o.GetDefaultWH(w, h)
        Assert.Equal({0, 0, 0}, {w, h, o.WantLink()})
        Assert.Equal({False, True, False}, {o.WantDefaultMouseEvents(), o.WantDefaultVisualActions(), o.WantDefaultControlBarActions()})
        Dim t As New TabStandIn()
        o.SetTabOptions(t)
        Assert.Equal("ListView", t.Args(1))
        o.SetTabPosition(t)
        Assert.Equal(10, t.Args.Length)
        o.SetTabActions(t)
        Assert.False(t.Visible)
        Dim kern As CLMKernel = Nothing
        o.m_objectwrp.GetKernel(kern)
        Assert.Same(k, kern)
        Dim added As jQListItem = Item(o, "Item3")
        ' AppendListItem adds the new row at the end and hands it back through its ByRef argument.
        Assert.Same(added, o.GetListItem(3))
        o.RemoveListItem(0)
        Assert.Equal(3, o.GetListItemCount())
        Assert.Equal("Item1", o.GetListItem(0).m_caption)
    End Sub

    ''' <summary>
    ''' CalculateSize takes the height from m_bitmap, then logs one resize for this object and one
    ''' reflow of floating boxes.
    ''' </summary>
    <Fact>
    Public Sub CalculateSizeTakesTheRenderedHeightThenReflows()
        Dim k As CLMKernel = NewKernel()
        Dim o As OBJjQListview = NewList(k)
        o.m_bitmap = New Bitmap(10, 120)
        o.CalculateSize()
        Assert.Equal(120, o.m_objectwrp.h)
        Assert.Equal({"ReflectSizeChange list1", "PlaceFloatingBoxs"}, k.Log)
        Assert.True(o.m_doDraw)
        ' A second call at the same height adds no log entries.
        o.CalculateSize()
        Assert.Equal(2, k.Log.Count)
    End Sub
End Class
