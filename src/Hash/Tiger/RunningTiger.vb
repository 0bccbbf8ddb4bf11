Namespace Hash.Tiger
	''' <summary>
	''' Running Tiger Tree
	''' within, we maintain the start point of the newly downloaded block, and decide how to pass data to the tree class
	''' </summary>
	''' <remarks></remarks>
	Public Class RunningTiger
		Private MyTree As Tree
		Private Pos0 As Long
		Private Pos1 As Long

		Public Sub New(ByVal TheTree As Tree, ByVal TheStartPos As Long)
			MyTree = TheTree
			' A start inside a block moves Pos0 up to the next block boundary, so the partial
			' first block is never hashed here. Example: BlockSize 1024 and start 1500 give Pos0
			' 2048.
			Dim offset As Integer = CInt(TheStartPos Mod MyTree.BlockSize)
			If offset <> 0 Then
				Pos1 = TheStartPos
				TheStartPos = TheStartPos + (MyTree.BlockSize - offset)
				Pos0 = TheStartPos
			Else
				Pos1 = TheStartPos
				Pos0 = TheStartPos
			End If
		End Sub

		''' <summary>
		''' hashes up to HowMany bytes after any previous calls ; also passes copies to any auxiliary trees
		''' </summary>
		''' <param name="HowMany"></param>
		''' <remarks></remarks>
		Public Function HashBytes(ByVal HowMany As Integer, ByVal PaddedCached() As Byte, ByVal CachedPosition As Long, ByVal CachedLength As Integer) As Tree.HashResultStruct
			Pos1 += HowMany
			Dim TigerResult As Tree.HashResultStruct
			TigerResult = New Tree.HashResultStruct
			' Only whole blocks are hashed. A final block shorter than BlockSize never passes this
			' test.
			While Pos0 + MyTree.BlockSize <= Pos1
				TigerResult.Add(MyTree.Hash(Pos0, PaddedCached, CachedPosition, CachedLength))

				Pos0 += MyTree.BlockSize
			End While
			Return TigerResult
		End Function

	End Class
End Namespace
