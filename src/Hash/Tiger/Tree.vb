Namespace Hash.Tiger
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Manage a Tiger tree. All in all does everything a Tiger tree should
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class Tree
        ''' <summary>
        ''' Tiger digest length in bytes. Every node hash and every entry passed to SetValidHashes
        ''' has this size.
        ''' </summary>
        Public Const HashSize As Integer = 24
        ''' <summary>
        ''' Size of the smallest hashed piece. SetBlockSize makes each leaf cover a power-of-two
        ''' multiple of it.
        ''' </summary>
        Public Const G2BlockSize As Integer = 1024

        ''' <summary>
        ''' Bytes covered by one leaf, chosen from the input length in SetBlockSize.
        ''' </summary>
        Public BlockSize As Integer = G2BlockSize

        ''' <summary>
        ''' BlockSize divided by G2BlockSize. HashBlock combines this many 1024-byte pieces into one
        ''' leaf hash.
        ''' </summary>
        Private BlockMultiple As Integer = 1
        ''' <summary>
        ''' Shared by all trees. ResetSettings reloads it, and each constructor calls ResetSettings.
        ''' </summary>
        Private Shared IsRealTime As Boolean
        Private IsRealTimeOverride As Boolean
        Private MyRootNode As Node
        Private MyNodesByBlock() As Node
        Private MyInputStream As IO.Stream
        Private MyInputLength As Long
        ''' <summary>
        ''' Set by the calls that add or check hashes. Revalidate does nothing while it is False.
        ''' </summary>
        Private ChangedSinceRevalidate As Boolean

        Public Event ValidatePart(ByVal ThePart As DalbeBex.DataStructures.Sets.SetRange)
        Public Event InvalidatePart(ByVal ThePart As DalbeBex.DataStructures.Sets.SetRange)

        ''' <summary>
        ''' Outcome of hashing one or more blocks. The default value means no mismatch was found.
        ''' </summary>
        Public Structure HashResultStruct
            Public IsInvalid As Boolean

            'result was that the hash part is invalid
            Public InvalidPart As DalbeBex.DataStructures.Sets.SetRange
            Public Sub New(ByVal Invalid As Boolean, Optional ByVal TheInvalidPart As DalbeBex.DataStructures.Sets.SetRange = Nothing)
                IsInvalid = Invalid
                InvalidPart = TheInvalidPart
            End Sub

            ''' <summary>
            ''' Add a hash result to this one.
            ''' </summary>
            ''' <param name="OtherHashResult">The other hash result to add</param>
            ''' <remarks></remarks>
            Public Sub Add(ByVal OtherHashResult As HashResultStruct)
                ' Merging keeps any failure: once a result is invalid the combined result stays
                ' invalid, and the invalid ranges are united.
                IsInvalid = IsInvalid Or OtherHashResult.IsInvalid

                If InvalidPart Is Nothing And Not OtherHashResult.InvalidPart Is Nothing Then
                    InvalidPart = OtherHashResult.InvalidPart
                ElseIf Not InvalidPart Is Nothing And Not OtherHashResult.InvalidPart Is Nothing Then
                    InvalidPart = InvalidPart.Union(OtherHashResult.InvalidPart)
                End If
            End Sub
        End Structure

#Region "Property IsThisRealTime"
        ''' <summary>
        ''' Is the tree hash corruption checking done real time
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property IsThisRealTime() As Boolean
            Get
                ' The instance override can only force real-time checking on. Setting it to False
                ' falls back to the shared setting.
                If IsRealTimeOverride Then Return True
                Return IsRealTime
            End Get
            Set(ByVal Value As Boolean)
                IsRealTimeOverride = Value
            End Set
        End Property
#End Region

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Create a new Tiger Tree for the input 
        ''' </summary>
        ''' <param name="TheInputLength">The input stream length</param>
        ''' <param name="TheInputStream">Source data</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal TheInputLength As Long, ByVal TheInputStream As IO.Stream)
            ' amount of data in each block. calculated from TheInputLength below
            Call SetBlockSize(TheInputLength)

            ' number of blocks = size/blocksize, rounded up
            Dim numberofblocks As Integer
            If TheInputLength > 0 Then
                ' Ceiling division, because -Int(-x) rounds up. Example: 2500 bytes with BlockSize
                ' 1024 gives -Int(-2.44) = 3 blocks.
                numberofblocks = CInt(-Int(-TheInputLength / BlockSize))
            Else
                ' An empty input still gets one leaf, so the tree always has a root.
                numberofblocks = 1
            End If

            ' for each block there is a node construct initially on its own, added in order
            ReDim MyNodesByBlock(numberofblocks - 1)
            Dim i As Integer
            Dim thisnode As Node
            Dim node2 As Node
            Dim tmpnode As Node
            Dim donestacking As Boolean
            '  build tree:
            '   stack is empty
            '   for all blocks :
            '   --push block node to stack 
            '   --as long as the top 2 nodes on the stack are on the same level and aren't in the HASH_GROUP_DONE state:
            '   ----pop the two nodes into node1 and node 2
            '   ----join them into a node on one level higher, let thisnode point to that new node
            '   ----push the new node
            '  at the end, there should be one node left. make the root pointer point to that node
            '   first, build the base stack
            Dim nstack As New System.Collections.Stack
            ' Works like a binary counter. Each new leaf merges with equal-level nodes already on
            ' the stack, so after 4 leaves the stack holds one level-2 node, and after 6 leaves it
            ' holds a level-2 node and a level-1 node.
            For i = 0 To numberofblocks - 1
                thisnode = New Node
                nstack.Push(thisnode)

                MyNodesByBlock(i) = thisnode
                thisnode.BlockIndex = i

                ' stack cascade merging
                donestacking = False
                While (Not donestacking) And (nstack.Count >= 2)
                    thisnode = nstack.Pop()
                    node2 = nstack.Pop()
                    If thisnode.BuildLevel = node2.BuildLevel Then
                        tmpnode = New Node
                        tmpnode.BuildLevel = thisnode.BuildLevel + 1
                        tmpnode.LeftChild = node2
                        tmpnode.RightChild = thisnode
                        thisnode.Parent = tmpnode
                        node2.Parent = tmpnode
                        nstack.Push(tmpnode)
                    Else
                        donestacking = True
                        nstack.Push(node2)
                        nstack.Push(thisnode)
                    End If
                End While
            Next
            '   now, wrap up the stack
            '
            '   the base stack comprises of some nodes with equal, ascending
            '   buildlevels at the top, then a group of nodes all with the same
            '   buildlevel at the bottom. The nodes at the top are subjected to
            '   repeated pairing until only one node is left.
            '
            While nstack.Count <> 1
                ' Leftover nodes are folded from the top. The topmost node gets a parent one level
                ' higher that has only a RightChild, and that parent merges with the node below
                ' once their levels match. Example with 3 leaves: the stack is [level-1 node, leaf
                ' 2], leaf 2 is lifted to level 1, then both join into the level-2 root.
                node2 = nstack.Pop()
                thisnode = New Node
                thisnode.BuildLevel = node2.BuildLevel + 1
                ' With no LeftChild, the parent's hash is its child's hash unchanged. Validate and
                ' ValidateExternal rely on this.
                thisnode.RightChild = node2
                node2.Parent = thisnode

                nstack.Push(thisnode)

                ' stack cascade merging
                donestacking = False
                While Not donestacking And nstack.Count <> 1
                    thisnode = nstack.Pop()
                    node2 = nstack.Pop()
                    If thisnode.BuildLevel = node2.BuildLevel Then
                        tmpnode = New Node
                        tmpnode.BuildLevel = thisnode.BuildLevel + 1
                        tmpnode.LeftChild = node2
                        tmpnode.RightChild = thisnode
                        thisnode.Parent = tmpnode
                        node2.Parent = tmpnode
                        nstack.Push(tmpnode)
                    Else
                        donestacking = True
                        nstack.Push(node2)
                        nstack.Push(thisnode)
                    End If
                End While
            End While

            ' For a single block the root is the leaf itself.
            MyRootNode = nstack.Pop()
            MyInputStream = TheInputStream
            MyInputLength = TheInputLength

            ' Rereads the shared real-time setting each time a tree is built.
            Call ResetSettings()
        End Sub

