''' <summary>
''' 参数表与TreeView。分类节点的文字为"名称(数量)", 取文字时去掉末尾的"(数量)", 得到类别名称。
''' </summary>
Public Class clsTTree

    '根节点"所有类别", 其下每个CS_TypeName = strTypeName的行一个节点(空的类别已由GetLocalSpxxSplbCount记为"其它")
    Public Shared Function SetCsbTreeView(ByVal dsIn As dsCsb, ByVal tvIn As TreeView, ByVal strTypeName As String) As Integer
        Try
            ' The root gets both key and text "所有类别", so GetTreeViewSelectedNodeName returns it.
            ' Nodes are added to whatever the tree already holds, so a second call adds a second
            ' root.
            Dim nodeRoot As TreeNode = tvIn.Nodes.Add("所有类别", "所有类别")
            For Each strName As String In clsTCombo.GetParaNames(dsIn, strTypeName)
                ' Children are added by text only, so their Name is "".
                nodeRoot.Nodes.Add(strName)
            Next
            Return nodeRoot.Nodes.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    Private Shared Function NodeText(ByVal node As TreeNode) As String
        ' Only one trailing "(digits)" is removed. For example, "饮料(12)" becomes "饮料", while
        ' "饮料(a)" stays as it is.
        Return Text.RegularExpressions.Regex.Replace(node.Text, "\(\d+\)$", "")
    End Function

    Public Shared Function GetTreeViewSelectedNodeText(ByVal tvIn As TreeView) As String
        If tvIn.SelectedNode Is Nothing Then Return ""
        Return NodeText(tvIn.SelectedNode)
    End Function

    Public Shared Function GetTreeViewSelectedNodeName(ByVal tvIn As TreeView) As String
        If tvIn.SelectedNode Is Nothing Then Return ""
        Return tvIn.SelectedNode.Name
    End Function

    '每个选中节点的类别名称(单引号成对)后跟"','", 如 A','B','; 没有选中时为""
    Public Shared Function GetTreeViewAllCheckedNodeText(ByVal tvIn As TreeView) As String
        Return CheckedText(tvIn.Nodes)
    End Function

    Private Shared Function CheckedText(ByVal nodes As TreeNodeCollection) As String
        Dim strText As String = ""
        For Each node As TreeNode In nodes
            ' Depth-first, with a parent before its children. Checked A and O'K give
            ' "A','O''K','". A checked root adds "所有类别" as well.
            If node.Checked Then strText &= NodeText(node).Replace("'", "''") & "','"
            strText &= CheckedText(node.Nodes)
        Next
        Return strText
    End Function
End Class
