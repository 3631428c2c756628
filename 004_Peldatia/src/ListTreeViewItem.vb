' Defines the nodes of a left-hand tree built on the Aga TreeViewAdv control, plus the icon and
' tooltip providers that draw them. LbLeftNode carries a category, an optional DBIndex and tooltip
' text. LbLeftNodeIcon picks an image by category and expansion state, and LbLeftTooTip returns
' the stored tooltip. Both providers cast the TreeNodeAdv's Tag to LbLeftNode, so every row of the
' tree must wrap one.
Imports Peldatia.FrDataBase

Public Class LbLeftNodeIcon
    Inherits Aga.Controls.Tree.NodeControls.NodeIcon

    Private _list As Image
    Private _arrow As Image, _arrow_black As Image
    Private _ref_0, _ref_1, _ref_2, _ref_3, _ref_4 As Image, _cg As Image
    Private Sub InitImage()
        _list = FrResource.GetImage("tree_DicList.png")
        _arrow = FrResource.GetImage("tree_Arrow.png")
        _cg = FrResource.GetImage("tree_CgList.png")
    End Sub
    Public Sub InitReferenceTreeImage()
        _ref_0 = FrResource.GetImage("book.png")
        _ref_1 = FrResource.GetImage("bookopen.png")
        _ref_2 = FrResource.GetImage("detail2.png")
        _ref_3 = FrResource.GetImage("Refreshing.png")
        _ref_4 = FrResource.GetImage("RSSItem.png")
    End Sub
    Protected Overrides Function GetIcon(ByVal node As Aga.Controls.Tree.TreeNodeAdv) As System.Drawing.Image
        ' The base images load on the first icon request. The reference images load only when
        ' InitReferenceTreeImage is called, and until then categories 201 to 204 get Nothing.
        If _list Is Nothing Then InitImage()

        Dim atnode As LbLeftNode = node.Tag
        Select Case atnode.Category
            Case TreeNodeCategories.Misc
                Return Nothing
            Case TreeNodeCategories.CModelGroup, TreeNodeCategories.CModel
                Return _arrow
            ' The 201 icon follows the expansion state: an open book when expanded, a closed one
            ' otherwise.
            Case 201
                If node.IsExpanded Then
                    Return _ref_1
                Else
                    Return _ref_0
                End If
            Case 202
                Return _ref_2
            Case 203
                Return _ref_3
            Case 204
                Return _ref_4
            Case TreeNodeCategories.CGroup
                Return _cg
            ' Every category not matched above, including unknown values, shows the list icon.
            Case Else
                Return _list
        End Select
    End Function

End Class


Public Class LbLeftNode
    Inherits Aga.Controls.Tree.Node

    Public dbIdx As DBIndex
    Public TooTipText As String

    Sub New(ByVal _label As String)
        ' Label nodes get a leading full-width space, a fixed blue font and the Misc category,
        ' which draws no icon.
        Me.Text = "　" & _label
        FontColor = Color.FromArgb(54, 100, 177)
        Category = TreeNodeCategories.Misc
    End Sub
    Sub New()
    End Sub
    Sub New(ByVal idxArr As DBIndex, ByVal Cat As TreeNodeCategories)
        dbIdx = idxArr
        Category = Cat
        ' The displayed text comes from the index entry's Word.
        MyBase.Text = idxArr.Word
    End Sub
    Sub New(ByVal Head As String, ByVal Info As GListCG)
        MyBase.Text = Head
        ' The group info goes into this node's own Tag, not the TreeNodeAdv Tag, and the
        ' CModelGroup category gives the node the arrow icon.
        Tag = Info
        Category = TreeNodeCategories.CModelGroup
    End Sub
End Class

Public Class LbLeftTooTip : Implements Aga.Controls.Tree.IToolTipProvider
    Public Function GetToolTip(ByVal node As Aga.Controls.Tree.TreeNodeAdv, ByVal nodeControl As Aga.Controls.Tree.NodeControls.NodeControl) As String Implements Aga.Controls.Tree.IToolTipProvider.GetToolTip
        Dim n As LbLeftNode = node.Tag
        ' A node that never set TooTipText returns Nothing here.
        Return n.TooTipText
    End Function
End Class