#Region "Sub SetBlockSize"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Set the blocksize adn the block multiple according to the file size
        ''' </summary>
        ''' <param name="TheInputLength">Length of the data to make the tree for</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub SetBlockSize(ByVal TheInputLength As Long)
            Dim templong As Long = TheInputLength

            ' The thresholds double along with the block size, so below 640 MiB a file never has
            ' more than 5120 leaves (5 MiB / 1 KiB = 5120, 10 MiB / 2 KiB = 5120, and so on).
            ' Example: 6 MiB gives 2048-byte blocks and 3072 leaves. Above 640 MiB the leaf count
            ' grows with the file.
            If templong < 5 * 1024 * 1024 Then
                BlockSize = G2BlockSize
                BlockMultiple = 1
            ElseIf templong < 10 * 1024 * 1024 Then
                BlockSize = 2 * G2BlockSize
                BlockMultiple = 2
            ElseIf templong < 20 * 1024 * 1024 Then
                BlockSize = 4 * G2BlockSize
                BlockMultiple = 4
            ElseIf templong < 40 * 1024 * 1024 Then
                BlockSize = 8 * G2BlockSize
                BlockMultiple = 8
            ElseIf templong < 80 * 1024 * 1024 Then
                BlockSize = 16 * G2BlockSize
                BlockMultiple = 16
            ElseIf templong < 160 * 1024 * 1024 Then
                BlockSize = 32 * G2BlockSize
                BlockMultiple = 32
            ElseIf templong < 320 * 1024 * 1024 Then
                BlockSize = 64 * G2BlockSize
                BlockMultiple = 64
            ElseIf templong < 640 * 1024 * 1024 Then
                BlockSize = 128 * G2BlockSize
                BlockMultiple = 128
            Else
                BlockSize = 256 * G2BlockSize
                BlockMultiple = 256
            End If
        End Sub
#End Region

#Region "Sub ResetSettings"
        ''' <summary>
        ''' Update the settings for tiger corruption checking
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub ResetSettings()
            ' Boolean.Parse throws unless the text read is "True" or "False" (case is ignored), so
            ' a malformed setting makes tree construction fail.
            IsRealTime = Boolean.Parse(SettingsService.ReadWrite("Transfers.Downloads.TigerRealTime", Nothing))
        End Sub
#End Region

#Region "Sub SetRootHash(TheRootHash As Byte())"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Make the root valid
        ''' </summary>
        ''' <param name="TheRootHash">The root hash to set</param>
        ''' <remarks>
        ''' You cant set the root hash to null.
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub SetRootHash(ByVal TheRootHash As Byte())
            If MyRootNode Is Nothing Then Exit Sub

            If TheRootHash Is Nothing = False Then
                ' A hash of the wrong length is ignored without error.
                If TheRootHash.Length <> HashSize Then Exit Sub
                ' An already trusted root is kept. A different hash passed later does not replace
                ' it.
                If (MyRootNode.Flags And Node.NodeFlagsEnum.Valid) <> Node.NodeFlagsEnum.Valid Then
                    ReDim MyRootNode.Hash(HashSize - 1)
                    Array.Copy(TheRootHash, 0, MyRootNode.Hash, 0, HashSize)
                    ' External marks the hash as coming from another source. Valid makes Validate
                    ' compare computed hashes against it instead of storing them.
                    MyRootNode.Flags = Node.NodeFlagsEnum.External Or Node.NodeFlagsEnum.Valid
                End If
                ' Forces a rerun over the leaves hashed so far, because they could not be checked
                ' before a root existed.
                ChangedSinceRevalidate = True
                Call Revalidate()
            End If
        End Sub
#End Region

#Region "Function NeedsRootHash As Boolean"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Get a value indicating wether this tree needs a root hash
        ''' </summary>
        ''' <returns>true if the tree needs a root hash to validate</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function NeedsRootHash() As Boolean
            If MyRootNode Is Nothing Then Return False
            ' True until a trusted root hash has been set.
            If (MyRootNode.Flags And Node.NodeFlagsEnum.Valid) <> Node.NodeFlagsEnum.Valid Then Return True
            Return False
        End Function
#End Region

