' Loads a tree saved with BinaryFormatter from a file into either a WinForms TreeView or an Aga
' TreeModel. TreeViewData holds the top-level TreeNodeData array, and each TreeNodeData converts
' itself and its children recursively into the target node type. Deserialization goes through
' VersionOldToCurrentObjectBinder, which accepts only types from the executing assembly plus
' primitive, string, decimal and date types from the core library.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Public Class TreeSerialization

    ''' <summary>  
    ''' 加载树形控件的数据  
    ''' </summary>  
    Public Shared Sub LoadTreeViewData(ByVal treeView As TreeView, ByVal path As String)

        ' FileMode.Open throws if the file is missing, and it does so before the Try, so that
        ' exception reaches the caller directly.
        Dim stream As New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim bf As New BinaryFormatter()
        ' Simple style matches assemblies by name without requiring the exact version.
        bf.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        bf.Binder = New VersionOldToCurrentObjectBinder()
        Dim data As TreeViewData
        Try
            data = CType(bf.Deserialize(stream), TreeViewData)
            data.PopulateTree(treeView)
        Catch ex As System.Exception
            ' A failed read rewinds to the start and tries once more with a new binder; a second
            ' failure propagates, and Finally closes the file in both cases.
            stream.Position = 0
            bf.Binder = New VersionOldToCurrentObjectBinder()
            data = CType(bf.Deserialize(stream), TreeViewData)
            data.PopulateTree(treeView)
        Finally
            stream.Close()
            stream = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same sequence as the TreeView overload but fills a TreeModel through
    ''' ToLbLeftNode.
    ''' </summary>
    Public Shared Sub LoadTreeViewData(ByVal treeView As Aga.Controls.Tree.TreeModel, ByVal path As String)

        Dim stream As New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim bf As New BinaryFormatter()
        bf.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        bf.Binder = New VersionOldToCurrentObjectBinder()
        Dim data As TreeViewData
        Try
            data = CType(bf.Deserialize(stream), TreeViewData)
            data.PopulateTree(treeView)
        Catch ex As System.Exception
            stream.Position = 0
            bf.Binder = New VersionOldToCurrentObjectBinder()
            data = CType(bf.Deserialize(stream), TreeViewData)
            data.PopulateTree(treeView)
        Finally
            stream.Close()
            stream = Nothing
        End Try
    End Sub
    ''' <summary>  
    ''' 定义用于序列化的信息  
    ''' </summary>  
    <Serializable()> _
    Public Structure TreeViewData
        '子节点数据  
        Public Nodes() As TreeNodeData
        ''' <summary>  
        ''' 构造树形结构  
        ''' </summary>  
        Public Sub PopulateTree(ByVal treeview As TreeView)
            ' A missing or empty array leaves the tree untouched; otherwise nodes are appended
            ' after any already present, with BeginUpdate and EndUpdate holding back redraws while
            ' they are added.
            If Nodes Is Nothing OrElse Nodes.Length = 0 Then
                Return
            End If
            treeview.BeginUpdate()
            For i As Integer = 0 To Nodes.Length - 1
                treeview.Nodes.Add(Nodes(i).ToTreeNode())
            Next
            treeview.EndUpdate()
        End Sub
        Public Sub PopulateTree(ByVal _model As Aga.Controls.Tree.TreeModel)
            If Nodes Is Nothing OrElse Nodes.Length = 0 Then
                Return
            End If

            For i As Integer = 0 To Nodes.Length - 1
                _model.Nodes.Add(Nodes(i).ToLbLeftNode())
            Next

        End Sub
    End Structure

    ''' <summary>  
    ''' 节点的数据  
    ''' </summary>  
    <Serializable()> _
    Public Structure TreeNodeData
        '节点的Text  
        Public Text As String

        '节点的图标（关闭时，整个节点关闭，比如文件夹,或者子节点关闭）  
        Public ImageIndex As Integer

        '节点的图标（打开时，部分或者整个节点打开，比如打开的书本）  
        Public SelectedImageIndex As Integer

        '节点是否已经选中  
        Public Checked As Boolean

        '节点是否已经和展开，只有调用TreeNode.Expand()方法时，该属性才为True  
        Public Expanded As Boolean



        ''' <summary>
        ''' Copied into the built node as is; on load it deserializes only if its type passes
        ''' VersionOldToCurrentObjectBinder.
        ''' </summary>
        Public Tag As Object

        '子节点数据  
        Public Nodes() As TreeNodeData

        ''' <summary>  
        ''' 根据该节点存储的信息返回一个TreeNode对象 不返回子节点  
        ''' </summary>  
        Public Function ToTreeNode() As TreeNode
            '构造节点  
            Dim node As New TreeNode(Me.Text, Me.ImageIndex, Me.SelectedImageIndex)

            '设置是否选中  
            node.Checked = Me.Checked

            '设置Tag属性  
            node.Tag = Me.Tag

            '设置节点是否展开  
            If Me.Expanded Then
                node.Expand()
            End If

            '如果此节点存在子节点，构造子节点  

            If Not Nodes Is Nothing AndAlso Nodes.Length <> 0 Then
                ' Recurses into each child, so the whole subtree below this node is built.
                For i As Integer = 0 To Nodes.Length - 1
                    node.Nodes.Add(Nodes(i).ToTreeNode())
                Next
            End If
            '返回TreeNode对象  
            Return node
        End Function
        Public Function ToLbLeftNode() As LbLeftNode
            Dim node As New LbLeftNode
            node.Text = Text

            ' ImageIndex selects the category: 0 or 1 is a folder, 2 an RSS link, 3 an RSS item
            ' and 4 an HTML link, while any other value keeps the category LbLeftNode starts with.
            ' SelectedImageIndex and Expanded are not carried over.
            Select Case ImageIndex
                Case 0, 1
                    node.Category = FrDataBase.TreeNodeCategories.FavFolder
                Case 2
                    node.Category = FrDataBase.TreeNodeCategories.RssLink
                Case 3
                    node.Category = FrDataBase.TreeNodeCategories.RssItem
                Case 4
                    node.Category = FrDataBase.TreeNodeCategories.HtmlLink
            End Select
            ' Only a checked node sets CheckState; an unchecked one keeps the default state.
            If Me.Checked Then
                node.CheckState = CheckState.Checked
            End If
            node.Tag = Me.Tag

            If Not Nodes Is Nothing AndAlso Nodes.Length <> 0 Then
                For i As Integer = 0 To Nodes.Length - 1
                    node.Nodes.Add(Nodes(i).ToLbLeftNode)
                Next
            End If
            Return node
        End Function
    End Structure

    ''' <summary>  
    ''' 供版本升级时使用  
    ''' </summary>  
    Public NotInheritable Class VersionOldToCurrentObjectBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As System.Type
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' Only the simple name of the requested assembly is compared, ignoring case, so
            ' differences in version, culture or key token do not matter.
            Dim requestedName As String = New System.Reflection.AssemblyName(assemblyName).Name
            Dim TypeToDeserialize As Type = Nothing
            If String.Equals(requestedName, myAssembly.GetName().Name, StringComparison.OrdinalIgnoreCase) Then
                TypeToDeserialize = myAssembly.GetType(typeName)
            ElseIf String.Equals(requestedName, GetType(Object).Assembly.GetName().Name, StringComparison.OrdinalIgnoreCase) Then
                ' Types from the core library are resolved but kept only when IsPlainValueType
                ' accepts them; for example Int32 or String() passes, while a generic list from
                ' the same library is rejected.
                TypeToDeserialize = Type.GetType(String.Format("{0}, {1}", typeName, assemblyName))
                If Not IsPlainValueType(TypeToDeserialize) Then
                    TypeToDeserialize = Nothing
                End If
            End If
            ' Any type that was not resolved or not allowed stops the whole load with a
            ' SerializationException.
            If TypeToDeserialize Is Nothing Then
                Throw New SerializationException("Unexpected type in tree data: " & typeName)
            End If
            Return TypeToDeserialize
        End Function

        Private Shared Function IsPlainValueType(ByVal t As Type) As Boolean
            ' Unwraps nested arrays so that String()() is judged by its element type String; a
            ' Nothing type returns False.
            While t IsNot Nothing AndAlso t.IsArray
                t = t.GetElementType()
            End While
            If t Is Nothing Then Return False
            Return t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime)
        End Function
    End Class
End Class
