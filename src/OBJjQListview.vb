' Implements a page object that renders a jQuery Mobile listview. It keeps list-wide settings and
' an ArrayList of jQListItem entries, saves them through KernFileIO as space-separated text
' records, and exports them as a ul/ol of li elements plus CSS built from palette colours. Init
' must run first: it sets the property class, the wrapper defaults, three starter entries and the
' text colours. Load reads back exactly what Save writes, with item records ended by a "[~]" line.
' The HTML id and every CSS selector come from ObjectName, which keeps the markup and the styles
' matched.
Imports System.Globalization
Imports LMWebCreatorKernelRes11

Public Class OBJjQListview
	Inherits CLMManageObjectSnap

    ''' <summary>
    ''' Used by GetImageFilenameForHTML to produce the exported name for images that are not gif,
    ''' jpg, jpeg or png.
    ''' </summary>
    Public m_vbh As New VBHelpers()

    ''' <summary>
    ''' BuildHTMLString overwrites this with ObjectName before it reads it.
    ''' </summary>
    Public m_themeItem As String = "None"
    ''' <summary>
    ''' The value "None" means BuildHTMLString leaves out the matching data-dividertheme attribute.
    ''' </summary>
    Public m_themeCategorie As String = "None"
    ''' <summary>
    ''' Emitted as data-count-theme on automatic category bubbles unless it is "None".
    ''' </summary>
    Public m_themeBubbleCategorie As String = "None"
    ''' <summary>
    ''' Emitted as data-count-theme on per-item bubbles unless it is "None".
    ''' </summary>
    Public m_themeBubbleItem As String = "None"
    ''' <summary>
    ''' This flag and the five after it, leaving out m_searchQ, are saved together on one line as
    ''' 1/0 tokens in declaration order.
    ''' </summary>
    Public m_roundedcorners As Boolean = True
    Public m_numberedItems As Boolean = False
    ''' <summary>
    ''' When True, every saved item record carries two extra fields for the right branch, and
    ''' BuildHTMLString appends a second anchor to each item.
    ''' </summary>
    Public m_splitbutton As Boolean = False
    Public m_search As Boolean = False
    ''' <summary>
    ''' Placeholder text for the filter box. It is saved with spaces encoded and is written as
    ''' "NULL" when empty.
    ''' </summary>
    Public m_searchQ As String = ""
    Public m_auto_categorie As Boolean = False
    Public m_auto_bubbles As Boolean = False
    Public m_border_radius As Integer = 12
    Public m_border_thickness As Integer = 1
    ''' <summary>
    ''' CalculateSize copies this bitmap's height to the wrapper; Nothing means no resize.
    ''' </summary>
    Public m_bitmap As System.Drawing.Bitmap = Nothing
    ''' <summary>
    ''' Palette colour name resolved by FindColorInPalette, both for the item CSS gradient and for
    ''' picking the item text colour in Init.
    ''' </summary>
    Public m_ColorItem As String = "GlobalRollover"
    Public m_ColorCategory As String = "GlobalSelect"
    ''' <summary>
    ''' The weights 400 and 700 are later written verbatim as the CSS font-weight of items and
    ''' categories.
    ''' </summary>
    Public m_textFontItem As New LMUtilRes11.CLogFont("Arial", -16, 400)
    Public m_textFontCategory As New LMUtilRes11.CLogFont("Arial", -16, 700)
    ''' <summary>
    ''' Left empty; all setup happens in Init, after the base class has been initialised.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides Sub Init(ByVal objet As Object)
        MyBase.Init(objet)

        ' GetPropertyClass returns this object, which is bound to both the wrapper and this
        ' instance.
        m_netcomclass = New LMjQListview.jQListviewPropertyClass(m_objectwrp, Me)

        SupportsApparition = True
        SupportsFrame = True

        ' The object cannot hold child objects and gets margins of 7 at top and bottom and 10 at
        ' left and right.
        m_objectwrp.IsCanBeParent = False
        m_objectwrp.floating = 1
        m_objectwrp.margin_top = 7
        m_objectwrp.margin_bottom = 7
        m_objectwrp.margin_left = 10
        m_objectwrp.margin_right = 10

        ' Starter content is one category followed by two items, each captioned with a resource
        ' string plus a number. Load and CopyFrom clear these.
        m_items.Add(New jQListItem(m_kernel, UCItemEditor.ITEM_TYPE.CATEGORY, m_ResMan.GetString("RES_CATNAME") & "1"))
        m_items.Add(New jQListItem(m_kernel, UCItemEditor.ITEM_TYPE.ITEM, m_ResMan.GetString("RES_ITEMNAME") & "1"))
        m_items.Add(New jQListItem(m_kernel, UCItemEditor.ITEM_TYPE.ITEM, m_ResMan.GetString("RES_ITEMNAME") & "2"))

        ' GetAnchorFlags sets the left and right anchors only when this is 0, so the default of -1
        ' leaves both off.
        m_objectwrp.IsFullWidth = -1

        ' Picks black text when at least two of r, g and b exceed 127, and white otherwise. For
        ' example, r=200, g=150, b=20 gives black, and r=200, g=50, b=50 gives white. Any
        ' exception is swallowed, which leaves the colours as they were.
        Try
            Dim opac As Double, r As Integer, g As Integer, b As Integer, a As Integer
            m_kernel.FindColorInPalette(m_ColorItem, opac, r, g, b, a, -1)
            If (r > 127 And g > 127) Or (g > 127 And b > 127) Or (b > 127 And r > 127) Then
                m_textFontItem.col = Color.FromArgb(255, 0, 0, 0)
            Else
                m_textFontItem.col = Color.FromArgb(255, 255, 255, 255)
            End If
            ' Applies the same contrast rule to the category palette colour and the category font.
            m_kernel.FindColorInPalette(m_ColorCategory, opac, r, g, b, a, -1)
            If (r > 127 And g > 127) Or (g > 127 And b > 127) Or (b > 127 And r > 127) Then
                m_textFontCategory.col = Color.FromArgb(255, 0, 0, 0)
            Else
                m_textFontCategory.col = Color.FromArgb(255, 255, 255, 255)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty string while no wrapper is attached, so selectors and ids built from it
    ''' would be empty.
    ''' </summary>
    Overrides ReadOnly Property ObjectName() As String
        Get
            If (m_objectwrp Is Nothing) Then Return ""
            Return m_objectwrp.objectname
        End Get
    End Property
    ''' <summary>
    ''' Typed view of the base wrapper; DirectCast throws if the wrapper is of another type.
    ''' </summary>
    Public ReadOnly Property m_objectwrp() As LMHypKernelWrp11.CLMObject
        Get
            Return DirectCast(m_privateobjectwrp, LMHypKernelWrp11.CLMObject)
        End Get
    End Property
