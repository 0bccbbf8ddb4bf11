''' <summary>
''' Represents a node as a value plus a ClassNodeList of links to other nodes, one slot per level;
''' Height and the indexer pass straight through to that list. ClassNodeList fills every level with
''' Nothing up front and grows or shrinks one level at a time, keeping Capacity equal to the number
''' of slots so Capacity serves as the height.
''' </summary>
Public Class ClassSkipListNode

    Private nodes As ClassNodeList

    Private myValue As IComparable

    Public Sub New(ByVal value As IComparable, ByVal height As Integer)
        myValue = value
        nodes = New ClassNodeList(height)
    End Sub
    Public ReadOnly Property Height() As Integer
        Get
            Return nodes.Capacity
        End Get
    End Property
    Public ReadOnly Property Value() As IComparable
        Get
            Return myValue
        End Get
    End Property
    Default Public Property Item(ByVal index As Integer) As ClassSkipListNode
        Get
            Return nodes.Item(index)
        End Get
        Set(ByVal Value As ClassSkipListNode)
            nodes.Item(index) = Value
        End Set
    End Property
    Public Sub IncrementHeight()
        nodes.IncrementHeight()
    End Sub
    Public Sub DecrementHeight()
        nodes.DecrementHeight()
    End Sub
End Class

Public Class ClassNodeList : Inherits CollectionBase
    Public Sub New(ByVal height As Integer)
        ' Pre-filling the slots lets every index below height be read and set before any link
        ' exists.
        InnerList.Capacity = height
        Dim i As Integer
        For i = 0 To height - 1
            InnerList.Add(Nothing)
        Next
    End Sub
    Public Sub Add(ByVal n As ClassSkipListNode)
        InnerList.Add(n)
    End Sub
    Default Public Property Item(ByVal index As Integer) As ClassSkipListNode
        Get
            Return InnerList.Item(index)
        End Get
        Set(ByVal Value As ClassSkipListNode)
            InnerList.Item(index) = Value
        End Set
    End Property
    Public Sub IncrementHeight()
        InnerList.Capacity += 1
        InnerList.Add(Nothing)
    End Sub
    Public Sub DecrementHeight()
        InnerList.RemoveAt(InnerList.Count - 1)
        ' Removing the slot first matters, because ArrayList rejects a capacity below its Count.
        InnerList.Capacity -= 1
    End Sub
    Public ReadOnly Property Capacity() As Integer
        Get
            Return InnerList.Capacity
        End Get
    End Property
End Class
