Namespace Hash.Tiger
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' A node contains a hash, parent pointer and child pointers
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Class Node
		Public Hash() As Byte
		Public Parent As Node
		Public LeftChild As Node
		''' <summary>
		''' A node with a RightChild but no LeftChild carries its child's hash unchanged.
		''' </summary>
		Public RightChild As Node
		Public BuildLevel As Integer
		''' <summary>
		''' Stays -1 for inner nodes. The Tree constructor numbers only leaves, starting from 0.
		''' </summary>
		Public BlockIndex As Integer = -1
		Public Flags As NodeFlagsEnum

		<Flags()> _
		Public Enum NodeFlagsEnum As Byte
			None = 0		' nothing
			Hashed = 1	' hashed internally
			External = 2		' hash given by other source
			ExternalHashed = 4	' the hash is given externally
			Valid = 8		' hash is confirmed in our tree
		End Enum

	End Class
End Namespace
