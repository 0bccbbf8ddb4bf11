Namespace Controls.AdvListView
    ''' <summary>
    '''     Defines an entry. This is possibly the most important concept for
    '''     understanding the advanced list view.
    '''     <para/>
    '''     Entries are a definition of what cells will be in a container for 
    '''     EACH ROW. We call the rows entries.
    '''     <para/>
    '''     At any rate, you can add as many CellDefinitions as you want but 
    '''     there really isn't much of a performance advantage to doing so.
    '''     Really, the only reason you'd need to add multiple CellDefinitions
    '''     is to see the object in the designer. There isn't any reason you'd
    '''     really want to add them at run-time.
    ''' </summary>
    ''' <remarks>
    '''     Exposed as EntryDefinition.
    ''' </remarks>
    Public Class EntryDefinition
        ''' <summary>
        ''' This is the capacity Clear allocates. The array grows past it by doubling.
        ''' </summary>
        Private Const InitialSize As Integer = 8

        ''' <summary>
        '''     This property determines the Height of the entry, which is
        '''     typically a function of the cells inside the entry. All cells
        '''     in an entry that have the same height. This is because each 
        '''     entry is required to have the same height so scrolling doesn't
        '''     look retarded.
        ''' </summary>
        Public EntryHeight As Integer

        ''' <summary>
        '''     An array of <see cref="CellDefinition">CellDefinitions</see>
        '''     that define the rectangle and scaling used when drawing a given
        '''     <see cref="Cell">Cell</se>.
        ''' </summary>
        Public CellDefinitions() As CellDefinition

        ''' <summary>
        '''     The number of <see cref="CellDefinition">CellDefinitions</see>
        '''     that are currently defined for this control. Don't use this to 
        '''     manually iterate through the array, though. The array will likely
        '''     have a higher upper bound...
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                ' Slots from Count up to the upper bound of the array hold Nothing.
                Return CountProp
            End Get
        End Property
        Private CountProp As Integer

        ''' <summary>
        '''     Sole constructor.
        ''' </summary>
        Public Sub New()
            ' Clear allocates the array, and AddCell would fail on a Nothing array without it.
            Clear()
        End Sub

        ''' <summary>
        '''     Maintains this classes invariant. Ensures that the entry height
        '''     is set and then calls the sole constructor.
        ''' </summary>
        ''' <param name="TheEntryHeight">
        '''     Entry height to be set before this object is returned.
        ''' </param>
        Public Sub New(ByVal TheEntryHeight As Integer)
            ' This runs first so the array exists before the height is set.
            Me.New()
            EntryHeight = TheEntryHeight
        End Sub

        ''' <summary>
        '''     Adds a new <see cref="CellDefinition">CellDefinition</see> to
        '''     the end of the list. Resizes if necessary.
        '''     <para/>
        '''     There isn't any reason to call this function at run-time unless
        '''     you like horrible performance.
        ''' </summary>
        ''' <param name="TheCellDef">
        '''     The new <see cref="CellDefinition">CellDefinition</see> to be
        '''     added to the list.
        ''' </param>
        Public Sub AddCell(ByVal TheCellDef As CellDefinition)
            ' The array doubles when full, for example 8 to 16 to 32. A zero-length array, which
            ' Consolidate leaves on an empty entry, restarts at one slot.
            If Count = CellDefinitions.Length Then
                If CellDefinitions.Length = 0 Then
                    ReDim CellDefinitions(0)
                Else
                    ReDim Preserve CellDefinitions(CellDefinitions.Length * 2 - 1)
                End If
            End If

            CellDefinitions(Count) = TheCellDef
            CountProp += 1
        End Sub

        ''' <summary>
        '''     Clears the entry. Resets the count and resizes the array to the 
        '''     InitialSize.
        ''' </summary>
        Public Sub Clear()
            CountProp = 0
            ' A new array is made, so anything still holding the old array keeps its contents.
            ReDim CellDefinitions(InitialSize - 1)
        End Sub

        ''' <summary>
        '''     Consolidates the array by resizing it to the same size as the
        '''     count of cells.
        ''' </summary>
        Public Sub Consolidate()
            ' Afterwards Length equals Count, so the next AddCell doubles the array. With Count at
            ' 0 this leaves an empty array.
            ReDim Preserve CellDefinitions(Count - 1)
        End Sub
    End Class
End Namespace