#Region "Function SetValidHashes(TheHashes As Byte()) As Boolean"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Make a specified set of hashes in the tree as valid
        ''' </summary>
        ''' <param name="TheHashes">Array of tiger tree hashes to validate</param>
        ''' <returns>Boolean wether the valid hashes have been set correctly.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function SetValidHashes(ByVal TheHashes() As Byte) As Boolean
            ' Returns True without doing anything when there is nothing to check against or
            ' nothing is given. It returns False only for a length that is not a whole number of
            ' hashes, or for a mismatch.
            If MyRootNode Is Nothing Then Return True
            If (MyRootNode.Flags And Node.NodeFlagsEnum.Valid) <> Node.NodeFlagsEnum.Valid Then Return True
            If TheHashes Is Nothing Then Return True
            If TheHashes.Length = 0 Then Return True
            ' Guarantees that every 24-byte read below stays inside the array.
            If TheHashes.Length Mod HashSize <> 0 Then Return False
            Dim queue As New Queue
            Dim nqueue As New Queue
            queue.Enqueue(MyRootNode)
            Dim x As Integer
            Dim queuelen As Integer
            ' x counts the nodes still to take from the current level, starting at 1 for the root
            ' level. queuelen counts the nodes queued for the next level.
            x = x + 1
            Dim tmpnode As Node
            Dim currentelement As Integer

            ' Hashes are consumed in breadth-first order: root first, then left to right within
            ' each level. This is the order GetValidHashes writes them. Any hashes left after the
            ' last node are ignored.
            While queue.Count <> 0 And currentelement <> TheHashes.Length
                ' End of a level?
                If x = 0 Then
                    x = queuelen
                    queuelen = 0
                    ' Only the nodes of the deepest level reached stay in nqueue. Their hashes are
                    ' checked upward against the trusted levels above.
                    nqueue.Clear()
                End If

                tmpnode = queue.Dequeue
                x = x - 1

                If tmpnode.LeftChild IsNot Nothing Then
                    queue.Enqueue(tmpnode.LeftChild)
                    queuelen = queuelen + 1
                End If
                If tmpnode.RightChild IsNot Nothing Then
                    queue.Enqueue(tmpnode.RightChild)
                    queuelen = queuelen + 1
                End If

                ' snoop. if the node already is in VALID state, we can continue by looking at the children. If not, assume that
                ' the chec in the input file is the right one, and add it to the check queue

                If (tmpnode.Flags And Node.NodeFlagsEnum.Valid) = Node.NodeFlagsEnum.Valid Then
                    ' node is already checked, just compare
                    If Util.Util.ArrayEqual(TheHashes, currentelement, tmpnode.Hash, 0, HashSize) = False Then
                        ' A mismatch with an already trusted node rejects the whole set. Nodes
                        ' updated earlier in this call keep the hashes stored in them.
                        Return False
                    Else
                        currentelement = currentelement + HashSize
                    End If
                Else
                    ' set the node to external
                    tmpnode.Hash = New Byte(HashSize - 1) {}
                    Array.Copy(TheHashes, currentelement, tmpnode.Hash, 0, HashSize)
                    currentelement = currentelement + HashSize
                    ' Replaces all earlier flags of the node with External only.
                    tmpnode.Flags = Node.NodeFlagsEnum.External
                    nqueue.Enqueue(tmpnode)
                End If
            End While

            ' finally, check whether the external nodes revalidate the full tree.
            Dim ReturnValue As Boolean = RevalidateExternal(nqueue)
            ' After the external check, the locally hashed leaves are rerun so they can be
            ' compared against any newly trusted nodes.
            ChangedSinceRevalidate = True
            Call Revalidate()

            Return ReturnValue
        End Function
#End Region

#Region "Function HashNodes(Node1 As Node, Node2 As Node) As Byte()"
        ''' <summary>
        ''' gets the tiger hash of the combination of two nodes ; checking for invalid and setting valid status are *not* done here
        ''' </summary>
        ''' <param name="Node1"></param>
        ''' <param name="Node2"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function HashNodes(ByVal Node1 As Node, ByVal Node2 As Node) As Byte()
            ' 49 bytes: a prefix byte of 1 marks an internal node, followed by the left hash at
            ' offset 1 and the right hash at offset 25. Leaves use prefix 0 (see HashG2Block), so
            ' leaf input and internal-node input always differ in the first byte.
            Dim Bytes(48) As Byte

            Bytes(0) = 1
            Array.Copy(Node1.Hash, 0, Bytes, 1, HashSize)
            Array.Copy(Node2.Hash, 0, Bytes, 25, HashSize)

            Dim result(HashSize - 1) As Byte

            DLL.TigerTreeDLL.tiger(Bytes, 49, result)

            Return result
        End Function
#End Region

#Region "Function HashNodes(Node1Hash() As Byte, Node2Hash() As Byte) As Byte()"
        ''' <summary>
        ''' gets the tiger hash of the combination of two hashes ; checking for invalid and setting valid status are *not* done here
        ''' </summary>
        ''' <remarks></remarks>
        Private Function HashNodes(ByVal Node1Hash() As Byte, ByVal Node2Hash() As Byte) As Byte()
            ' Same layout as the node overload: 1, then the left hash, then the right hash.
            Dim Bytes(48) As Byte

            Bytes(0) = 1
            Array.Copy(Node1Hash, 0, Bytes, 1, HashSize)
            Array.Copy(Node2Hash, 0, Bytes, 25, HashSize)

            Dim result(HashSize - 1) As Byte

            DLL.TigerTreeDLL.tiger(Bytes, 49, result)

            Return result
        End Function
#End Region

