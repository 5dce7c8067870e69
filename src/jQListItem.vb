''' <summary>
''' One row of the list view: an item or a category, with its caption, count bubble, icon, image
''' and its left and right links.
''' </summary>
Public Class jQListItem
    Public m_caption As String
    Public m_itemType As UCItemEditor.ITEM_TYPE
    Public m_bubbleCount As Integer
    Public m_bubbleVisible As Boolean
    Public m_data_icon As String
    Public m_branchLeft As LMHypKernelWrp11.CLMBranch
    Public m_branchRight As LMHypKernelWrp11.CLMBranch
    Public m_imgVisible As Boolean
    Public m_imgSrc As String

    Public Sub New(ByVal kernel As LMHypKernelWrp11.CLMKernel)
        Init()
    End Sub

    Public Sub New(ByVal kernel As LMHypKernelWrp11.CLMKernel, ByVal type As UCItemEditor.ITEM_TYPE, ByVal caption As String)
        Me.New(kernel)
        m_itemType = type
        m_caption = caption
    End Sub

    ''' <summary>A blank item: no caption, bubble, icon ("None"), image or links.</summary>
    Public Sub Init()
        m_caption = ""
        m_itemType = UCItemEditor.ITEM_TYPE.ITEM
        m_bubbleCount = 0
        m_bubbleVisible = False
        m_data_icon = "None"
        m_branchLeft = New LMHypKernelWrp11.CLMBranch
        m_branchRight = New LMHypKernelWrp11.CLMBranch
        m_imgVisible = False
        m_imgSrc = ""
    End Sub

    ''' <summary>Copies every field; the links are copied into this item's own branches.</summary>
    Public Sub CopyFrom(ByVal item As jQListItem)
        m_caption = item.m_caption
        m_itemType = item.m_itemType
        m_bubbleCount = item.m_bubbleCount
        m_bubbleVisible = item.m_bubbleVisible
        m_data_icon = item.m_data_icon
        item.m_branchLeft.CopyTo(m_branchLeft)
        item.m_branchRight.CopyTo(m_branchRight)
        m_imgVisible = item.m_imgVisible
        m_imgSrc = item.m_imgSrc
    End Sub
End Class