#Region "Control Save"

    ''' <summary>
    ''' Token 0 is the "[item" prefix and is skipped. Tokens 1 to 7 are caption, type, bubble count,
    ''' bubble visibility, icon, left link and left effect. A trailing "]" token is ignored. Too few
    ''' tokens throws, and Load turns that into a False result.
    ''' </summary>
    Public Sub LoadItemFromString(ByRef item As jQListItem, ByVal buffer As String)
        Dim strsplit() As String = buffer.Split(" "c)
        ' Restores spaces, so "My~_~Item" becomes "My Item", and "NULL" becomes an empty caption.
        item.m_caption = GetStringFromLoad(strsplit(1))
        item.m_itemType = CInt(strsplit(2))
        item.m_bubbleCount = CInt(strsplit(3))
        item.m_bubbleVisible = CBool(strsplit(4))
        item.m_data_icon = strsplit(5)
        ' Links are stored relative to the page and turned back into absolute paths here.
        item.m_branchLeft.LinkTo = m_kernel.FileToAbsolutePath(GetStringFromLoad(strsplit(6)))
        item.m_branchLeft.jQEffect = GetStringFromLoad(strsplit(7))
        Dim idx As Integer = 8
        ' Only pages at or above this version carry the image fields at tokens 8 and 9. Older
        ' pages get no image, and the split-button fields then start at token 8.
        If (m_kernel.GetCurPageVersion() >= m_kernel.VersionStringToDouble("9.0.0.21")) Then
            item.m_imgVisible = CBool(GetStringFromLoad(strsplit(8)))
            item.m_imgSrc = m_kernel.FileToAbsolutePath(GetStringFromLoad(strsplit(9)))
            Call m_kernel.CheckFile(item.m_imgSrc, -1, 0, m_kernel.GetCurrentPageFilename(), Me.ObjectName, "IMAGE:Load - filename not found")
            idx = 10
        Else
            item.m_imgVisible = False
            item.m_imgSrc = ""
        End If
        ' Relies on Load having already read m_splitbutton from the flags line; otherwise the
        ' right-branch tokens would be misread.
        If m_splitbutton Then
            item.m_branchRight.LinkTo = m_kernel.FileToAbsolutePath(GetStringFromLoad(strsplit(idx)))
            item.m_branchRight.jQEffect = GetStringFromLoad(strsplit(idx + 1))
        End If
    End Sub
    ''' <summary>
    ''' Reads fields in exactly the order Save writes them. Any exception returns False, and fields
    ''' read before the failure keep their new values.
    ''' </summary>
    Overrides Public Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
        Dim buf As String = ""
        Try
            fio.LoadStringW(m_themeItem)
            fio.LoadStringW(m_themeCategorie)
            fio.LoadStringW(m_themeBubbleCategorie)
            fio.LoadStringW(m_themeBubbleItem)
            fio.LoadStringW(buf)
            ' The flags line ends in a space, so Split yields an extra empty token after the six
            ' used here.
            Dim strsplit() As String = buf.Split(" "c)
            m_roundedcorners = CBool(strsplit(0))
            m_numberedItems = CBool(strsplit(1))
            m_splitbutton = CBool(strsplit(2))
            m_search = CBool(strsplit(3))
            m_auto_categorie = CBool(strsplit(4))
            m_auto_bubbles = CBool(strsplit(5))
            fio.LoadStringW(m_searchQ)
            m_searchQ = GetStringFromLoad(m_searchQ)
            ' Starter or earlier items are discarded before the saved records are read.
            m_items.Clear()
            ' Reads one item record per line until the "[~]" sentinel that Save writes after the
            ' last item.
            While (True)
                fio.LoadStringW(buf)
                If (buf = "[~]") Then Exit While
                Dim ti As New jQListItem(m_kernel)
                LoadItemFromString(ti, buf)
                m_items.Add(ti)
            End While

            ' Colour names and font colour strings follow the sentinel, in the same order Save
            ' writes them.
            fio.LoadStringW(m_ColorItem)
            fio.LoadStringW(m_ColorCategory)
            fio.LoadStringW(m_textFontItem.fontcolorStr)
            fio.LoadStringW(m_textFontCategory.fontcolorStr)
        Catch
            Return False
        End Try
        Return True
    End Function

    Overrides Public Function SetPageMarkerTag() As String
        Return "jQListview {"
    End Function
#End Region
#Region "Common Functions"
    ''' <summary>
    ''' Turns a value into a single space-free token: Nothing and "" become "NULL", and each space
    ''' becomes "~_~". A value that is literally "NULL" therefore loads back as empty.
    ''' </summary>
    Private Function GetStringToSave(ByVal strin As String) As String
        If (strin Is Nothing) Then
            Return "NULL"
        ElseIf (strin = "") Then
            Return "NULL"
        Else
            Return strin.Replace(" ", "~_~")
        End If
    End Function
    ''' <summary>
    ''' Inverse of GetStringToSave. Any literal "~_~" in the original text also comes back as a
    ''' space.
    ''' </summary>
    Private Function GetStringFromLoad(ByVal strin As String) As String
        If (strin = "NULL") Then
            Return ""
        Else
            Return strin.Replace("~_~", " ")
        End If
    End Function
    ''' <summary>
    ''' Appends to the caller's prefix in the token order LoadItemFromString expects. Booleans are
    ''' written as 1/0 through -CInt, paths are made relative, and the icon is written unencoded.
    ''' The image fields are always written, and the right-branch fields only when split buttons are
    ''' on.
    ''' </summary>
    Private Sub SaveItemToString(ByVal item As jQListItem, ByRef str As String)
        str = str & GetStringToSave(item.m_caption) & " "
        str = str & CInt(item.m_itemType) & " " & item.m_bubbleCount & " " & -CInt(item.m_bubbleVisible) & " " & item.m_data_icon & " "
        str = str & GetStringToSave(m_kernel.FileToRelatifPath(item.m_branchLeft.LinkTo)) & " " & GetStringToSave(item.m_branchLeft.jQEffect)
        str = str & " " & -CInt(item.m_imgVisible) & " " & GetStringToSave(m_kernel.FileToRelatifPath(item.m_imgSrc))
        If (m_splitbutton) Then
            str = str & " " & GetStringToSave(m_kernel.FileToRelatifPath(item.m_branchRight.LinkTo)) & " " & GetStringToSave(item.m_branchRight.jQEffect)
        End If
    End Sub
    ''' <summary>
    ''' Writes four theme names, the flags line, the search text, one "[item … ]" line per entry,
    ''' the "[~]" sentinel, and then the colours and font colours. Always returns True.
    ''' </summary>
    Overrides Public Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
        fio.WriteString(m_themeItem)
        fio.WriteString(m_themeCategorie)
        fio.WriteString(m_themeBubbleCategorie)
        fio.WriteString(m_themeBubbleItem)
        fio.WriteString(-CInt(m_roundedcorners) & " " & -CInt(m_numberedItems) & " " & -CInt(m_splitbutton) & " " & -CInt(m_search) & " " & -CInt(m_auto_categorie) & " " & -CInt(m_auto_bubbles) & " ")
        fio.WriteString(GetStringToSave(m_searchQ))
        Dim buf As String
        For Each item As jQListItem In m_items
            buf = "[item "
            SaveItemToString(item, buf)
            buf = buf & " ]"
            fio.WriteString(buf)
        Next
        fio.WriteString("[~]")
        fio.WriteString(m_ColorItem)
        fio.WriteString(m_ColorCategory)
        fio.WriteString(m_textFontItem.fontcolorStr)
        fio.WriteString(m_textFontCategory.fontcolorStr)
        Return True
    End Function
#End Region
#Region "Export to DHTML"
    Overrides Protected Function AutoHeightCSS() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Asks the base class to rewrite the object CSS with the height property given a Nothing
    ''' value, then appends the item and category rules from BuildCSSString.
    ''' </summary>
    Public Overrides Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
        Dim props As New Dictionary(Of String, String)
        props.Add("height", Nothing)
        strCSSObj = MyBase.updateStrCSSObj(strCSSObj, props, Nothing)

        fio.WriteString(strCSSObj & BuildCSSString())
        Return True
    End Function

    ''' <summary>
    ''' Build CSS for:
    ''' * objType = Item
    ''' * Font, and background
    ''' </summary>
    Public Function BuildCSSStringForObject(objectColor As String, Optional isCategory As Boolean = False) As String
        ' Builds the CSS for either the item rows or the category dividers, depending on
        ' isCategory, using the given palette colour and the matching font.
        Dim cssStr As String = ""
        Dim cssSet As String = ""
        Dim cssClass As String = ".ui-li"
        Dim cssLeftElem As String = ""
        Dim cssBGGradiant As String = ""
        Dim cssFontWeight As String = ""
        Dim cssTxtButton As String = ""
        Dim cssFontFamilly As String = ""
        Dim cssFontSize As String = ""

        Dim cssBGButtonTmp As String = "border: 1px solid #ccc; border-bottom: 0px;"
        Dim cssBGButtonTmpEnd As String = "border-bottom: 1px solid #ccc;"

        Dim fontColor As Color
        Dim textFont As LMUtilRes11.CLogFont = m_textFontItem
        Dim opacity As Double
        Dim r As Integer, g As Integer, b As Integer, a As Integer
        ' Besides r, g and b, the palette gives an opacity and a value a; a is used below as a
        ' lightness percentage.
        m_kernel.FindColorInPalette(objectColor, opacity, r, g, b, a, -1)
        Dim colorRGB As Color = Color.FromArgb(r, g, b)

        ' The gradient runs from lightness a+10 down to a-10, clamped to 0–100. For example, a=50
        ' gives 60% to 40%, and a=95 gives 100% to 85%.
        Dim maxP As Integer = Math.Min(a + 10, 100)
        Dim minP As Integer = Math.Max(a - 10, 0)

        ' The hue in degrees is divided by 360 so that it and the lightness are passed as
        ' fractions, while the saturation and hue of the base colour are kept.
        Dim colorBeginning As Color = HSL.ToRGB(colorRGB.GetHue / 360, colorRGB.GetSaturation, maxP / 100)
        Dim colorEnding As Color = HSL.ToRGB(colorRGB.GetHue / 360, colorRGB.GetSaturation, minP / 100)

        ' Alpha is the opacity scaled to 0–255; for example, 0.5 gives 127.5, which
        ' Convert.ToInt32 rounds to the even 128.
        Dim colorBeginningStart As Color = Color.FromArgb(Convert.ToInt32(opacity * 255), colorBeginning.R, colorBeginning.G, colorBeginning.B)
        Dim colorEndingStart As Color = Color.FromArgb(Convert.ToInt32(opacity * 255), colorEnding.R, colorEnding.G, colorEnding.B)

        ' The #AARRGGBB form feeds the legacy DXImageTransform gradient filter.
        Dim colorBeginningStartStr As String = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", colorBeginningStart.A, colorBeginningStart.R, colorBeginningStart.G, colorBeginningStart.B)
        Dim colorEndingStartStr As String = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", colorEndingStart.A, colorEndingStart.R, colorEndingStart.G, colorEndingStart.B)

        ' The invariant culture with N3 keeps a dot decimal, such as "0.500", whatever the machine
        ' locale.
        Dim cssAColorRGBA As String = "rgba(" & r & ", " & g & ", " & b & ", " & opacity.ToString("N3", CultureInfo.InvariantCulture) & ")"
        Dim cssAColorBeginRGBA As String = "rgba(" & colorBeginning.R & ", " & colorBeginning.G & ", " & colorBeginning.B & ", " & opacity.ToString("N3", CultureInfo.InvariantCulture) & ")"
        Dim cssAColorEndRGBA As String = "rgba(" & colorEnding.R & ", " & colorEnding.G & ", " & colorEnding.B & ", " & opacity.ToString("N3", CultureInfo.InvariantCulture) & ")"

        'Alter class if for the categories
        If (isCategory) Then
            ' Category rules target ".ui-li.ui-li-divider" and take the category font.
            cssClass = cssClass & ".ui-li-divider"
            textFont = m_textFontCategory
        End If

        'First line, format + text font
        cssSet = "#" & ObjectName & " " & cssClass & ", #" & ObjectName & " " & cssClass & " .ui-btn-text a"
        cssLeftElem = "#" & ObjectName & " .ui-li.ui-last-child"
        fontColor = textFont.col

        'Css for the legend background
        cssBGGradiant = " background-image: none; filter:progid:DXImageTransform.Microsoft.gradient(startColorstr=" & colorBeginningStartStr & ",endColorstr=" & colorEndingStartStr & ", gradientType=0);"

        ' The same light-to-dark, top-to-bottom gradient is repeated for each vendor-prefixed
        ' syntax and for the standard one.
        Dim cssGradient As String = "background-image: -ms-linear-gradient(top, " & cssAColorBeginRGBA & " 0%, " & cssAColorEndRGBA & " 100%);" &
                    "background-image: -moz-linear-gradient(top, " & cssAColorBeginRGBA & " 0%, " & cssAColorEndRGBA & " 100%);" &
                    "background-image: -o-linear-gradient(top, " & cssAColorBeginRGBA & " 0%, " & cssAColorEndRGBA & " 100%);" &
                    "background-image: -webkit-gradient(linear, left top, left bottom, color-stop(0, " & cssAColorBeginRGBA & "), color-stop(1, " & cssAColorEndRGBA & "));" &
                    "background-image: -webkit-linear-gradient(top, " & cssAColorBeginRGBA & " 0%, " & cssAColorEndRGBA & " 100%);" &
                        "background-image: linear-gradient(to bottom, " & cssAColorBeginRGBA & " 0%, " & cssAColorEndRGBA & " 100%);"

        'Build Css for text
        cssTxtButton = "color: rgb(" & fontColor.R & ", " & fontColor.G & ", " & fontColor.B & "); text-shadow: 0 0px;"

        cssFontWeight = "font-weight: " & textFont.lfWeight & ";"
        ' Turns "~" back into spaces in the font face name.
        cssFontFamilly = "font-family: """ & textFont.lfFaceName.Replace("~", " ") & """;"


        ' The font size comes from the GDI font built from the log font, and Using disposes that
        ' font.
        Using f As Font = textFont.CreateFont
            cssFontSize = "font-size: " & f.Size & "px !important;"
        End Using

        ' The first rule sets the text colour, weight, family and size on the row and its link.
        ' The second sets the background.
        cssStr = cssSet & " { " & cssTxtButton & vbCrLf & cssFontWeight & vbCrLf & cssFontFamilly & vbCrLf & cssFontSize & vbCrLf & "}"
        cssStr = cssStr & "#" & ObjectName & " " & cssClass & "{" & cssBGGradiant & vbCrLf & cssGradient & "}"
        'End of CSS

        If Not isCategory Then
            ' Item rows also get a bottom border in the darker gradient colour; dividers do not.
            cssStr = cssStr & "#" & ObjectName & " " & cssClass & " .ui-btn-inner {border-top: 0px !important; border-bottom: 1px solid " & cssAColorEndRGBA & ";}"
        End If

        Return cssStr
    End Function

    Overrides Protected Function BuildCSSString(Optional ByVal str As String = "") As String
        ' Emits the item rules first, then the category rules.
        Dim cssStr As New Text.StringBuilder

        cssStr.Append(BuildCSSStringForObject(m_ColorItem)).AppendLine()
        cssStr.Append(BuildCSSStringForObject(m_ColorCategory, True))

        Return cssStr.ToString
    End Function

    ''' <summary>
    ''' Counts the entries after index i up to the next category or the end of the list. For [Cat,
    ''' Item, Item, Cat, Item], i=0 gives 2 and i=3 gives 1. The parameter is reused as the loop
    ''' variable, but it is ByVal, so the caller's value is unchanged.
    ''' </summary>
    Public Function CountBubblesFrom(ByVal i As Integer) As Integer
        Dim count As Integer = 0
        For i = i + 1 To m_items.Count - 1
            Dim item As jQListItem = DirectCast(m_items(i), jQListItem)
            If (item.m_itemType = UCItemEditor.ITEM_TYPE.CATEGORY) Then Exit For
            count = count + 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' Returns a class attribute string. With only italic set (lfItalic = 1) the result is class =
    ''' " text-italic ", and with neither flag set it is class = "".
    ''' </summary>
    Public Function getTextFontClasses(textFont As LMUtilRes11.CLogFont) As String
        Dim textFontClass As String = ""
        textFontClass = "class = """

        If textFont.lfItalic = 1 Then
            textFontClass = textFontClass + " text-italic "
        End If

        If textFont.lfUnderline = 1 Then
            textFontClass = textFontClass + " text-underline "
        End If

        textFontClass = textFontClass + """"

        Return textFontClass
    End Function
    ''' <summary>
    ''' An empty source returns empty. A source is returned unchanged when GetFileLocation gives
    ''' anything other than 1 or 4, or when isWeb is False.
    ''' </summary>
    Public Function GetImageFilenameForHTML(ByVal imgSrc As String, Optional ByVal isWeb As Boolean = True) As String
        Dim retval As String = ""

        If (imgSrc = "") Then
            Return imgSrc
        Else
            Dim fi As IO.FileInfo
            Dim res As Integer = LMWebCreatorCommon.PathUtilities.GetFileLocation(imgSrc)
            If ((res <> 1 And res <> 4) Or Not isWeb) Then Return imgSrc
            fi = New IO.FileInfo(imgSrc)
            Dim sext As String = fi.Extension.ToLower
            ' The extension check is case-insensitive. Files already under WebPath are used as
            ' they are. Others get an export name, and unless GetExportName returns 0 or 1, the
            ' target folder is created and the file copied.
            If (sext = ".gif" Or sext = ".jpg" Or sext = ".jpeg" Or sext = ".png") Then
                If imgSrc.IndexOf(m_kernel.WebPath) >= 0 Then
                    retval = imgSrc
                Else
                    Dim retValType As Integer = m_kernel.GetExportName(imgSrc, retval)
                    If (retValType <> 0 And retValType <> 1) Then
                        fi = New IO.FileInfo(retval)
                        IO.Directory.CreateDirectory(fi.DirectoryName)
                        Call m_kernel.FCopyCheckDate(imgSrc, retval)
                    End If
                End If
                Return m_kernel.FileToRelatifPathWeb(retval)
            Else
                ' Other formats go to an images folder beside the current HTML page. For page
                ' C:\site\index.html and object List1, this gives C:\site\images\index_List1.png
                ' and index_List1tmp.png, and OptimiseFileCompare returns the final name.
                Dim fname As String
                Dim fnametmp As String
                Call m_kernel.GetCurrentHTMLName(fname)
                fi = New IO.FileInfo(fname)
                IO.Directory.CreateDirectory(fi.DirectoryName & "\images")
                fname = fi.DirectoryName & "\images\" & fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length) & "_" & m_objectwrp.objectname & ".png"
                fnametmp = fi.DirectoryName & "\images\" & fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length) & "_" & m_objectwrp.objectname & "tmp.png"
                retval = m_kernel.FileToRelatifPathWeb(fname)
                Return m_vbh.OptimiseFileCompare(m_kernel, fname, fnametmp)
            End If
        End If
    End Function
    ''' <summary>
    ''' A non-empty rgbString appends a closing &lt;/div&gt; and makes the image calls use isWeb =
    ''' False.
    ''' </summary>
    Overrides Protected Function BuildHTMLString(Optional ByVal rgbString As String = "") As String
        m_themeItem = Me.ObjectName

        Dim retval As String = ""
        Dim list As String = "ul"
        ' Numbered lists render as ol instead of ul.
        If (m_numberedItems) Then list = "ol"

        Dim lsthead As String = "<" & list & " id=""" & Me.ObjectName & """ data-role=""listview"""

        'add theme
        If (m_themeItem <> "None") Then
            lsthead = lsthead & " data-theme=""" & m_themeItem & """"
        End If
        If (m_themeCategorie <> "None") Then
            lsthead = lsthead & " data-dividertheme=""" & m_themeCategorie & """"
        End If

        If (m_roundedcorners) Then
            ' Only emitted when True, so the value is always "true".
            lsthead = lsthead & " data-inset=""" & m_roundedcorners.ToString.ToLower & """"
        End If
        If (m_auto_categorie) Then
            lsthead = lsthead & " data-autodividers=""true"""
        End If

        '8.0.1.1
        If (m_search) Then
            lsthead = lsthead & " data-filter=""true"""
            If (m_searchQ <> "") Then
                lsthead = lsthead & " data-filter-placeholder = """ & m_searchQ & """"
            End If
        End If
        lsthead = lsthead & ">"
        retval = retval & lsthead & vbCrLf

        Dim noITEMadded As Boolean = False
        ' An empty list gets a temporary "&nbsp;" item so the markup has at least one row. It is
        ' removed after the loop, at index 0, where it is the only entry.
        If (m_items.Count = 0) Then
            noITEMadded = True
            m_items.Add(New jQListItem(m_kernel, UCItemEditor.ITEM_TYPE.ITEM, "&nbsp;"))
        End If
        For i As Integer = 0 To m_items.Count - 1
            Dim item As jQListItem = DirectCast(m_items(i), jQListItem)
            ' Category entries become list-divider rows, which take the item theme name and the
            ' category font classes.
            If (item.m_itemType = UCItemEditor.ITEM_TYPE.CATEGORY) Then
                If item.m_caption <> "" Then
                    lsthead = "<li data-theme=""" & m_themeItem & """ data-role=""list-divider"" " & getTextFontClasses(m_textFontCategory) & ">" & item.m_caption
                Else
                    lsthead = "<li data-theme=""" & m_themeItem & """ data-role=""list-divider"" " & getTextFontClasses(m_textFontCategory) & ">&nbsp;"
                End If
                ' The divider bubble shows how many items follow, from CountBubblesFrom. It is
                ' suppressed when jQuery Mobile builds the dividers itself.
                If (m_auto_bubbles And Not m_auto_categorie) Then
                    lsthead = lsthead & "<span class=""ui-li-count"""
                    If (m_themeBubbleCategorie <> "None") Then
                        lsthead = lsthead & " data-count-theme=""" & m_themeBubbleCategorie & """"
                    End If
                    lsthead = lsthead & ">" & CountBubblesFrom(i) & "</span>"
                End If
                lsthead = lsthead & "</li>" & vbCrLf
            Else
                Dim str1 As String = ""
                Dim str2 As String = ""
                ' The row is always wrapped in an anchor, with an empty href when the left branch
                ' goes nowhere.
                If item.m_branchLeft.IsBranchingSomewhere Then
                    Dim linkLeft As String = item.m_branchLeft.GetLinkToForjQuery()
                    str1 = "<a href=""" & linkLeft & """ data-transition=""" & item.m_branchLeft.jQEffect & """>"
                    str2 = "</a>"
                Else
                    str1 = "<a href=''>"
                    str2 = "</a>"
                End If

                Dim str3 As String = ""
                ' The split anchor is built only when split buttons are on and the right branch
                ' has a target.
                If m_splitbutton And item.m_branchRight.IsBranchingSomewhere Then
                    Dim linkRight As String = item.m_branchRight.GetLinkToForjQuery()
                    str3 = "<a href=""" & linkRight & """ data-transition=""" & item.m_branchRight.jQEffect & """></a>"
                End If

                Dim str4 As String = ""
                ' The icon "None" maps to data-icon="false".
                If item.m_data_icon <> "None" Then
                    str4 = " data-icon=""" & item.m_data_icon & """"
                Else
                    str4 = " data-icon=""false"""
                End If
                If (item.m_caption <> "") Then
                    lsthead = "<li" & str4 & " " & getTextFontClasses(m_textFontItem) & ">" & str1 & item.m_caption
                Else
                    lsthead = "<li" & str4 & " " & getTextFontClasses(m_textFontItem) & ">" & str1 & "&nbsp;"
                End If
                If (item.m_bubbleVisible) Then
                    lsthead = lsthead & "<span class=""ui-li-count"""
                    If (m_themeBubbleItem <> "None") Then
                        lsthead = lsthead & " data-count-theme=""" & m_themeBubbleItem & """"
                    End If
                    lsthead = lsthead & ">" & item.m_bubbleCount & "</span>"
                End If

                If (item.m_imgVisible) Then
                    lsthead = lsthead & "<img src=""" & GetImageFilenameForHTML(item.m_imgSrc, rgbString = "") & """ class=""ui-li-icon"">"
                End If

                ' Row content order is caption, bubble, image, end of the left anchor, then the
                ' split anchor.
                lsthead = lsthead + str2
                If (m_splitbutton) Then lsthead = lsthead & str3
                lsthead = lsthead & "</li>" & vbCrLf
            End If
            retval = retval & lsthead
        Next
        If (noITEMadded) Then
            m_items.RemoveAt(0)
        End If
        retval = retval & "</" & list & ">" & vbCrLf

        If (rgbString <> "") Then
            retval = retval & "</div>"
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Writes nothing for an empty list, so the placeholder item in BuildHTMLString is not used on
    ''' this path.
    ''' </summary>
    Overrides Public Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
        If (m_items.Count = 0) Then
            Return True
        End If
        fio.WriteString(BuildHTMLString())
        Return True
    End Function
    ''' <summary>
    ''' Passes the base parameter string through unchanged.
    ''' </summary>
    Overrides Public Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
        fio.WriteString(strBaseParam)
        Return True
    End Function

    Overrides Public Function GetPresetName() As String
        Return m_ResMan.GetString("RES_ABRVNAME")
    End Function
#End Region
#Region "set and get properties"
    Overloads Overrides Function GetPropertyClass() As Object
        Return m_netcomclass
    End Function
    ''' <summary>
    ''' The object can move freely. Left and right anchors apply only when the object is not full
    ''' width (IsFullWidth = 0).
    ''' </summary>
    Overloads Overrides Sub GetAnchorFlags(ByRef bMove As Boolean, ByRef bForceProportional As Boolean, ByRef bLeft As Boolean, ByRef bTop As Boolean, ByRef bRight As Boolean, ByRef bBottom As Boolean)
        bMove = True
        bForceProportional = False
        bLeft = (m_objectwrp.IsFullWidth = 0)
        bTop = False
        bRight = (m_objectwrp.IsFullWidth = 0)
        bBottom = False
    End Sub
    ''' <summary>
    ''' One editor tab is cached per dllname in the shared m_tabelems dictionary. The first call
    ''' creates and initialises it; later calls, from any instance of the same dll, rebind it with
    ''' Reset.
    ''' </summary>
    Overloads Overrides Sub ShowTabElement(ByVal tab As TabPage)
        Dim tooledt As LMjQListview.TabjQListview
        If Not DirectCast(KernelManageObject.CLMManageObject.m_tabelems, Dictionary(Of String, Object)).ContainsKey(m_objectwrp.dllname) Then
            tooledt = New LMjQListview.TabjQListview(Me, m_objectwrp)
            tooledt.BackColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control)
            tooledt.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.WindowText)
            tooledt.Dock = System.Windows.Forms.DockStyle.Fill
            tooledt.Init()
            DirectCast(KernelManageObject.CLMManageObject.m_tabelems, Dictionary(Of String, Object)).Add(m_objectwrp.dllname, tooledt)
        Else
            tooledt = DirectCast(DirectCast(KernelManageObject.CLMManageObject.m_tabelems, Dictionary(Of String, Object))(m_objectwrp.dllname), LMjQListview.TabjQListview)
            tooledt.Reset(Me, m_objectwrp)
        End If
        tab.Controls.Add(tooledt)
    End Sub

    ''' <summary>
    ''' Calls on the tab are late-bound through Object.
    ''' </summary>
    Overloads Overrides Sub SetTabOptions(ByVal tab As Object)
        tab.Init(m_objectwrp, m_ResMan.GetString("RES_ABRVNAME"))
        tab.Visible = True
    End Sub

    Overloads Overrides Sub SetTabActions(ByVal tab As Object)
        tab.Visible = False
    End Sub

    ''' <summary>
    ''' DirectCast throws when obj is not an OBJjQListview. Items are copied into new jQListItem
    ''' instances, with branches copied through CopyTo. Fonts only take the colour string, and
    ''' border settings and the bitmap are not copied.
    ''' </summary>
    Overloads Overrides Sub CopyFrom(obj As KernelManageObject.CLMManageObject)
        Dim ti As OBJjQListview = DirectCast(obj, OBJjQListview)
        m_themeItem = ti.m_themeItem
        m_themeCategorie = ti.m_themeCategorie
        m_themeBubbleCategorie = ti.m_themeBubbleCategorie
        m_themeBubbleItem = ti.m_themeBubbleItem
        m_roundedcorners = ti.m_roundedcorners
        m_numberedItems = ti.m_numberedItems
        m_splitbutton = ti.m_splitbutton
        m_search = ti.m_search
        m_searchQ = ti.m_searchQ
        m_auto_categorie = ti.m_auto_categorie
        m_auto_bubbles = ti.m_auto_bubbles

        m_items.Clear()
        For Each tii As jQListItem In ti.m_items
            Dim cpy As New jQListItem(m_kernel)
            cpy.m_caption = tii.m_caption
            cpy.m_itemType = tii.m_itemType
            cpy.m_bubbleCount = tii.m_bubbleCount
            cpy.m_bubbleVisible = tii.m_bubbleVisible
            cpy.m_data_icon = tii.m_data_icon
            tii.m_branchLeft.CopyTo(cpy.m_branchLeft)
            tii.m_branchRight.CopyTo(cpy.m_branchRight)
            cpy.m_imgVisible = tii.m_imgVisible
            cpy.m_imgSrc = tii.m_imgSrc
            m_items.Add(cpy)
        Next
        m_ColorItem = ti.m_ColorItem
        m_ColorCategory = ti.m_ColorCategory
        m_textFontItem.fontcolorStr = ti.m_textFontItem.fontcolorStr
        m_textFontCategory.fontcolorStr = ti.m_textFontCategory.fontcolorStr
    End Sub

    Overrides Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
        w = 0
        h = 0
    End Sub
    Overrides Function WantLink() As Integer
        Return 0
    End Function


    Overrides Function WantDefaultMouseEvents() As Boolean
        Return False
    End Function
    Overrides Function WantDefaultVisualActions() As Boolean
        Return True
    End Function
    Overrides Function WantDefaultControlBarActions() As Boolean
        Return False
    End Function
    Overloads Overrides Sub SetTabPosition(ByVal tab As Object)
        tab.InitTP(m_objectwrp, False, False, True, False, False, False, False, False, False)
        tab.Visible = True
    End Sub
#End Region
#Region "Specific and Public Functions"
    Public Sub GetKernel(ByVal kern As LMHypKernelWrp11.CLMKernel)
        m_objectwrp.GetKernel(kern)
    End Sub
    Public Function GetListItemCount() As Integer
        Return m_items.Count
    End Function
    Public Function GetListItem(ByVal idx As Integer) As jQListItem
        Return DirectCast(m_items(idx), jQListItem)
    End Function
    Public Sub RemoveListItem(ByVal idx As Integer)
        m_items.RemoveAt(idx)
    End Sub
    ''' <summary>
    ''' Whatever the caller passes in is replaced: a new blank item is appended and handed back
    ''' through the ByRef argument so the caller can fill it in.
    ''' </summary>
    Public Sub AppendListItem(ByRef item As jQListItem)
        item = New jQListItem(m_kernel)
        m_items.Add(item)
    End Sub
    ''' <summary>
    ''' Does nothing without a bitmap or when the height already matches. m_doDraw is held False
    ''' while the kernel reflects the size change and repositions floating boxes, then set back to
    ''' True.
    ''' </summary>
    Public Sub CalculateSize()
        If (m_bitmap Is Nothing) Then Return
        If (m_bitmap.Height = m_objectwrp.h) Then Return
        m_objectwrp.h = m_bitmap.Height
        m_doDraw = False
        m_kernel.ReflectSizeChange(Me.ObjectName)
        Call m_kernel.PlaceFloatingBoxs()
        m_doDraw = True
    End Sub
    ''' <summary>
    ''' Holds jQListItem entries in display order; each category entry starts the group of items
    ''' that follow it.
    ''' </summary>
    Public m_items As New ArrayList()
    ''' <summary>
    ''' This is a field initialiser, so it runs before Init and the resource strings are available
    ''' there.
    ''' </summary>
    Private m_ResMan As New System.Resources.ResourceManager("LMjQListview.strings", Me.GetType().Assembly)
#End Region
End Class