#Region "Function HashBlock(StreamPos As Long) As Byte()"
        ''' <summary>
        ''' hashes the big block starting at the current explorer position WRT the input stream ; the explorer is then put at the end of the current hash block
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function HashBlock(ByVal StreamPos As Long) As Byte()
            ' A leaf spans BlockMultiple 1024-byte pieces. Their hashes are combined into a
            ' subtree and only its top hash is returned, so the leaf hash equals that subtree's
            ' hash in a tree built on 1024-byte pieces.
            If BlockMultiple = 1 Then
                Return HashG2Block(StreamPos)
            Else
                Dim numreads As Integer
                Dim temparray() As Byte
                Dim node As Node
                Dim tempnode As Node

                ' read the g2blocks and make an array of nodes with them
                ' ignore the blocks that read 0 bytes
                Dim q As New Stack
                numreads = BlockMultiple
                Do
                    node = New Node
                    node.Hash = HashG2Block(StreamPos)
                    node.BuildLevel = 0
                    StreamPos += G2BlockSize
                    numreads -= 1
                    If q.Count > 0 Then
                        Do
                            tempnode = CType(q.Pop, Node)
                            If node.BuildLevel = tempnode.BuildLevel Then
                                temparray = HashNodes(tempnode, node)
                                node = New Node
                                node.Hash = temparray
                                node.BuildLevel = tempnode.BuildLevel + 1
                            Else
                                q.Push(tempnode)
                                Exit Do
                            End If
                        Loop Until q.Count = 0
                    End If
                    q.Push(node)
                Loop Until numreads = 0 Or StreamPos >= MyInputLength
                ' Leftover nodes are joined from the top down, which gives the same result as
                ' lifting a lone right node unchanged. With 3 pieces the result is
                ' hash(hash(p0,p1), p2). Levels are only bookkeeping here.
                Do Until q.Count = 1
                    tempnode = CType(q.Pop, Node)
                    node = CType(q.Pop, Node)
                    tempnode.BuildLevel = node.BuildLevel
                    temparray = HashNodes(node, tempnode)
                    node = New Node
                    node.Hash = temparray
                    node.BuildLevel = tempnode.BuildLevel + 1
                    q.Push(node)
                Loop

                ' After the fold, node is the single stacked node. If the stack already held one
                ' node, it is the last one pushed.
                Return node.Hash
            End If
        End Function
#End Region

#Region "Function HashBlock(InBytes() As Byte, Position As Integer, Length As Integer) As Byte()"
        ''' <summary>
        ''' hashes the big block starting at the current explorer position WRT the paddedCached array ; the explorer is then put at the end of the current hash block
        ''' </summary>
        ''' <param name="InBytes">The byte array that contains the bytes to hash</param>
        ''' <param name="Position">The offset in inbytes where the data starts</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function HashBlock(ByVal InBytes() As Byte, ByVal Position As Integer, ByVal Length As Integer) As Byte()
            ' Same as the stream overload, but reads from InBytes starting at Position. Length is
            ' the end offset within InBytes, not a count from Position.
            If BlockMultiple = 1 Then
                Return HashG2Block(InBytes, Position, Length)
            Else
                Dim numreads As Integer
                Dim temparray() As Byte
                Dim node As Node
                Dim tempnode As Node
                ' read the g2blocks and make an array of nodes with them
                ' ignore the blocks that read 0 bytes
                Dim q As New Stack
                numreads = BlockMultiple
                Do
                    node = New Node
                    node.Hash = HashG2Block(InBytes, Position, Length)
                    node.BuildLevel = 0
                    Position += G2BlockSize
                    numreads -= 1
                    If q.Count > 0 Then
                        Do
                            tempnode = CType(q.Pop, Node)
                            If node.BuildLevel = tempnode.BuildLevel Then
                                temparray = HashNodes(tempnode, node)
                                node = New Node
                                node.Hash = temparray
                                node.BuildLevel = tempnode.BuildLevel + 1
                            Else
                                q.Push(tempnode)
                                Exit Do
                            End If
                        Loop Until q.Count = 0
                    End If
                    q.Push(node)
                Loop Until numreads = 0 Or Position >= Length
                Do Until q.Count = 1
                    tempnode = CType(q.Pop, Node)
                    node = CType(q.Pop, Node)
                    tempnode.BuildLevel = node.BuildLevel
                    temparray = HashNodes(node, tempnode)
                    node = New Node
                    node.Hash = temparray
                    node.BuildLevel = tempnode.BuildLevel + 1
                    q.Push(node)
                Loop

                Return node.Hash
            End If
        End Function
#End Region

#Region "Function HashG2Block(StreamPos As Long) As Byte()"
        ''' <summary>
        ''' hashes the small block starting at the specified stream position ; the explorer is advanced to the end of the current hash block for the caller to continue
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function HashG2Block(ByVal StreamPos As Long) As Byte()
            Dim databuffer() As Byte
            Dim numwant As New Integer

            ' do we want the full block, or just what is left ?
            Dim length As Long = MyInputLength - StreamPos

            If length < G2BlockSize Then
                numwant = CInt(length)
            Else
                numwant = G2BlockSize
            End If

            ' One byte longer than the data. Index 0 stays 0 as the leaf prefix, and the data is
            ' read in from offset 1.
            ReDim databuffer(CInt(numwant))

            MyInputStream.Seek(StreamPos, IO.SeekOrigin.Begin)
            MyInputStream.Read(databuffer, 1, numwant)

            Dim result(HashSize - 1) As Byte

            ' Hashes the prefix plus numwant bytes. At the end of the input this is the single
            ' prefix byte.
            DLL.TigerTreeDLL.tiger(databuffer, numwant + 1, result)
            Return result
        End Function
#End Region

#Region "Function HashG2Block(InBytes() As Byte, Position As Integer) As Byte()"
        ''' <summary>
        ''' hashes the small block starting at the specified stream position ; the explorer is advanced to the end of the current hash block for the caller to continue
        ''' </summary>
        ''' <param name="InBytes">The data to be hashed</param>
        ''' <param name="Position">The offset in inbytes where the data starts</param>
        ''' <returns>Hash of g2 block</returns>
        ''' <remarks></remarks>
        Private Function HashG2Block(ByVal InBytes() As Byte, ByVal Position As Integer, ByVal Length As Integer) As Byte()
            Dim databuffer() As Byte
            Dim numwant As Integer

            ' do we want the full block, or just what is left ?
            Dim length2 As Integer = Length - Position
            If length2 < G2BlockSize Then
                numwant = CInt(length2)
            Else
                numwant = G2BlockSize
            End If

            ' Always 1025 bytes long, but only the prefix and numwant data bytes are hashed.
            ReDim databuffer(G2BlockSize)

            ' Data goes after the zero leaf prefix at index 0.
            Array.Copy(InBytes, Position, databuffer, 1, numwant)

            Dim result(HashSize - 1) As Byte

            DLL.TigerTreeDLL.tiger(databuffer, numwant + 1, result)
            Return result
        End Function
#End Region

