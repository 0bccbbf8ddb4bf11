Namespace Controls.AdvListView
    ''' <summary>
    '''     This class defines where a <see cref="Cell">Cell</se> is placed and 
    '''     how it is scaled (by defining its <see cref="Me.Placement">Placement
    '''     </see>). The reason that CellDefinition is dissociated from Cell is
    '''     so that there aren't five bazillion copies around. This is important
    '''     because manipulating this information would otherwise be a huge pain
    '''     in the butt. The only way that Cell information can change as part
    '''     of the current design-paradigm is if an array is manipulated (its
    '''     order rearranged or things inserted, or removed) or if the array is
    '''     dynamically resized.
    ''' </summary>
    ''' <remarks>
    '''     Exposed as CellDefinition.
    '''     <para/>
    '''     All aspects of entries that appear visible (like a 
    '''     <see cref="CellDefinition">CellDefinition</see>) use a floating point
    '''     based co-ordinate system that is <b>not</b> absolute. In practicallity
    '''     this means that all values are percentages of the "window" they are
    '''     in. For quick access to the most essential value in setting one of
    '''     these values, 0.5F represents 50% and 1.0F represents 100%.
    '''     <para/>
    '''     All problems of scale are problems of percentages. On Windows for
    '''     instance, the true way to scale something to 175% of its normal size 
    '''     isn't to scale by a factor of 1.75. On PPC2K it works that way, but
    '''     on Windows you first specify a ratio that says which number should be
    '''     displayed and which real number. 17 on screen = 10 real pixels for
    '''     instance. Isn't easier to simply scale something to 1.75 (or 175%)?
    '''     The answer is "yes" of course, so I'm not sure why M$ didn't think
    '''     about it this way sooner. Anyway, I think that the easiest way to
    '''     work with such layouts is to not work in absolute terms whatsoever 
    '''     unless you have to.
    '''     <para/>
    '''     As a final note, floating point values are used because all 
    '''     calculations performed on platform specific pixels. This is a matter
    '''     of keeping the conceptual scale separate from the pixel oriented
    '''     scale which renders the final output.
    ''' </remarks>
    Public Class CellDefinition
        ''' <summary>
        '''     The final rectangle for where the current cell is placed. This and a set of
        '''     dimensions can be multiplied together to give you an absolute placement on
        '''     screen.
        ''' </summary>
        ''' <remarks>
        '''     All values should be floating point values. It is the responsibility of the
        '''     system to get this information to work with a given screen. The reason that
        '''     we do <b>not</b> define the origin relative to the upper left corner of the
        '''     control is that the AdvListView uses negative offsets to achieve the best
        '''     scrolling in terms of performance (double buffering when necessary and
        '''     saving all coppy opperations). This is important and it meant that X doesn't
        '''     actually coppy anything useful until it is changed (scrolled) which
        '''     is the only time negative offsets (origin to the right of the top right 
        '''     corner of the entry!). The height value is maintained in this way to save
        '''     some painting time (a *lot* of time).
        ''' </remarks>
        Public Placement As Rectangle

        ''' <summary>
        '''     Constructor mainly for in designer.
        ''' </summary>
        ''' <param name="ThePlacement">
        '''     Unit independant rectangle defining a rectangle.
        ''' </param>
        Public Sub New(ByVal ThePlacement As Rectangle)
            ' Rectangle is a structure, so Placement holds its own copy and later changes to the
            ' caller's rectangle do not reach it. Because Placement is a field, its members can be
            ' set in place.
            Placement = ThePlacement
        End Sub

        ''' <summary>
        '''     Explicit constructor.
        ''' </summary>
        ''' <param name="X">Initial X Placement (as a percentage)</param>
        ''' <param name="Y">Initial Y Placement (as a percentage)</param>
        ''' <param name="Width">Initial width definition (as a percentage)</param>
        ''' <param name="Height">Initial Height definition (as a percentage)</param>
        Public Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
            ' The last two arguments are width and height, not right and bottom. They are stored
            ' unscaled and unchecked, so negative offsets are kept.
            Me.Placement = New Rectangle(X, Y, Width, Height)
        End Sub
    End Class
End Namespace
