''' <summary>
''' Stores items under keys in a red-black search tree ordered by the caller-supplied NodeComparer,
''' with one node per key whose Items list collects every item added under that key. Add and Remove
''' first look up the key with FindNode, then hand off to Insert or Delete. Those two rewire links
''' through RotateLeft and RotateRight and then restore the colour rules. A single shared sentinel,
''' NilNode, stands for every absent child and for the root's parent, so walks stop when they reach
''' it rather than Nothing. The sorted-navigation functions and ToArray walk the same links in key
''' order.
''' </summary>
Public Class ClassRBTree
    'Red-black tree

    Public Class ClassRBTreeNode
        Public Key As Object
        ''' <summary>
        ''' Keeps items in the order they were added; Delete may swap in the successor's list.
        ''' </summary>
        Public Items As New ArrayList
        ''' <summary>
        ''' Is NilNode for the root, which is how rotations and Delete detect the top.
        ''' </summary>
        Public Parent As ClassRBTreeNode
        Public Left As ClassRBTreeNode
        Public Right As ClassRBTreeNode
        Public Enum NodeColorEnum
            Red = 1
            Black = 2
        End Enum
        Public Color As NodeColorEnum
    End Class

    ''' <summary>
    ''' A negative result means the first key sorts first. It is Nothing until assigned, and Add,
    ''' Remove and FindNode call it on any non-empty tree.
    ''' </summary>
    Public NodeComparer As IComparer

    ''' <summary>
    ''' Either the top real node or NilNode when the tree is empty; rotations and Delete reassign it
    ''' whenever the top node changes.
    ''' </summary>
    Private Root As ClassRBTreeNode
    ''' <summary>
    ''' Black and linked to itself, so colour tests on absent children read Black with no null
    ''' check.
    ''' </summary>
    Private NilNode As ClassRBTreeNode

    ''' <summary>
    ''' Keys stay unique: Add("b",1) then Add("b",2) leaves one node whose Items are 1 and 2.
    ''' </summary>
    Public Sub Add(ByVal TheKey As Object, ByVal TheItem As Object)
        Dim Node As ClassRBTreeNode
        Node = FindNode(TheKey)
        If Node Is Nothing Then
            'add new node
            Dim NewNode As New ClassRBTreeNode
            NewNode.Key = TheKey
            NewNode.Items.Add(TheItem)
            Insert(NewNode)
        Else
            'add new item to existing node
            Node.Items.Add(TheItem)
        End If
    End Sub

    ''' <summary>
    ''' Drops the key together with all its items at once; an absent key is ignored.
    ''' </summary>
    Public Sub Remove(ByVal TheKey As Object)
        Dim Node As ClassRBTreeNode
        Node = FindNode(TheKey)
        If Not Node Is Nothing Then
            Delete(Node)
        End If
    End Sub


    ''' <summary>
    ''' The right child Y rises into TheNode's place, TheNode becomes Y's left child, and Y's old
    ''' left subtree becomes TheNode's right, so in-order sequence is unchanged. TheNode's right
    ''' child must be a real node.
    ''' </summary>
    Private Sub RotateLeft(ByRef TheNode As ClassRBTreeNode)
        Dim X As ClassRBTreeNode
        Dim Y As ClassRBTreeNode
        X = TheNode
        Y = TheNode.Right
        X.Right = Y.Left
        If Not (Y.Left Is NilNode) Then
            Y.Left.Parent = X
        End If
        Y.Parent = X.Parent
        If X.Parent Is NilNode Then
            Root = Y
        Else
            If X Is X.Parent.Left Then
                X.Parent.Left = Y
            Else
                X.Parent.Right = Y
            End If
        End If
        Y.Left = X
        X.Parent = Y
    End Sub
    ''' <summary>
    ''' Mirror of RotateLeft: the left child rises and its old right subtree moves under TheNode's
    ''' left.
    ''' </summary>
    Private Sub RotateRight(ByRef TheNode As ClassRBTreeNode)
        Dim X As ClassRBTreeNode
        Dim Y As ClassRBTreeNode
        X = TheNode
        Y = TheNode.Left
        X.Left = Y.Right
        If Not (Y.Right Is NilNode) Then
            Y.Right.Parent = X
        End If
        Y.Parent = X.Parent
        If X.Parent Is NilNode Then
            Root = Y
        Else
            If X Is X.Parent.Right Then
                X.Parent.Right = Y
            Else
                X.Parent.Left = Y
            End If
        End If
        Y.Right = X
        X.Parent = Y
    End Sub

    ''' <summary>
    ''' Add calls this only after FindNode misses, so equal keys never reach the descent.
    ''' </summary>
    Private Sub Insert(ByVal TheNode As ClassRBTreeNode)
        Dim Y As ClassRBTreeNode
        Dim X As ClassRBTreeNode
        Dim NewNode As ClassRBTreeNode

        Y = NilNode
        X = Root
        NewNode = TheNode

        ' Y trails X, so when X reaches the sentinel, Y is the parent to attach to; if the tree
        ' was empty Y stays NilNode and the node becomes Root.
        Do While Not (X Is NilNode)
            Y = X
            If NodeComparer.Compare(NewNode.Key, X.Key) < 0 Then
                X = X.Left
            Else
                X = X.Right
            End If
        Loop

        NewNode.Parent = Y
        If Y Is NilNode Then
            Root = NewNode
        Else
            If NodeComparer.Compare(NewNode.Key, Y.Key) < 0 Then
                Y.Left = NewNode
            Else
                Y.Right = NewNode
            End If
        End If

        ' A new node is red with sentinel children, so black counts stay equal and only a red-red
        ' clash with its parent can need fixing.
        NewNode.Left = NilNode
        NewNode.Right = NilNode
        NewNode.Color = ClassRBTreeNode.NodeColorEnum.Red

        ' A red parent is never the root, so the grandparent is a real node; the black root and
        ' black sentinel end the loop.
        Do While NewNode.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red

            ' The else branch mirrors this one with left and right swapped.
            If NewNode.Parent Is NewNode.Parent.Parent.Left Then
                Y = NewNode.Parent.Parent.Right
                ' Y is the uncle. Red uncle: move the red up to the grandparent and continue two
                ' levels higher.
                If Y.Color = ClassRBTreeNode.NodeColorEnum.Red Then
                    'CASE 1
                    NewNode.Parent.Color = ClassRBTreeNode.NodeColorEnum.Black
                    Y.Color = ClassRBTreeNode.NodeColorEnum.Black
                    NewNode.Parent.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red
                    NewNode = NewNode.Parent.Parent
                Else
                    'CASE 2
                    If NewNode Is NewNode.Parent.Right Then
                        ' Inner grandchild: rotate at the parent to turn it into the outer shape
                        ' for case 3.
                        NewNode = NewNode.Parent
                        RotateLeft(NewNode)
                    End If
                    'CASE 3
                    NewNode.Parent.Color = ClassRBTreeNode.NodeColorEnum.Black
                    ' Outer shape: after the rotation the black former parent holds the
                    ' grandparent's place, so the loop ends.
                    NewNode.Parent.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red
                    RotateRight(NewNode.Parent.Parent)
                End If
            Else
                Y = NewNode.Parent.Parent.Left
                If Y.Color = ClassRBTreeNode.NodeColorEnum.Red Then
                    'CASE 1
                    NewNode.Parent.Color = ClassRBTreeNode.NodeColorEnum.Black
                    Y.Color = ClassRBTreeNode.NodeColorEnum.Black
                    NewNode.Parent.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red
                    NewNode = NewNode.Parent.Parent
                Else
                    'CASE 2
                    If NewNode Is NewNode.Parent.Left Then
                        NewNode = NewNode.Parent
                        RotateRight(NewNode)
                    End If
                    'CASE 3
                    NewNode.Parent.Color = ClassRBTreeNode.NodeColorEnum.Black
                    NewNode.Parent.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red
                    RotateLeft(NewNode.Parent.Parent)
                End If
            End If

        Loop

        ' Case 1 can leave the root red; blackening it adds one black to every path equally.
        Root.Color = ClassRBTreeNode.NodeColorEnum.Black
    End Sub


    ''' <summary>
    ''' Z keeps its position; the node actually unlinked is Y, which is Z when Z has at most one
    ''' real child, else Z's successor, which has no left child.
    ''' </summary>
    Private Sub Delete(ByVal TheNode As ClassRBTreeNode)
        Dim X As ClassRBTreeNode
        Dim Y As ClassRBTreeNode
        Dim Z As ClassRBTreeNode
        Z = TheNode
        If Z.Left Is NilNode Or Z.Right Is NilNode Then
            Y = Z
        Else
            Y = FindSuccessor(Z)
        End If
        ' X is Y's only possible real child, or the sentinel.
        If Not (Y.Left Is NilNode) Then
            X = Y.Left
        Else
            X = Y.Right
        End If
        ' Set even on the sentinel so DeleteFixUp can reach X's parent from it.
        X.Parent = Y.Parent
        If Y.Parent Is NilNode Then
            Root = X
        Else
            If (Y Is Y.Parent.Left) Then
                Y.Parent.Left = X
            Else
                Y.Parent.Right = X
            End If
        End If
        ' Z now carries the successor's key and items, and the successor object leaves the tree.
        If Not (Y Is Z) Then
            Z.Key = Y.Key
            Z.Items = Y.Items
        End If

        ' Unlinking a red node changes no black count; a black one leaves X's paths one black
        ' short.
        If Y.Color = ClassRBTreeNode.NodeColorEnum.Black Then
            DeleteFixUp(X)
        End If

    End Sub


    Private Function FindSuccessor(ByVal TheNode As ClassRBTreeNode) As ClassRBTreeNode
        Dim X As ClassRBTreeNode
        Dim Y As ClassRBTreeNode
        X = TheNode
        If Not (TheNode.Right Is NilNode) Then
            Return (TreeMinimum(X.Right))
        End If
        Y = X.Parent
        ' Climbs past right-child links; the first ancestor reached from the left is the
        ' successor, or NilNode after the largest key.
        Do While Not (Y Is NilNode) And X Is Y.Right
            X = Y
            Y = Y.Parent
        Loop
        Return (Y)
    End Function
    Private Function TreeMinimum(ByVal X As ClassRBTreeNode) As ClassRBTreeNode
        'warning.. tree_minimum has a different signature from Introduction to Algroithsm
        Do While Not (X.Left Is NilNode)
            X = X.Left
        Loop
        Return (X)
    End Function

    ''' <summary>
    ''' X carries an extra black, and W is always X's sibling; each pass moves the deficit up or
    ''' ends with a rotation.
    ''' </summary>
    Private Sub DeleteFixUp(ByRef TheNode As ClassRBTreeNode)
        Dim X As ClassRBTreeNode
        Dim W As ClassRBTreeNode
        X = TheNode
        Do While Not (X Is Root) And (X.Color = ClassRBTreeNode.NodeColorEnum.Black)
            If X Is X.Parent.Left Then
                W = X.Parent.Right
                ' Red sibling: rotate it above the parent so X gets a black sibling.
                If W.Color = ClassRBTreeNode.NodeColorEnum.Red Then        'Case 1
                    W.Color = ClassRBTreeNode.NodeColorEnum.Black
                    X.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red
                    RotateLeft(X.Parent)
                    W = X.Parent.Right
                End If
                ' Both nephews black: redden the sibling and push the deficit up to the parent.
                If W.Left.Color = ClassRBTreeNode.NodeColorEnum.Black And W.Right.Color = ClassRBTreeNode.NodeColorEnum.Black Then 'Case 2
                    W.Color = ClassRBTreeNode.NodeColorEnum.Red
                    X = X.Parent
                Else
                    ' Only the near nephew is red: rotate at the sibling so the red lands on the
                    ' far side.
                    If W.Right.Color = ClassRBTreeNode.NodeColorEnum.Black Then        'Case 3
                        W.Left.Color = ClassRBTreeNode.NodeColorEnum.Black
                        W.Color = ClassRBTreeNode.NodeColorEnum.Red
                        RotateRight(W)
                        W = X.Parent.Right
                    End If
                    ' Far nephew red: the rotation at the parent adds one black on X's side,
                    ' fixing the deficit.
                    W.Color = X.Parent.Color       'Case 4
                    X.Parent.Color = ClassRBTreeNode.NodeColorEnum.Black
                    W.Right.Color = ClassRBTreeNode.NodeColorEnum.Black
                    RotateLeft(X.Parent)
                    X = Root                        'this is to exit the loop
                End If
            Else
                W = X.Parent.Left
                If W.Color = ClassRBTreeNode.NodeColorEnum.Red Then        'Case 1
                    W.Color = ClassRBTreeNode.NodeColorEnum.Black
                    X.Parent.Color = ClassRBTreeNode.NodeColorEnum.Red
                    RotateRight(X.Parent)
                    W = X.Parent.Left
                End If
                If W.Right.Color = ClassRBTreeNode.NodeColorEnum.Black And W.Left.Color = ClassRBTreeNode.NodeColorEnum.Black Then 'Case 2
                    W.Color = ClassRBTreeNode.NodeColorEnum.Red
                    X = X.Parent
                Else
                    If W.Left.Color = ClassRBTreeNode.NodeColorEnum.Black Then        'Case 3
                        W.Right.Color = ClassRBTreeNode.NodeColorEnum.Black
                        W.Color = ClassRBTreeNode.NodeColorEnum.Red
                        RotateLeft(W)
                        W = X.Parent.Left
                    End If
                    W.Color = X.Parent.Color       'Case 4
                    X.Parent.Color = ClassRBTreeNode.NodeColorEnum.Black
                    W.Left.Color = ClassRBTreeNode.NodeColorEnum.Black
                    RotateRight(X.Parent)
                    X = Root
                End If
            End If
        Loop
        ' A red X, or the root, absorbs the extra black here.
        X.Color = ClassRBTreeNode.NodeColorEnum.Black
    End Sub

    ''' <summary>
    ''' Returns Nothing, never NilNode, when the key is absent or the tree is empty.
    ''' </summary>
    Public Function FindNode(ByVal TheKey As Object) As ClassRBTreeNode
        Dim X As ClassRBTreeNode
        Dim R As Integer
        X = Root
        Do While Not (X Is NilNode)
            ' Operands are node key then TheKey, so a negative result sends the search right.
            R = NodeComparer.Compare(X.Key, TheKey)
            If R = 0 Then
                Return (X)
            Else
                If R < 0 Then
                    X = X.Right
                Else
                    X = X.Left
                End If
            End If
        Loop
        Return Nothing
    End Function

    'PUBLIC INTERFACE
    Public Sub New()
        NilNode = New ClassRBTreeNode
        NilNode.Parent = NilNode
        NilNode.Right = NilNode
        NilNode.Left = NilNode
        NilNode.Color = ClassRBTreeNode.NodeColorEnum.Black
        Root = NilNode
    End Sub

    ''' <summary>
    ''' Returns NilNode, not Nothing, for an empty tree.
    ''' </summary>
    Public Function GetRoot() As ClassRBTreeNode
        Return Root
    End Function

    ''' <summary>
    ''' Any non-empty tree falls through to the Boolean default, False.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        If Root Is NilNode Then Return True
    End Function

    ''' <summary>
    ''' With a right subtree, the successor is its leftmost node.
    ''' </summary>
    Public Function GetNextSorted(ByVal TheNode As ClassRBTreeNode) As ClassRBTreeNode
        If Not (TheNode.Right Is NilNode) Then
            'min(x.right)
            If TheNode.Right.Left Is NilNode Then
                Return (TheNode.Right)
            End If
            TheNode = TheNode.Right.Left
            Do While Not (TheNode.Left Is NilNode)
                TheNode = TheNode.Left
            Loop
            Return (TheNode)
        End If
        ' Otherwise climbs until the current node is a left child; its parent is next. Reaching
        ' Root first means TheNode held the largest key, giving Nothing.
        Do While Not ((TheNode.Parent.Left Is TheNode) Or TheNode Is Root)
            TheNode = TheNode.Parent
        Loop
        If Not (TheNode Is Root) Then
            Return TheNode.Parent
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Mirror of GetNextSorted, giving Nothing before the first key.
    ''' </summary>
    Public Function GetPreviousSorted(ByVal TheNode As ClassRBTreeNode) As ClassRBTreeNode
        If Not (TheNode.Left Is NilNode) Then
            'max(x.left)
            If TheNode.Left.Right Is NilNode Then
                Return (TheNode.Left)
            End If
            TheNode = TheNode.Left.Right
            Do While Not (TheNode.Right Is NilNode)
                TheNode = TheNode.Right
            Loop
            Return (TheNode)
        End If
        Do While Not ((TheNode.Parent.Right Is TheNode) Or TheNode Is Root)
            TheNode = TheNode.Parent
        Loop
        If Not (TheNode Is Root) Then
            Return TheNode.Parent
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Smallest key; Nothing for an empty tree.
    ''' </summary>
    Public Function GetFirstSorted() As ClassRBTreeNode
        Dim X As ClassRBTreeNode
        X = Root
        If Root Is NilNode Then Return Nothing
        Do While Not (X.Left Is NilNode)
            X = X.Left
        Loop
        Return X
    End Function

    Public Function GetLastSorted() As ClassRBTreeNode
        Dim X As ClassRBTreeNode
        X = Root
        If Root Is NilNode Then Return Nothing
        Do While Not (X.Right Is NilNode)
            X = X.Right
        Loop
        Return X
    End Function

    ''' <summary>
    ''' Key 1 with items a, and key 3 with items b and c, gives a, b, c; an empty tree gives an
    ''' empty array.
    ''' </summary>
    Public Function ToArray() As Object()
        Dim List As New ArrayList
        Dim Node As ClassRBTreeNode
        Node = GetFirstSorted()
        Do Until Node Is Nothing
            For i As Integer = 0 To Node.Items.Count - 1
                List.Add(Node.Items(i))
            Next
            Node = GetNextSorted(Node)
        Loop
        Return List.ToArray
    End Function

End Class