#Region "Sub Revalidate"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Revalidate all the hashes in this tree that currently arent validated
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Sub Revalidate()
            ' Cleared before the loop, so changes made during the loop do not trigger another
            ' pass.
            If ChangedSinceRevalidate = False Then Exit Sub
            ChangedSinceRevalidate = False
            Dim i As Integer
            Dim n As Node
            For i = 0 To MyNodesByBlock.Length - 1
                n = MyNodesByBlock(i)
                ' Only leaves holding a local hash are rerun, using the hash they already hold.
                ' Leaves that are already Valid pass again and raise ValidatePart again for ranges
                ' already reported.
                If (n.Flags And Node.NodeFlagsEnum.Hashed) = Node.NodeFlagsEnum.Hashed Then
                    Call Validate(n, n.Hash)
                End If
            Next i
        End Sub
#End Region

#Region "Function RevalidateExternal(NodeQueue As Queue) As Boolean"
        ''' <summary>
        ''' Attempt to validate the tree with a queue of hashes, and return wether this resulted in a fully valid tree
        ''' </summary>
        ''' <param name="NodeQueue">Queue of hashes to be revalidated</param>
        ''' <returns>Wether the tree wast fully valid</returns>
        ''' <remarks></remarks>
        Private Function RevalidateExternal(ByVal NodeQueue As Queue) As Boolean
            Dim result As Boolean = True
            While NodeQueue.Count > 0
                ' Each node from the deepest level given is checked upward. The result is False if
                ' any one of them meets a mismatch.
                Dim tmpnode As Node = CType(NodeQueue.Dequeue, Node)
                If tmpnode Is Nothing = False Then
                    result = result And ValidateExternal(tmpnode, tmpnode.Hash)
                End If
            End While

            Return result
        End Function
#End Region

#Region "Function Validate(TheNode As Node, TheHash As Byte()) As DataStructures.Sets.SetRange"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Mark a node as hashed and propogate the result through ancestors if necessary
        ''' </summary>
        ''' <param name="TheNode">The node to mark as hashed</param>
        ''' <param name="TheHash">The hash to validate the node with</param>
        ''' <returns>If the node was invalid, the invalid block was </returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function Validate(ByVal TheNode As Node, ByVal TheHash As Byte()) As DataStructures.Sets.SetRange
            ' A node flagged Valid holds a trusted hash. The incoming hash is compared against it
            ' and never stored.
            If (TheNode.Flags And Node.NodeFlagsEnum.Valid) = Node.NodeFlagsEnum.Valid Then
                If Util.Util.ArrayEqual(TheHash, TheNode.Hash) Then
                    ' On a match, every node below becomes Valid and the byte range they cover is
                    ' reported.
                    Dim ThePart As DataStructures.Sets.SetRange = SetValid(TheNode)
                    RaiseEvent ValidatePart(ThePart)
                    Return Nothing
                Else
                    ' On a mismatch, every node below is cleared so its blocks will be hashed
                    ' again. The trusted node keeps its hash and Valid flag, and the range is
                    ' returned to the caller.
                    Dim ThePart As DataStructures.Sets.SetRange = SetInvalid(TheNode)
                    RaiseEvent InvalidatePart(ThePart)
                    Return ThePart
                End If
            Else
                ' The node is not trusted yet, so the computed hash is stored. The climb continues
                ' until a trusted node, a missing sibling hash or the root stops it.
                TheNode.Hash = TheHash
                TheNode.Flags = TheNode.Flags Or Node.NodeFlagsEnum.Hashed
                Dim n As Node = TheNode.Parent
                If n Is Nothing = False Then
                    If (n.Flags And Node.NodeFlagsEnum.Hashed) <> Node.NodeFlagsEnum.Hashed Then
                        ' A parent with only a right child carries that child's hash unchanged.
                        If n.LeftChild Is Nothing Then
                            Return Validate(n, TheNode.Hash)
                        Else
                            Dim ln As Boolean
                            If n.LeftChild Is TheNode Then ln = True
                            If ln = True Then
                                If (n.RightChild.Flags And Node.NodeFlagsEnum.Hashed) = Node.NodeFlagsEnum.Hashed Then
                                    TheHash = HashNodes(n.LeftChild, n.RightChild)
                                    Return Validate(n, TheHash)
                                Else
                                    ' The sibling is not hashed yet. The climb resumes when the
                                    ' sibling's block is hashed.
                                    Return Nothing
                                End If
                            Else
                                If (n.LeftChild.Flags And Node.NodeFlagsEnum.Hashed) = Node.NodeFlagsEnum.Hashed Then
                                    TheHash = HashNodes(n.LeftChild, n.RightChild)
                                    Return Validate(n, TheHash)
                                Else
                                    Return Nothing
                                End If
                            End If
                        End If
                    Else
                        ' The parent is already hashed, so the climb continues with its stored
                        ' hash rather than one recomputed from this child, and can still reach a
                        ' trusted node higher up.
                        Return Validate(n, n.Hash)
                    End If
                End If
            End If
            ' Reached only at an untrusted root, where nothing could be checked.
            Return Nothing
        End Function
#End Region

#Region "Function ValidateExternal(TheNode As Node, TheHash As Byte()) As Boolean"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Mark a node as externally hashed and propogate the result through ancestors if necessary
        ''' </summary>
        ''' <param name="TheNode">The node to mark as hashed</param>
        ''' <param name="TheHash">The hash to validate the node with</param>
        ''' <returns>True if the node was valid</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function ValidateExternal(ByVal TheNode As Node, ByVal TheHash As Byte()) As Boolean
            ' Same climb as in Validate, but it uses ExternalHashed and raises no events.
            If (TheNode.Flags And Node.NodeFlagsEnum.Valid) = Node.NodeFlagsEnum.Valid Then
                If Util.Util.ArrayEqual(TheHash, TheNode.Hash) Then
                    SetValidExternal(TheNode)
                    Return True
                Else
                    SetInvalidExternal(TheNode)
                    Return False
                End If
            Else
                TheNode.Hash = TheHash
                TheNode.Flags = TheNode.Flags Or Node.NodeFlagsEnum.ExternalHashed
                Dim n As Node = TheNode.Parent
                If n Is Nothing = False Then
                    ' The parent already has an external hash, so that stored hash is carried
                    ' upward.
                    If (n.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed Then
                        Return ValidateExternal(n, n.Hash)
                    Else
                        If n.LeftChild Is Nothing Then
                            Return ValidateExternal(n, TheNode.Hash)
                        Else
                            Dim ln As Boolean
                            If n.LeftChild Is TheNode Then ln = True

                            If ln = True Then
                                If (n.RightChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed Then
                                    TheHash = HashNodes(n.LeftChild, n.RightChild)
                                    Return ValidateExternal(n, TheHash)
                                Else
                                    ' A sibling without an external hash yet is not a failure, so
                                    ' True is returned.
                                    Return True
                                End If
                            Else
                                If (n.LeftChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed Then
                                    TheHash = HashNodes(n.LeftChild, n.RightChild)
                                    Return ValidateExternal(n, TheHash)
                                Else
                                    Return True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The root was reached without meeting any trusted hash, so no mismatch was found.
            Return True
        End Function
#End Region

#Region "Function SetValid(TheNode As Node) As DataStructures.Sets.SetRange"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Mark a node as valid internal and external for all it children 
        ''' </summary>
        ''' <param name="TheNode">The node to start marking</param>
        ''' <remarks>
        ''' Marks "TheNode" as "Validated". Also sets nodes below "TheNode" to "Validated" recursively.
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function SetValid(ByVal TheNode As Node) As DataStructures.Sets.SetRange
            ' A Nothing node gives no range. Otherwise this returns the range covered by TheNode
            ' and gives every node below it the Valid flag. TheNode's own flags are left as they
            ' are.
            If TheNode Is Nothing Then Return Nothing
            Dim tmpnode As Node
            Dim tempq As Queue
            Dim ChangedPart As New DataStructures.Sets.SetRange
            tmpnode = TheNode

            ' calculate the left end of the high block
            ' (it is actually the largest power-of-two multiple of the
            ' BLOCKSIZE that fits into the low value)
            While (TheNode.LeftChild IsNot Nothing) Or (TheNode.RightChild IsNot Nothing)
                If TheNode.LeftChild IsNot Nothing Then
                    TheNode = TheNode.LeftChild
                Else
                    TheNode = TheNode.RightChild
                End If
            End While
            ' Low is the first byte of the leftmost leaf. Example: leaf 4 with BlockSize 1024
            ' gives 4096.
            ChangedPart.Low = CLng(TheNode.BlockIndex) * BlockSize

            ' calculate the right end of the high block

            TheNode = tmpnode
            ' Every inner node has a RightChild, so following RightChild always ends at the
            ' rightmost leaf.
            While TheNode.RightChild IsNot Nothing
                TheNode = TheNode.RightChild
            End While
            ' Inclusive end of that leaf's block. Example: leaf 5 with BlockSize 1024 gives 6143.
            ChangedPart.High = (CLng(TheNode.BlockIndex) * BlockSize) + Me.BlockSize - 1

            ' now, pass through all nodes below the startnode to mark them as valid
            tempq = New Queue
            If tmpnode.LeftChild IsNot Nothing Then tempq.Enqueue(tmpnode.LeftChild)
            If tmpnode.RightChild IsNot Nothing Then tempq.Enqueue(tmpnode.RightChild)
            While tempq.Count
                TheNode = CType(tempq.Dequeue, Node)
                If TheNode.LeftChild IsNot Nothing Then
                    tempq.Enqueue(TheNode.LeftChild)
                End If
                If TheNode.RightChild IsNot Nothing Then
                    tempq.Enqueue(TheNode.RightChild)
                End If
                ' Flags are ORed in, so any Hashed or External flag is kept.
                TheNode.Flags = TheNode.Flags Or Node.NodeFlagsEnum.Valid
            End While
            ' The last range is clamped to MyInputLength itself, not MyInputLength - 1, and Hash()
            ' compares High with MyInputLength to detect the end. Example: with 2500 bytes, leaf 2
            ' gives 3071, clamped to 2500.
            If ChangedPart.High > MyInputLength Then
                ChangedPart.High = MyInputLength
            End If
            Return ChangedPart
        End Function
#End Region

#Region "Sub SetValidExternal(TheNode As Node)"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Mark a node as valid external for all its children 
        ''' </summary>
        ''' <param name="TheNode">The node to start marking</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Sub SetValidExternal(ByVal TheNode As Node)
            If TheNode Is Nothing Then Exit Sub
            Dim tmpnode As Node
            Dim tempq As Queue
            Dim flagtest As Boolean

            ' push the node description on the stack. enqueue the child nodes if they are in externalhashed state
            ' so that we can expect all nodes on the queue to be in that state ; that allows to test the state
            ' before changing the state

            tmpnode = TheNode
            tempq = New Queue
            If tmpnode.LeftChild IsNot Nothing Then
                ' Only nodes reached through an unbroken chain of ExternalHashed nodes are marked.
                ' A node without that flag stops the walk below it.
                flagtest = ((tmpnode.LeftChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                If flagtest Then
                    tempq.Enqueue(tmpnode.LeftChild)
                End If
            End If
            If tmpnode.RightChild IsNot Nothing Then
                flagtest = ((tmpnode.RightChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                If flagtest = True Then
                    tempq.Enqueue(tmpnode.RightChild)
                End If
            End If

            ' pop child nodes of the queue in turn, enqueing childnode of it

            While tempq.Count
                TheNode = CType(tempq.Dequeue, Node)
                If TheNode.LeftChild IsNot Nothing Then
                    flagtest = ((TheNode.LeftChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                    If flagtest Then
                        tempq.Enqueue(TheNode.LeftChild)
                    End If
                End If
                If TheNode.RightChild IsNot Nothing Then
                    flagtest = ((TheNode.RightChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                    If flagtest Then
                        tempq.Enqueue(TheNode.RightChild)
                    End If
                End If

                ' the actual validation takes place here.

                TheNode.Flags = Node.NodeFlagsEnum.Valid
            End While
        End Sub
#End Region

#Region "Function SetInvalid(TheNode As Node) As DataStructures.Sets.SetRange"
        ''' <summary>
        ''' Mark a node as invalid
        ''' </summary>
        ''' <param name="TheNode">The node to start marking</param>
        ''' <remarks></remarks>
        Private Function SetInvalid(ByVal TheNode As Node) As DataStructures.Sets.SetRange
            ' Returns the range covered by TheNode, computed as in SetValid. Every node below it
            ' is cleared so its blocks count as unhashed again.
            If TheNode Is Nothing Then Return Nothing
            Dim tmpnode As Node
            Dim tempq As Queue
            Dim ChangedPart As New DataStructures.Sets.SetRange
            tmpnode = TheNode

            ' calculate the left end of the high block
            ' (it is actually the largest power-of-two multiple of the
            ' BLOCKSIZE that fits into the low value)
            While (TheNode.LeftChild IsNot Nothing) Or (TheNode.RightChild IsNot Nothing)
                If TheNode.LeftChild IsNot Nothing Then
                    TheNode = TheNode.LeftChild
                Else
                    TheNode = TheNode.RightChild
                End If
            End While
            ChangedPart.Low = CLng(TheNode.BlockIndex) * BlockSize

            ' calculate the right end of the high block

            TheNode = tmpnode
            While TheNode.RightChild IsNot Nothing
                TheNode = TheNode.RightChild
            End While
            ChangedPart.High = (CLng(TheNode.BlockIndex) * BlockSize) + Me.BlockSize - 1

            ' now, pass through all nodes below the startnode to mark them for revalidation (effectively clearing the hashed status 
            ' and all external hash status as well ; that tells us that we can forget about the external flags reversions in the working
            ' nodes, and the pre-marking pass is no longer needed
            tempq = New Queue
            If tmpnode.LeftChild IsNot Nothing Then tempq.Enqueue(tmpnode.LeftChild)
            If tmpnode.RightChild IsNot Nothing Then tempq.Enqueue(tmpnode.RightChild)
            While tempq.Count
                TheNode = CType(tempq.Dequeue, Node)
                If TheNode.LeftChild IsNot Nothing Then
                    tempq.Enqueue(TheNode.LeftChild)
                End If
                If TheNode.RightChild IsNot Nothing Then
                    tempq.Enqueue(TheNode.RightChild)
                End If
                ' None lets Hash() pick these leaves up again. It also removes Valid from the
                ' nodes below, so they no longer hold trusted hashes.
                TheNode.Flags = Node.NodeFlagsEnum.None
            End While
            If ChangedPart.High > MyInputLength Then
                ChangedPart.High = MyInputLength
            End If
            Return ChangedPart
        End Function
#End Region

#Region "Sub SetInvalidExternal(TheNode As Node)"
        ''' <summary>
        ''' Mark a node as invalid
        ''' </summary>
        ''' <param name="TheNode">The node to start marking</param>
        ''' <remarks></remarks>
        Private Sub SetInvalidExternal(ByVal TheNode As Node)
            ' Like SetValidExternal, this clears only the nodes reached through ExternalHashed
            ' links. TheNode itself is left as it is.
            If TheNode Is Nothing Then Exit Sub
            Dim tmpnode As Node
            Dim tempq As Queue
            Dim flagtest As Boolean

            ' push the node description on the stack. enqueue the child nodes if they are in externalhashed state
            ' so that we can expect all nodes on the queue to be in that state ; that allows to test the state
            ' before changing the state

            tmpnode = TheNode
            tempq = New Queue
            If tmpnode.LeftChild IsNot Nothing Then
                flagtest = ((tmpnode.LeftChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                If flagtest Then
                    tempq.Enqueue(tmpnode.LeftChild)
                End If
            End If
            If tmpnode.RightChild IsNot Nothing Then
                flagtest = ((tmpnode.RightChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                If flagtest Then
                    tempq.Enqueue(tmpnode.RightChild)
                End If
            End If

            ' pop child nodes of the queue in turn, enqueing childnode of it

            While tempq.Count
                TheNode = CType(tempq.Dequeue, Node)
                If TheNode.LeftChild IsNot Nothing Then
                    flagtest = ((TheNode.LeftChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                    If flagtest Then
                        tempq.Enqueue(TheNode.LeftChild)
                    End If
                End If
                If TheNode.RightChild IsNot Nothing Then
                    flagtest = ((TheNode.RightChild.Flags And Node.NodeFlagsEnum.ExternalHashed) = Node.NodeFlagsEnum.ExternalHashed)
                    If flagtest Then
                        tempq.Enqueue(TheNode.RightChild)
                    End If
                End If

                TheNode.Flags = Node.NodeFlagsEnum.None
            End While
        End Sub
#End Region

#Region "Function Hash(StreamPosition As Long, Optional Cached() As Byte = Nothing, Optional CachedPosition As Long = -1, Optional CachedLength As Integer = -1) As HashResultStruct"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Tell this tree a block of data has been provided
        ''' </summary>
        ''' <param name="StreamPosition">Starting position of block</param>
        ''' <param name="Cached">Cached byte array</param>
        ''' <param name="CachedPosition">position of cached array relative to file</param>
        ''' <param name="CachedLength">Length of cached array to process, (-1 for all)</param>
        ''' <returns>Result of hash</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function Hash(ByVal StreamPosition As Long, Optional ByVal Cached() As Byte = Nothing, Optional ByVal CachedPosition As Long = -1, Optional ByVal CachedLength As Integer = -1) As HashResultStruct
            ' Any position inside a block maps to that block's leaf. Example: position 5120 with
            ' BlockSize 1024 is leaf 5.
            Dim n As Node = MyNodesByBlock(CInt(StreamPosition \ BlockSize))

            ' A leaf whose data is already hashed and trusted is not hashed again. A leaf trusted
            ' only through a given hash is, so its data is compared with that hash.
            If (n.Flags And (Node.NodeFlagsEnum.Valid Or Node.NodeFlagsEnum.Hashed)) = (Node.NodeFlagsEnum.Valid Or Node.NodeFlagsEnum.Hashed) Then Return New HashResultStruct(False)
            ChangedSinceRevalidate = True
            Dim TigerHash() As Byte
            'we really need to rethink the caching!
            ' basically, cache could be for offset 1000, and length 900
            'downloading position could be for 4000

            If CachedPosition = -1 Then
                ' No cache was given, so the block is read from the input stream.
                TigerHash = HashBlock(StreamPosition)
            ElseIf CachedPosition <= StreamPosition Then
                ' The cache starts at or before the block. The block is hashed from the cache at
                ' offset StreamPosition - CachedPosition, with CachedLength used as the end offset
                ' in the cache.
                If CachedLength = -1 Then CachedLength = Cached.Length
                TigerHash = Me.HashBlock(Cached, CInt(StreamPosition - CachedPosition), CachedLength)
            Else
                ' The cache starts after the block begins and cannot supply its first bytes, so
                ' the block is read from the stream.
                TigerHash = Me.HashBlock(StreamPosition)
            End If


            ' Nothing means no mismatch. A returned range may span many blocks: the whole subtree
            ' under the trusted node that failed.
            Dim Part As DataStructures.Sets.SetRange = Validate(n, TigerHash)
            If Part Is Nothing Then
                Return New HashResultStruct
            Else
                Dim re As New HashResultStruct
                re.IsInvalid = True
                re.InvalidPart = Part

                Return re
            End If
        End Function
#End Region

#Region "Function Hash() As Boolean"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Makes the tree check itself with the real data given. Scans its leaves not hashed yet,
        ''' then (if existing) adds group hashes, then groups to their parents, until the parent is marked. 
        ''' </summary>
        ''' <returns>Wether we were able to validate the entire tree</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function Hash() As Boolean
            ' Stays True unless a mismatch is found. True does not mean every leaf is Valid,
            ' because hashes with no trusted node above them simply wait.
            Dim ValidTree As Boolean = True
            ChangedSinceRevalidate = True
            Dim n As Node
            Dim TigerHash() As Byte
            Dim block As Integer
            While block <= MyNodesByBlock.Length - 1
                n = MyNodesByBlock(block)
                ' Only leaves whose data is not hashed yet are hashed: those with no flags, and
                ' those that hold only a given hash. Leaves already hashed here are skipped.
                If (n.Flags And Node.NodeFlagsEnum.Hashed) <> Node.NodeFlagsEnum.Hashed Then
                    TigerHash = HashBlock(CLng(block) * BlockSize)
                    Dim Part As DataStructures.Sets.SetRange = Validate(n, TigerHash)
                    If Part IsNot Nothing Then
                        ValidTree = False
                        ' The invalid range reaches the end of the input, so there is no block
                        ' after it.
                        If Part.High = MyInputLength Then
                            Exit While
                        Else
                            ' Skips every block in the invalid range. High + 1 is a multiple of
                            ' BlockSize here, so the division is exact. Example: range 0..4095
                            ' with BlockSize 1024 resumes at block 4.
                            block = CInt((Part.High + 1) / BlockSize)
                        End If
                    Else
                        block += 1
                    End If
                Else
                    block += 1
                End If
            End While
            Return ValidTree
        End Function
#End Region

#Region "Function GetRootHash As Byte()"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Get the root hash of the the tree
        ''' </summary>
        ''' <returns>root hash if there is one</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetRootHash() As Byte()
            If Not MyRootNode Is Nothing Then
                ' Any flag is enough, so the returned hash may have been computed from local data
                ' and not yet confirmed.
                If (MyRootNode.Flags <> Node.NodeFlagsEnum.None) Then
                    Return MyRootNode.Hash
                End If
            End If
            Return Nothing
        End Function
#End Region

#Region "Function GetValidHashes(ByRef Depth As Integer) As IO.MemoryStream"
        ''' <summary>
        ''' Get the valid hashes from the tree for a given depth
        ''' </summary>
        ''' <param name="Depth">The depth (from the root)</param>
        ''' <returns>Array of valid hashes</returns>
        ''' <remarks></remarks>
        Public Function GetValidHashes(ByRef Depth As Integer) As IO.MemoryStream
            ' Initial capacity only. 15000 bytes holds 625 hashes, and the stream grows beyond
            ' that if needed.
            Dim ReturnStream As New IO.MemoryStream(15000)

            Dim queue As Queue
            Dim queuelen As Integer
            Dim tmp As Node
            Dim x As Integer
            If MyRootNode Is Nothing Then Return Nothing
            ' Nothing is handed out until the root is trusted.
            If (MyRootNode.Flags And Node.NodeFlagsEnum.Valid) <> Node.NodeFlagsEnum.Valid Then Return Nothing
            Dim i As Integer
            ' i is the current level, counted from 1 at the root. A Depth below 1 behaves like 1,
            ' because the root is always written.
            i = 1

            ' we need to find the leftmost node at the depth specified. if the entire tree is less deep,
            ' reduce the depth accordingly.

            queue = New Queue
            queue.Enqueue(MyRootNode)
            x = x + 1

            While queue.Count <> 0
                If x = 0 Then
                    x = queuelen
                    queuelen = 0
                    i = i + 1
                    ' Stops at the requested depth. If the tree is shallower, the queue runs out
                    ' first and Depth is lowered to the levels actually written. Example: Depth 3
                    ' on a tree whose top three levels are full writes 1 + 2 + 4 = 7 hashes, or
                    ' 168 bytes.
                    If i > Depth Then
                        i = i - 1
                        Exit While
                    End If
                End If

                tmp = CType(queue.Dequeue, Node)
                x = x - 1
                If tmp.LeftChild IsNot Nothing Then
                    queue.Enqueue(tmp.LeftChild)
                    queuelen = queuelen + 1
                End If
                If tmp.RightChild IsNot Nothing Then
                    queue.Enqueue(tmp.RightChild)
                    queuelen = queuelen + 1
                End If

                ' only valid nodes can be handed out
                If (tmp.Flags And Node.NodeFlagsEnum.Valid) = Node.NodeFlagsEnum.Valid Then
                    ReturnStream.Write(tmp.Hash, 0, tmp.Hash.Length)
                Else
                    ' A single untrusted node in the requested levels means nothing is returned,
                    ' not a partial list.
                    Return Nothing
                End If
            End While
            ' Written back so the caller knows how many levels the stream holds.
            Depth = i
            ' Rewound so the caller reads from the start.
            ReturnStream.Seek(0, IO.SeekOrigin.Begin)
            Return ReturnStream
        End Function
#End Region

#Region "Sub DebugWrite(Text As String)"
        ''' <summary>
        ''' Debug print line information
        ''' </summary>
        ''' <remarks></remarks>
        <Conditional("DebugTigerTree")> _
        Private Sub DebugWrite(ByVal Text As String)
            ' Calls to this method are compiled only when the DebugTigerTree symbol is defined.
            DebugService.Write("TigerTree", Text, False)
        End Sub
#End Region

    End Class
End Namespace
