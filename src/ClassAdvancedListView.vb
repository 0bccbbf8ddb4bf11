' Implements an owner-drawn list control. Each row is a VB Collection: element 1 is a
' ClassListInfo holding the row key and line height, and elements 2 onward are ClassItemEntree
' values (text, image or line feed) in drawing order. Callers create a row with AddItem, fill the
' returned collection with AddItemEntree or AllItemEntreeLF, then call AddItemEnd to re-sort and
' repaint. OnPaint lays entries out left to right, wrapping or trimming them, and composites two
' offscreen bitmaps. It also records each painted row's vertical extent in pItemYoffset, which
' OnMouseDown searches to turn a click into a selection change. Sorting compares the entry at a
' chosen position using ClassItemEntreeComparator. The field is picked from the header's context
' menu, which AddHeaderDefinition fills. The scroll bar value becomes pScrollIndex, the first row
' painted.
Imports System.Drawing.Imaging
Public Class ClassAdvancedListView
    Inherits Control
    Private WithEvents MyScrollBar As VScrollBar
    Public Event ItemClicked(ByVal Key As Object)
    ''' <summary>
    ''' Index 0 is treated as the "Unsorted" entry. ResetHeaderDefinition keeps it and removes the
    ''' rest, and AddHeaderDefinition appends one item per non-empty field name.
    ''' </summary>
    Private WithEvents SortMenu As ContextMenu
    Public MyName As String

    ''' <summary>
    ''' Every element is a row Collection: ClassListInfo at position 1, then ClassItemEntree objects
    ''' from position 2 in the order they are drawn.
    ''' </summary>
    Private pListItems As ArrayList
    ''' <summary>
    ''' Holds the same row Collection objects as pListItems, so Contains and Remove match by
    ''' identity and a selection survives re-sorting.
    ''' </summary>
    Private pSelectedItems As ArrayList
    ''' <summary>
    ''' Rebuilt on every paint with one YOffsetStruct per painted row, top to bottom, starting at
    ''' pScrollIndex. Hit testing therefore reflects the most recent paint.
    ''' </summary>
    Private pItemYoffset As ArrayList
    ''' <summary>
    ''' Header position c maps to sort field c+1, and the comparator reads collection position c+2,
    ''' which is the (c+1)th entry of each row. Line-feed entries count as positions.
    ''' </summary>
    Private pHeaderDefinition As ArrayList

    Private pSelectStyle As SelectStyleEnum
    Private pAutoLineFeed As Boolean
    ''' <summary>
    ''' Index into pListItems of the first row painted below the header.
    ''' </summary>
    Private pScrollIndex As Integer
    Private pItemMarginX As Integer
    Private pItemMarginY As Integer

    Private pShowScrollBar As Boolean
    Private pListSeparator As Boolean
    Private pShowHeader As Boolean
    Private pHeaderYSize As Integer
    ''' <summary>
    ''' 0 means unsorted. Otherwise it is a 1-based field number whose header text is
    ''' pHeaderDefinition(pSortField - 1).
    ''' </summary>
    Private pSortField As Integer

    ''' <summary>
    ''' Only updated in OnPaint when the painted rows run past the bottom edge. It stays 0 until
    ''' that first happens and otherwise keeps its previous value.
    ''' </summary>
    Private pItemsPerScreen As Integer

    ''' <summary>
    ''' Compared on each paint to detect a size change, which forces cached trimmed texts to be
    ''' recomputed.
    ''' </summary>
    Private OldControlSize As System.Drawing.Size

    ''' <summary>
    ''' OffscreenBMP receives row content and the border. OffscreenBMP2 receives the header,
    ''' separators and selection highlight, and the content is composited over it.
    ''' </summary>
    Private OffscreenBMP As Bitmap
    Private OffscreenBMP2 As Bitmap

    ''' <summary>
    ''' Unchecks every item, then either switches to unsorted or checks the clicked field and sorts
    ''' by it. The menu text is mapped back to a field number by name.
    ''' </summary>
    Private Sub SortMenu_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim SortMenuItem As MenuItem = CType(sender, MenuItem)
        For Each x As MenuItem In SortMenu.MenuItems
            x.Checked = False
        Next

        ' Unsorted only changes the header label and stops later re-sorts, because SortByField
        ' ignores field 0. Rows keep whatever order the last sort left.
        If SortMenuItem.Text = "Unsorted" Then
            pSortField = 0
            SortMenu.MenuItems(0).Checked = True
            Invalidate()
            Exit Sub
        End If


        Dim j As Integer

        ' Scanning starts at 1 because index 0 is the Unsorted item.
        For j = 1 To SortMenu.MenuItems.Count
            If SortMenu.MenuItems(j).Text = SortMenuItem.Text Then
                Exit For
            End If
        Next
        SortMenu.MenuItems(j).Checked = True

        ' The first header with the same text wins, so with duplicate field names the earlier
        ' column is always used. The +1 keeps field 0 reserved for unsorted.
        For c As Integer = 0 To pHeaderDefinition.Count - 1
            If CStr(pHeaderDefinition(c)) = SortMenuItem.Text Then
                SortByField(c + 1)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces both lists with new empty ones. The scroll index is not reset here; OnPaint's clamp
    ''' pulls it back when pItemsPerScreen is non-zero.
    ''' </summary>
    Public Sub [Clear]()
        pListItems = New ArrayList
        pSelectedItems = New ArrayList
        Invalidate()
    End Sub

    ''' <summary>
    ''' Matches the key by reference (Is), so a distinct but equal string or a separately boxed
    ''' value does not match. Only the first matching row is removed, and it is also dropped from
    ''' the selection. The list is then re-sorted.
    ''' </summary>
    Public Sub RemoveItem(ByVal ItemKey As Object)
        For i As Integer = 0 To pListItems.Count - 1
            Dim itemCollection As Collection = CType(pListItems(i), Collection)
            Dim listInfo As ClassListInfo = itemCollection(1)
            If listInfo.EntreeKey Is ItemKey Then
                If pSelectedItems.Contains(pListItems(i)) Then
                    pSelectedItems.Remove(pListItems(i))
                End If
                pListItems.RemoveAt(i)
                Exit For
            End If
        Next

        SortByField(pSortField)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Appends the row without sorting or repainting. The caller adds entries to the returned
    ''' collection and then calls AddItemEnd. LineHeight acts as a minimum, because OnPaint raises
    ''' it to the tallest image or measured text in the row.
    ''' </summary>
    Public Function AddItem(ByVal ItemKey As Object, ByVal LineHeight As Integer) As Collection
        Dim Item As New Collection
        Dim ListInfo As New ClassListInfo
        ListInfo.EntreeKey = ItemKey
        ListInfo.LineHeight = LineHeight
        Item.Add(ListInfo)
        pListItems.Add(Item)
        Return Item
    End Function

    ''' <summary>
    ''' A line-feed entry moves the pen back to the left margin and down by the row's line height.
    ''' Unlike the other entry adders, it also invalidates.
    ''' </summary>
    Public Sub AllItemEntreeLF(ByVal EntreeCollection As Collection)
        Dim ItemEntree As New ClassItemEntree
        ItemEntree.EntreeType = ItemEntreeEnum.LineFeed
        EntreeCollection.Add(ItemEntree)
        Invalidate()
    End Sub
    ''' <summary>
    ''' EntreeMargin is spacing added after the entry. Justify shifts the entry inside that margin
    ''' by 0, half or all of it, and CellJustify Right pins the entry to the right edge of the text
    ''' area. A non-empty SortString replaces the text in comparisons, and EntreeTextType picks the
    ''' comparison rule.
    ''' </summary>
    Public Sub AddItemEntree(ByVal EntreeCollection As Collection, ByVal EntreeText As String, ByVal EntreeTextType As ItemTextTypeEnum, ByVal EntreeMargin As Integer, ByVal EntreeJustify As HorizontalAlignment, Optional ByVal CellJustify As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal SortString As String = "")
        Dim ItemEntree As New ClassItemEntree
        With ItemEntree
            .EntreeType = ItemEntreeEnum.Text
            .EText = EntreeText
            .ETextType = EntreeTextType
            .Margin = EntreeMargin
            .Justify = EntreeJustify
            .CellJustify = CellJustify
            .SortKey = SortString
        End With
        EntreeCollection.Add(ItemEntree)
    End Sub

    ''' <summary>
    ''' The selected image is drawn instead of the normal one while the row is selected, as long as
    ''' it is not Nothing.
    ''' </summary>
    Public Sub AddItemEntree(ByVal EntreeCollection As Collection, ByVal EntreeImage As Image, ByVal EntreeSelectedImage As Image, ByVal EntreeMargin As Integer, ByVal EntreeJustify As HorizontalAlignment, Optional ByVal CellJustify As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal SortString As String = "")
        Dim ItemEntree As New ClassItemEntree
        With ItemEntree
            .EntreeType = ItemEntreeEnum.Image
            .EImage = EntreeImage
            .EImageSelected = EntreeSelectedImage
            .Margin = EntreeMargin
            .Justify = EntreeJustify
            .CellJustify = CellJustify
            .SortKey = SortString
        End With
        EntreeCollection.Add(ItemEntree)
    End Sub

    ''' <summary>
    ''' Call after a batch of AddItem/AddItemEntree calls. It re-sorts by the current field (nothing
    ''' happens when unsorted) and repaints.
    ''' </summary>
    Public Sub AddItemEnd()

        SortByField(pSortField)
        Invalidate()

    End Sub

    ''' <summary>
    ''' Linear search by reference identity of the key. Returns Nothing when no row has that key.
    ''' </summary>
    Public Function GetItem(ByVal ItemKey As Object) As Collection

        For i As Integer = 0 To pListItems.Count - 1
            Dim itemCollection As Collection = CType(pListItems(i), Collection)
            Dim listInfo As ClassListInfo = CType(itemCollection(1), ClassListInfo)
            If listInfo.EntreeKey Is ItemKey Then
                Return pListItems(i)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Index is the 1-based Collection position. Position 1 holds the ClassListInfo, so that cast
    ''' fails; entries start at 2.
    ''' </summary>
    Public Function GetEntree(ByVal Item As Collection, ByVal Index As Integer) As ClassItemEntree
        Return CType(Item(Index), ClassItemEntree)
    End Function


    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Var til for å slippe FULL refresh av bakgrunn ved paint.... lar Onpaint ta seg av dette...
    End Sub

    ''' <summary>
    ''' CurrentX serves as a pen holding both X and Y. For each row from pScrollIndex, it starts at
    ''' the margins and every entry is drawn at the pen if it fits, or trimmed, or wrapped to a new
    ''' line. Each row's extent is recorded for hit testing. The loop stops once a row ends below
    ''' the client area.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim SystemYOffset As Int32
        Dim ResizeOccured As Boolean = False

        ' ResizeOccured makes every overflowing text re-run TrimText instead of reusing its cached
        ' ETrimmedText.
        If Not (Me.Size.Equals(OldControlSize)) Then
            ResizeOccured = True
        End If
        OldControlSize = Me.Size

        ' Both bitmaps are reallocated only when the client size changes and are otherwise reused
        ' across paints.
        If OffscreenBMP Is Nothing OrElse OffscreenBMP.Width <> Me.ClientSize.Width OrElse OffscreenBMP.Height <> Me.ClientSize.Height Then
            If OffscreenBMP IsNot Nothing Then OffscreenBMP.Dispose()
            If OffscreenBMP2 IsNot Nothing Then OffscreenBMP2.Dispose()
            OffscreenBMP = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            OffscreenBMP2 = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
        End If

        Dim g1 As Graphics = Graphics.FromImage(OffscreenBMP)
        Dim g2 As Graphics = Graphics.FromImage(OffscreenBMP2)

        'refresh bakgrunn
        g1.Clear(Me.BackColor)
        ' Both layers start as BackColor. In OffscreenBMP this colour later becomes transparent,
        ' so any area left unpainted there shows the layer underneath.
        g2.Clear(Me.BackColor)

        ' The header band is drawn on the background layer. SystemYOffset pushes the rows and the
        ' scroll bar below it and stays 0 when the header is hidden.
        If pShowHeader Then
            g2.FillRectangle(New SolidBrush(Color.FromArgb(236, 233, 216)), _Module.Scale.X(1), _Module.Scale.Y(1), Me.ClientSize.Width - _Module.Scale.X(2), _Module.Scale.Y(15))
            g2.DrawLine(New Pen(Color.FromArgb(220, 216, 200)), _Module.Scale.X(1), _Module.Scale.Y(16), Me.ClientSize.Width - 1, _Module.Scale.Y(16))
            g2.DrawLine(New Pen(Color.FromArgb(197, 194, 178)), _Module.Scale.X(1), _Module.Scale.Y(17), Me.ClientSize.Width - 1, _Module.Scale.Y(17))
            If pSortField = 0 Then
                g2.DrawString("Unsorted", New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular), New SolidBrush(Color.Black), 4, 2)
            Else
                g2.DrawString("Sorted by: " & CStr(pHeaderDefinition(pSortField - 1)), New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular), New SolidBrush(Color.Black), 4, 2)
            End If
            SystemYOffset = _Module.Scale.Y(18)
        End If

        ' The scroll bar is kept below the header and stretched to the bottom of the client area.
        If Me.MyScrollBar.Top <> SystemYOffset Then Me.MyScrollBar.Top = SystemYOffset
        If Me.MyScrollBar.Height <> Me.ClientSize.Height - Me.MyScrollBar.Top Then Me.MyScrollBar.Height = Me.ClientSize.Height - Me.MyScrollBar.Top

        ' When scrolled and fewer rows remain than fit on a screen, the index is pulled back so
        ' the last screen is full. Example: 30 rows, 10 per screen, index 25 gives 30-25=5<10, so
        ' the index becomes 20. Setting the bar's value raises ValueChanged, which repaints again.
        If (pItemsPerScreen <> 0 AndAlso pListItems.Count - pScrollIndex < pItemsPerScreen) And pScrollIndex <> 0 Then
            pScrollIndex = Math.Max(0, pListItems.Count - pItemsPerScreen)
            Me.MyScrollBar.Value = pScrollIndex
        End If

        If pListItems.Count <> 0 Then
            Dim ItemEntree As ClassItemEntree
            Dim ListInfo As ClassListInfo
            Dim YOffsetStruct As New YOffsetStruct
            Dim Selected As Boolean
            Dim SelectedRectUpperleft, SelectedRectLowerRight As New Point

            pItemYoffset = New ArrayList

            ' True for the first entry on each line. Such an image is drawn even if it does not
            ' fit, and such a text is trimmed instead of wrapped.
            Dim FirstItemEntree As Boolean = True
            ' The pen starts 2 scaled units below the header.
            Dim CurrentX As New Point(0, _Module.Scale.Y(2) + SystemYOffset)

            SelectedRectUpperleft.X = 0
            SelectedRectUpperleft.Y = 0

            SelectedRectLowerRight.X = 0
            SelectedRectLowerRight.Y = 0
            Dim ScrollBarWidth As Integer = 0
            If pShowScrollBar = True Then ScrollBarWidth = Me.MyScrollBar.Width

            For itemIterator As Integer = pScrollIndex To pListItems.Count - 1

                CurrentX.Y += pItemMarginY
                CurrentX.X = pItemMarginX

                ListInfo = CType(CType(pListItems(itemIterator), Collection)(1), ClassListInfo)

                ' The selection box begins 2 px above and left of the row's first pen position.
                SelectedRectUpperleft.X = CurrentX.X - 2
                SelectedRectUpperleft.Y = CurrentX.Y - 2

                Selected = pSelectedItems.Contains(CType(pListItems(itemIterator), Collection))
                With CType(pListItems(itemIterator), Collection)
                    For z As Integer = 2 To .Count
                        ItemEntree = CType(.Item(z), ClassItemEntree)
                        Select Case ItemEntree.EntreeType
                            Case ItemEntreeEnum.Image
                                Dim TheImage As Image
                                If Selected And Not ItemEntree.EImageSelected Is Nothing Then
                                    TheImage = ItemEntree.EImageSelected
                                Else
                                    TheImage = ItemEntree.EImage
                                End If

                                ' Enlarges the row's stored line height to the image height. That
                                ' change persists, and another paint is requested because entries
                                ' already drawn in this row used the old height.
                                If TheImage.Height > ListInfo.LineHeight Then
                                    ListInfo.LineHeight = TheImage.Height
                                    Invalidate()
                                End If

                                Dim TextPoint As New System.Drawing.Point(0, 0)
                                ' Centres the image vertically, one pixel high. Example:
                                ' LineHeight 20 and image height 16 give 10-8-1 = 1.
                                TextPoint.Y = ListInfo.LineHeight / 2 - TheImage.Height / 2 - 1

                                Select Case ItemEntree.Justify
                                    Case HorizontalAlignment.Left
                                        TextPoint.X = 0
                                    Case HorizontalAlignment.Center
                                        ' Example: a margin of 10 shifts a centred entry by 5.
                                        TextPoint.X = ItemEntree.Margin \ 2
                                    Case HorizontalAlignment.Right
                                        TextPoint.X = ItemEntree.Margin
                                End Select

                                ' A right-justified image is placed against the right edge of the
                                ' text area, not at the pen. If it does not fit, is not first on
                                ' its line and AutoLinefeed is off, it is not drawn.
                                Select Case ItemEntree.CellJustify
                                    Case HorizontalAlignment.Right
                                        If ((CurrentX.X + TheImage.Width + ItemEntree.Margin) <= Me.ClientSize.Width - pItemMarginX - ScrollBarWidth) Or FirstItemEntree Then
                                            g1.DrawImage(TheImage, Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - (ItemEntree.Margin + TheImage.Width) + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                        Else 'wrap if area
                                            If pAutoLineFeed Then
                                                CurrentX.Y += ListInfo.LineHeight
                                                CurrentX.X = pItemMarginX
                                                g1.DrawImage(TheImage, Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - (ItemEntree.Margin + TheImage.Width) + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            End If
                                        End If
                                        ' After a right-justified entry the next entry starts on a
                                        ' new line. The last entry does not advance, because the
                                        ' row's own line height is added after this loop. Continue
                                        ' For skips the X advance below.
                                        If z = .Count Then
                                            Continue For
                                        Else
                                            CurrentX.Y += ListInfo.LineHeight
                                            CurrentX.X = pItemMarginX
                                            FirstItemEntree = True
                                            Continue For
                                        End If

                                    Case Else
                                        ' Left or centre cells draw at the pen when they fit or
                                        ' are first on the line. Otherwise they always move to a
                                        ' new line, regardless of AutoLinefeed, and the pen then
                                        ' advances by width plus margin.
                                        If ((CurrentX.X + TheImage.Width + ItemEntree.Margin) <= Me.ClientSize.Width - pItemMarginX - ScrollBarWidth) Or FirstItemEntree Then
                                            g1.DrawImage(TheImage, CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            FirstItemEntree = False
                                        Else 'wrap if area
                                            CurrentX.Y += ListInfo.LineHeight
                                            CurrentX.X = pItemMarginX
                                            g1.DrawImage(TheImage, CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                        End If
                                        CurrentX.X += TheImage.Width + ItemEntree.Margin
                                End Select

                            Case ItemEntreeEnum.Text
                                Dim TextPoint As New System.Drawing.Point(0, 0)
                                ' Measured with the screen Graphics of the paint event, which
                                ' TrimText also uses, so width checks and trimming agree.
                                Dim TextDimension As SizeF = e.Graphics.MeasureString(ItemEntree.EText, Me.Font)

                                If TextDimension.Height > ListInfo.LineHeight Then
                                    ListInfo.LineHeight = TextDimension.Height
                                    Invalidate()
                                End If

                                ' Centres text in the line minus 2 px. Example: LineHeight 20 and
                                ' text height 14 give (20-2-14)/2 = 2.
                                TextPoint.Y = (ListInfo.LineHeight - 2 - TextDimension.Height) / 2
                                Select Case ItemEntree.Justify
                                    Case HorizontalAlignment.Left
                                        TextPoint.X = 0
                                    Case HorizontalAlignment.Center
                                        TextPoint.X = ItemEntree.Margin \ 2
                                    Case HorizontalAlignment.Right
                                        TextPoint.X = ItemEntree.Margin
                                End Select

                                Select Case ItemEntree.CellJustify
                                    Case HorizontalAlignment.Right
                                        ' It fits before the right edge, so it is drawn
                                        ' right-aligned against that edge.
                                        If (CurrentX.X + TextDimension.Width + ItemEntree.Margin) <= Me.ClientSize.Width - pItemMarginX - ScrollBarWidth Then
                                            g1.DrawString(ItemEntree.EText, Me.Font, New SolidBrush(Me.ForeColor), Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - (ItemEntree.Margin + TextDimension.Width) + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                        ElseIf pAutoLineFeed = False Or FirstItemEntree = True Then
                                            If ResizeOccured Or ItemEntree.ETrimmedText = "" Then
                                                ItemEntree.ETrimmedText = TrimText(Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - ItemEntree.Margin - CurrentX.X, ItemEntree.EText, e.Graphics)
                                            End If
                                            g1.DrawString(ItemEntree.ETrimmedText, Me.Font, New SolidBrush(Me.ForeColor), CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            FirstItemEntree = False
                                        Else 'wrap 
                                            If TextDimension.Width + ItemEntree.Margin <= Me.ClientSize.Width - pItemMarginX - ScrollBarWidth Then
                                                CurrentX.Y += ListInfo.LineHeight
                                                CurrentX.X = pItemMarginX
                                                g1.DrawString(ItemEntree.EText, Me.Font, New SolidBrush(Me.ForeColor), Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - (ItemEntree.Margin + TextDimension.Width) + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            ElseIf TextDimension.Width + ItemEntree.Margin > Me.ClientSize.Width - pItemMarginX - ScrollBarWidth Then
                                                If ResizeOccured Or ItemEntree.ETrimmedText = "" Then
                                                    ItemEntree.ETrimmedText = TrimText(Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - ItemEntree.Margin, ItemEntree.EText, e.Graphics)
                                                End If
                                                CurrentX.Y += ListInfo.LineHeight
                                                CurrentX.X = pItemMarginX
                                                g1.DrawString(ItemEntree.ETrimmedText, Me.Font, New SolidBrush(Me.ForeColor), CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            End If
                                        End If
                                        If z = .Count Then
                                            Continue For
                                        Else
                                            CurrentX.Y += ListInfo.LineHeight
                                            CurrentX.X = pItemMarginX
                                            FirstItemEntree = True
                                            Continue For
                                        End If
                                    Case Else
                                        ' Same three cases as the right-justified branch, except
                                        ' that a fitting text is drawn at the pen and a wrapped
                                        ' full-width text starts at the left margin.
                                        If (CurrentX.X + TextDimension.Width + ItemEntree.Margin) <= Me.ClientSize.Width - pItemMarginX - ScrollBarWidth Then
                                            g1.DrawString(ItemEntree.EText, Me.Font, New SolidBrush(Me.ForeColor), CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            FirstItemEntree = False
                                        ElseIf pAutoLineFeed = False Or FirstItemEntree = True Then
                                            If ResizeOccured Or ItemEntree.ETrimmedText = "" Then
                                                ItemEntree.ETrimmedText = TrimText(Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - ItemEntree.Margin - CurrentX.X, ItemEntree.EText, e.Graphics)
                                            End If
                                            g1.DrawString(ItemEntree.ETrimmedText, Me.Font, New SolidBrush(Me.ForeColor), CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            FirstItemEntree = False
                                        Else 'wrap 
                                            If TextDimension.Width + ItemEntree.Margin <= Me.ClientSize.Width - pItemMarginX - ScrollBarWidth Then
                                                CurrentX.Y += ListInfo.LineHeight
                                                CurrentX.X = pItemMarginX
                                                g1.DrawString(ItemEntree.EText, Me.Font, New SolidBrush(Me.ForeColor), CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            ElseIf TextDimension.Width + ItemEntree.Margin > Me.ClientSize.Width - pItemMarginX - ScrollBarWidth Then
                                                If ResizeOccured Or ItemEntree.ETrimmedText = "" Then
                                                    ItemEntree.ETrimmedText = TrimText(Me.ClientSize.Width - pItemMarginX - ScrollBarWidth - ItemEntree.Margin, ItemEntree.EText, e.Graphics)
                                                End If
                                                CurrentX.Y += ListInfo.LineHeight
                                                CurrentX.X = pItemMarginX
                                                g1.DrawString(ItemEntree.ETrimmedText, Me.Font, New SolidBrush(Me.ForeColor), CurrentX.X + TextPoint.X, CurrentX.Y + TextPoint.Y)
                                            End If
                                        End If
                                End Select
                                ' The pen advances by the full measured width plus margin even
                                ' when a shorter trimmed text was drawn.
                                CurrentX.X += CInt(TextDimension.Width) + ItemEntree.Margin
                            Case ItemEntreeEnum.LineFeed
                                CurrentX.X = pItemMarginX
                                CurrentX.Y += ListInfo.LineHeight
                        End Select
                    Next
                End With

                ' The selection box ends at the bottom of the row's last line and 2 px past the
                ' right edge of the text area.
                SelectedRectLowerRight.Y = CurrentX.Y + ListInfo.LineHeight
                SelectedRectLowerRight.X = Me.ClientSize.Width - pItemMarginX - ScrollBarWidth + 2

                FirstItemEntree = True

                'lagre ytterkant domørpil for ny linjeverdi ved line feed for hjelp til muisclick
                ' linje ytterkte = currenty +linehight + lineseparator...
                YOffsetStruct.Yoffset = SelectedRectUpperleft.Y
                ' YOffsetStruct is a structure, so Add stores a copy and reusing the same variable
                ' for the next row is fine. Heght spans from the box top to the bottom of the
                ' row's last line.
                YOffsetStruct.Heght = SelectedRectLowerRight.Y - SelectedRectUpperleft.Y
                YOffsetStruct.Key = CType(pListItems(itemIterator), Collection)
                pItemYoffset.Add(YOffsetStruct)

                'Y oppdateres ved LineFeed verdi + linseparator
                CurrentX.Y += ListInfo.LineHeight
                ' The separator is drawn on the background layer just under the row and takes up
                ' one pixel of height.
                If pListSeparator Then
                    g2.DrawLine(New Pen(Color.LightGray), 1, CurrentX.Y, Me.ClientSize.Width - ScrollBarWidth, CurrentX.Y)
                    CurrentX.Y += 1
                End If
                ' The highlight is drawn on the background layer, and row content is composited
                ' over it, so text and images stay visible on the fill.
                If Selected Then
                    g2.DrawRectangle(New Pen(Color.FromArgb(49, 106, 197)), SelectedRectUpperleft.X, SelectedRectUpperleft.Y, SelectedRectLowerRight.X - SelectedRectUpperleft.X, SelectedRectLowerRight.Y - SelectedRectUpperleft.Y)
                    g2.FillRectangle(New SolidBrush(Color.FromArgb(192, 210, 237)), SelectedRectUpperleft.X + 1, SelectedRectUpperleft.Y + 1, SelectedRectLowerRight.X - SelectedRectUpperleft.X - 1, SelectedRectLowerRight.Y - SelectedRectUpperleft.Y - 1)
                End If
                ' Counts only rows painted before the one that crossed the bottom. Example: index
                ' 5 overflowing at row 12 gives 7, meaning rows 5 to 11, and the partly visible
                ' row is left out.
                If CurrentX.Y > Me.ClientSize.Height Then
                    pItemsPerScreen = itemIterator - pScrollIndex
                    Exit For
                End If
            Next
        End If

        ' Runs after the loop so the bar uses the pItemsPerScreen value this paint may have just
        ' set.
        UpdateScrollBar()

        'DrawBorder
        For i As Integer = 0 To _Module.Scale.X(1) - 1
            ' The border is drawn in black, one pixel per pass, stepping inward for a total
            ' thickness of _Module.Scale.X(1).
            g1.DrawRectangle(New Pen(Color.Black), 0 + i, 0 + i, Me.ClientSize.Width - i * 2 - 1, Me.ClientSize.Height - i * 2 - 1)
        Next


        Dim imgAttributes As New ImageAttributes()
        ' Every BackColor pixel of OffscreenBMP becomes transparent when drawn onto OffscreenBMP2.
        ' Content pixels that happen to equal BackColor vanish the same way.
        imgAttributes.SetColorKey(Me.BackColor, Me.BackColor)

        g2.DrawImage(OffscreenBMP, New System.Drawing.Rectangle(0, 0, Me.ClientSize.Width, Me.ClientSize.Height), 0, 0, OffscreenBMP.Width, OffscreenBMP.Height, GraphicsUnit.Pixel, imgAttributes)
        ' The composed frame is copied to the screen in one call, and with the background erase
        ' suppressed this avoids flicker.
        e.Graphics.DrawImage(OffscreenBMP2, 0, 0)
        g1.Dispose()
        g2.Dispose()
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' VB's And binds tighter than Or, so the bar is disabled when pItemsPerScreen is 0, or when it
    ''' is at the top and all rows fit.
    ''' </summary>
    Private Sub UpdateScrollBar()
        If (pItemsPerScreen = 0 Or Me.MyScrollBar.Value = 0 And pListItems.Count <= pItemsPerScreen) Then
            If Me.MyScrollBar.Enabled = True Then Me.MyScrollBar.Enabled = False

        Else
            If Me.MyScrollBar.Enabled = False Then Me.MyScrollBar.Enabled = True
            If Me.MyScrollBar.Minimum <> 0 Then Me.MyScrollBar.Minimum = 0
            ' With Maximum = Count-1 and LargeChange = rows per screen, the highest reachable
            ' value is Count - LargeChange. Example: 30 rows and 10 per screen give 20, showing
            ' rows 20 to 29.
            If Me.MyScrollBar.Maximum <> pListItems.Count - 1 Then Me.MyScrollBar.Maximum = pListItems.Count - 1
            If Me.MyScrollBar.LargeChange <> pItemsPerScreen Then Me.MyScrollBar.LargeChange = pItemsPerScreen
        End If
    End Sub

    ''' <summary>
    ''' Returns a prefix of MasterText followed by "..." that measures narrower than Size pixels, or
    ''' "" when Size is not positive.
    ''' </summary>
    Private Function TrimText(ByVal Size As Integer, ByVal MasterText As String, ByVal g As Graphics) As String

        If Size <= 0 Then Return ""

        Dim a As Integer
        Dim Method As Integer

        Method = 2

        Select Case Method
            Case 1
                Dim TextDimension As SizeF
                Do
                    TextDimension = g.MeasureString(MasterText, Me.Font)

                    a += 1

                    MasterText = Mid(MasterText, 1, Len(MasterText) - 4) & "..."

                Loop Until TextDimension.Width <= Size Or Len(MasterText) <= 4
                Return MasterText

            Case 2
                ' The ellipsis is appended before measuring and guessing a cut proportionally.
                ' Example: Size 100, a 25-character string 250 px wide, Factor 0.4, CutLength 10,
                ' so the first guess is 10 characters plus "...".
                MasterText = MasterText & "..."
                Dim SmallerThanSize As Boolean
                Dim FirstCut, SecondCut As String
                Dim CutLength As Integer
                Dim TextDimension As SizeF
                TextDimension = g.MeasureString(MasterText, Me.Font)

                a += 1
                Dim Factor As Single
                Factor = Size / TextDimension.Width
                CutLength = CInt(Len(MasterText) * Factor)

                FirstCut = Mid(MasterText, 1, CutLength) & "..."
                SecondCut = FirstCut

                TextDimension = g.MeasureString(FirstCut, Me.Font)
                a += 1
                ' The guess fits, so the cut grows one character at a time until a candidate no
                ' longer fits or the full length is reached. The last fitting candidate (FirstCut)
                ' is returned.
                If TextDimension.Width < Size Then
                    If CutLength < Len(MasterText) Then
                        Do
                            CutLength += 1
                            FirstCut = SecondCut

                            SecondCut = Mid(MasterText, 1, CutLength) & "..."
                            TextDimension = g.MeasureString(SecondCut, Me.Font)
                            a += 1
                            If TextDimension.Width < Size Then
                                SmallerThanSize = True
                            Else
                                SmallerThanSize = False
                            End If
                        Loop Until SmallerThanSize = False Or CutLength >= Len(MasterText)
                        Return FirstCut
                    Else
                        Return ""
                    End If
                Else
                    ' The guess is too wide, so the cut shrinks one character at a time until a
                    ' candidate fits. At the four-character floor (one character plus "...") that
                    ' candidate is returned even if it is still too wide.
                    If Len(FirstCut) > 4 Then
                        Do
                            CutLength -= 1
                            FirstCut = SecondCut

                            SecondCut = Mid(MasterText, 1, CutLength) & "..."
                            TextDimension = g.MeasureString(SecondCut, Me.Font)
                            a += 1
                            If TextDimension.Width < Size Then
                                SmallerThanSize = True
                            Else
                                SmallerThanSize = False
                            End If
                        Loop Until SmallerThanSize = True Or Len(SecondCut) <= 4
                        Return SecondCut
                    Else
                        Return ""
                    End If
                End If
        End Select
    End Function

    Public Enum SelectStyleEnum
        None = 0
        SingleSelect = 1
        MultiSelect = 2
    End Enum

    ''' <summary>
    ''' Switching to SingleSelect or MultiSelect clears an existing selection; switching to None
    ''' keeps it.
    ''' </summary>
    Public Property SelectStyle() As SelectStyleEnum
        Get
            Return pSelectStyle
        End Get
        Set(ByVal Value As SelectStyleEnum)
            pSelectStyle = Value
            If pSelectedItems.Count > 0 And pSelectStyle <> SelectStyleEnum.None Then
                pSelectedItems.Clear()
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' No range check is applied, and setting this does not move the scroll bar. OnPaint only
    ''' clamps the value near the end of the list.
    ''' </summary>
    Public Property ScrollIndex() As Integer
        Get
            Return pScrollIndex
        End Get
        Set(ByVal Value As Integer)
            pScrollIndex = Value
            Invalidate()
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return pListItems.Count()
        End Get
    End Property

    Public Enum ItemEntreeEnum
        Text = 1
        Image = 2
        LineFeed = 3
    End Enum

    ''' <summary>
    ''' Key holds the row Collection itself, not its EntreeKey, so OnMouseDown can add it directly
    ''' to the selection.
    ''' </summary>
    Public Structure YOffsetStruct
        Public Key As Object
        Public Yoffset As Integer
        Public Heght As Integer
    End Structure

    ''' <summary>
    ''' Always stored at position 1 of a row Collection.
    ''' </summary>
    Public Class ClassListInfo
        Public EntreeKey As Object
        Public SortKey As String
        Public LineHeight As Integer
    End Class

    ''' <summary>
    ''' CompareItem is a 1-based field number, and the +1 skips the ClassListInfo. Example: field 1
    ''' reads position 2, the first entry. Every row must have an entry at that position.
    ''' </summary>
    Public Class ClassItemEntreeComparator
        Implements IComparer

        Private pCompareItem As Integer
        Public Sub New(ByVal CompareItem As Integer)
            pCompareItem = CompareItem + 1
        End Sub
        ''' <summary>
        ''' The left operand's ETextType decides how the two texts are compared.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xCollection As Collection = CType(x, Collection)
            Dim yCollecion As Collection = CType(y, Collection)
            Dim xEntree As ClassItemEntree = CType(xCollection(pCompareItem), ClassItemEntree)
            Dim yEntree As ClassItemEntree = CType(yCollecion(pCompareItem), ClassItemEntree)
            Return xEntree.CompareTo(yEntree)
        End Function
    End Class

    ''' <summary>
    ''' One drawable element of a row. ETrimmedText is a paint-time cache that OnPaint fills.
    ''' </summary>
    Public Class ClassItemEntree
        Implements IComparable

        Public EntreeType As ItemEntreeEnum
        Public EText As String
        Public ETextType As ItemTextTypeEnum
        Public ETrimmedText As String
        Public EImage As Image
        Public EImageSelected As Image
        Public Margin As Integer 'left margin
        Public Justify As HorizontalAlignment
        Public CellJustify As HorizontalAlignment
        Public SortKey As String

        ''' <summary>
        ''' Entries of different kinds order as Image &lt; LineFeed &lt; Text. Two images or two
        ''' line feeds compare equal.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim OtherEntree As ClassItemEntree = CType(obj, ClassItemEntree)
            Select Case Me.EntreeType
                'entree is text
                Case ItemEntreeEnum.Text
                    Select Case OtherEntree.EntreeType
                        Case ItemEntreeEnum.Image
                            Return 1
                        Case ItemEntreeEnum.LineFeed
                            Return 1
                        Case ItemEntreeEnum.Text

                            Dim ThisTextValue As String
                            Dim OtherTextValue As String
                            ' A non-empty SortKey replaces the displayed text on each side.
                            If SortKey = "" Then ThisTextValue = EText Else ThisTextValue = SortKey
                            If OtherEntree.SortKey = "" Then OtherTextValue = OtherEntree.EText Else OtherTextValue = OtherEntree.SortKey

                            Select Case Me.ETextType
                                Case ItemTextTypeEnum.Alphabetic
                                    ' Culture-aware string comparison, ascending.
                                    Return ThisTextValue.CompareTo(OtherTextValue)
                                Case ItemTextTypeEnum.Numeric
                                    ' Other minus this, so larger numbers sort first. Example: 5
                                    ' against 9 gives 4, placing 5 after 9. Both values must parse
                                    ' as integers.
                                    Return Integer.Parse(OtherTextValue) - Integer.Parse(ThisTextValue)
                                Case ItemTextTypeEnum.IP
                                    Dim thsiIP() As String
                                    Dim OtherIP() As String
                                    Dim retval As Integer
                                    thsiIP = Split(ThisTextValue, ".")
                                    OtherIP = Split(OtherTextValue, ".")
                                    retval = CInt(OtherIP(0)) - CInt(thsiIP(0))
                                    If retval = 0 Then
                                        retval = CInt(OtherIP(1)) - CInt(thsiIP(1))
                                        If retval = 0 Then
                                            retval = CInt(OtherIP(2)) - CInt(thsiIP(2))
                                            If retval = 0 Then
                                                retval = CInt(OtherIP(3)) - CInt(thsiIP(3))
                                                Return retval
                                            End If
                                            Return retval
                                        Else
                                            Return retval
                                        End If
                                    Else
                                        Return retval
                                    End If
                            End Select
                    End Select

                'entree is image
                Case ItemEntreeEnum.Image
                    Select Case OtherEntree.EntreeType
                        Case ItemEntreeEnum.Image
                            Return 0
                        Case ItemEntreeEnum.LineFeed
                            Return -1
                        Case ItemEntreeEnum.Text
                            Return -1
                    End Select

                'Entree is LineFeed
                Case ItemEntreeEnum.LineFeed
                    Select Case OtherEntree.EntreeType
                        Case ItemEntreeEnum.Image
                            Return 1
                        Case ItemEntreeEnum.LineFeed
                            Return 0
                        Case ItemEntreeEnum.Text
                            Return -1
                    End Select
            End Select
        End Function
    End Class

    Public Enum ItemTextTypeEnum
        Alphabetic = 0
        Numeric = 1
        IP = 3
    End Enum

    ''' <summary>
    ''' Field 0 returns without touching pSortField, so switching to unsorted happens only through
    ''' the menu handler. ArrayList.Sort is not stable, so rows that compare equal may change order
    ''' on each re-sort.
    ''' </summary>
    Public Sub SortByField(ByVal Field As Integer)
        If Field = 0 Then Exit Sub
        pSortField = Field
        pListItems.Sort(New ClassItemEntreeComparator(pSortField))

        Invalidate()
    End Sub

    Public Sub ResetHeaderDefinition()
        pHeaderDefinition = New ArrayList
        ' Removes from the end backwards so the remaining indices stay valid, and stops before
        ' index 0 to keep the Unsorted item.
        For i As Integer = SortMenu.MenuItems.Count - 1 To 1 Step -1
            SortMenu.MenuItems.RemoveAt(i)
        Next
        Invalidate()
    End Sub

    Public Sub AddHeaderDefinition(ByVal FieldName As String)
        ' Empty names are still stored so field numbers stay aligned with entry positions. They
        ' just get no menu item.
        pHeaderDefinition.Add(FieldName)

        If FieldName <> "" Then
            Dim AddItem As New MenuItem
            AddItem.Text = FieldName
            AddItem.Checked = False
            AddHandler AddItem.Click, AddressOf SortMenu_Clicked
            SortMenu.MenuItems.Add(AddItem)
        End If
    End Sub

    Public Property ShowHeader() As Boolean
        Get
            Return pShowHeader
        End Get
        Set(ByVal Value As Boolean)
            pShowHeader = Value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Takes focus first. With the header shown, a click above the first painted row opens the sort
    ''' menu. Otherwise the clicked row is found and the selection updated.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Focus()
        If pListItems.Count > 0 And pItemYoffset.Count > 0 Then
            Dim y As YOffsetStruct
            Dim Direction As Byte
            If pShowHeader = True Then
                If e.Y < CType(pItemYoffset(0), YOffsetStruct).Yoffset Then
                    SortMenu.Show(Me, New Point(1, 1))
                    MyBase.OnMouseDown(e)
                    Exit Sub
                End If
            End If
            Dim itemCollection As Collection = Nothing

            Dim percentY As Single = CSng(e.Y / Me.ClientSize.Height)

            ' The starting guess is proportional to the click height. Example: 10 painted rows and
            ' a click at 45% height give CInt(0.45*9) = 4. The walk then moves up or down from
            ' there.
            Dim Index As Int32 = CInt(percentY * (pItemYoffset.Count - 1))

            Do
                y = CType(pItemYoffset(Index), YOffsetStruct)

                If e.Y < y.Yoffset Then
                    ' Direction records which way the walk moved (1 up, 2 down). Reversing
                    ' direction means the click fell in a gap between rows, such as a separator,
                    ' so the search ends with no row.
                    If Direction = 2 OrElse Index = 0 Then
                        Exit Do
                    Else
                        Direction = 1
                        Index = Index - 1
                    End If
                ElseIf e.Y > y.Yoffset + y.Heght Then
                    If Direction = 1 OrElse Index = pItemYoffset.Count - 1 Then
                        Exit Do
                    Else
                        Direction = 2
                        Index = Index + 1
                    End If
                Else

                    itemCollection = CType(y.Key, Collection)
                    Exit Do
                End If
            Loop

            ' A click on no row, or any click while SelectStyle is None, clears the selection.
            If Not itemCollection Is Nothing And pSelectStyle <> SelectStyleEnum.None Then
                ' MultiSelect toggles the clicked row; SingleSelect replaces the selection with
                ' it.
                If pSelectStyle = SelectStyleEnum.MultiSelect Then
                    If pSelectedItems.Contains(itemCollection) Then
                        pSelectedItems.Remove(itemCollection)
                    Else
                        pSelectedItems.Add(itemCollection)
                    End If
                    Invalidate()
                ElseIf pSelectStyle = SelectStyleEnum.SingleSelect Then
                    pSelectedItems.Clear()
                    pSelectedItems.Add(itemCollection)
                    Invalidate()
                End If
            Else
                pSelectedItems.Clear()
                Invalidate()
            End If
        End If

        MyBase.OnMouseDown(e)
    End Sub
    Private Sub MyScrollBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyScrollBar.ValueChanged
        ScrollIndex = MyScrollBar.Value
        Invalidate()
    End Sub

    ''' <summary>
    ''' Gives the bar a scaled width of 12, flush with the right edge. OnPaint later moves its top
    ''' below the header and shrinks its height to match.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)

        Me.MyScrollBar.Width = _Module.Scale.X(12)
        Me.MyScrollBar.Height = Me.ClientSize.Height()
        Me.MyScrollBar.Left = Me.ClientSize.Width - Me.MyScrollBar.Width
        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' Empties the row and adds a fresh ClassListInfo with the same key and new LineHeight. The
    ''' same Collection object is kept, so selection membership stays valid. Nothing is sorted or
    ''' repainted; refill the row and call AddItemEnd. Returns Nothing when no row has the key.
    ''' </summary>
    Public Function ReInitializeItem(ByVal ItemKey As Object, ByVal LineHeight As Integer) As Collection
        For i As Integer = 0 To pListItems.Count - 1
            Dim itemCollection As Collection = CType(pListItems(i), Collection)
            Dim listInfo As ClassListInfo = CType(itemCollection(1), ClassListInfo)
            If listInfo.EntreeKey Is ItemKey Then
                Dim Item As Collection = CType(pListItems(i), Collection)
                Do
                    Item.Remove(1)
                Loop While Item.Count <> 0
                Dim newListInfo As ClassListInfo = New ClassListInfo
                newListInfo.EntreeKey = ItemKey
                newListInfo.LineHeight = LineHeight
                Item.Add(newListInfo)
                Return CType(pListItems(i), Collection)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same reset for a row already in hand. The key is read from position 1 before everything is
    ''' removed.
    ''' </summary>
    Public Sub ReInitializeItem(ByVal Item As Collection, ByVal LineHeight As Integer)
        Dim listInfo As ClassListInfo = Item.Item(1)
        Dim ItemKey As Object = listInfo.EntreeKey
        Do
            Item.Remove(1)
        Loop While Item.Count <> 0
        Dim newListInfo As ClassListInfo = New ClassListInfo
        newListInfo.EntreeKey = ItemKey
        newListInfo.LineHeight = LineHeight
        Item.Add(newListInfo)

    End Sub

    ''' <summary>
    ''' Returns the EntreeKey of each selected row in the order the rows were selected. With no
    ''' selection, the upper bound is -1, which gives an empty array.
    ''' </summary>
    Public Function SelectedItems() As Object()
        Dim i As Integer
        Dim SelectedItemsArray(pSelectedItems.Count - 1) As Object

        For i = 0 To pSelectedItems.Count - 1
            SelectedItemsArray(i) = CType(CType(pSelectedItems(i), Collection)(1), ClassListInfo).EntreeKey
        Next
        Return SelectedItemsArray
    End Function

    Public Function SelectedItemsCount() As Integer
        Return pSelectedItems.Count

    End Function
    ''' <summary>
    ''' Besides visibility, this decides whether the bar's width is subtracted from the text area
    ''' during layout.
    ''' </summary>
    Public Property ShowScrollBar() As Boolean
        Get
            Return pShowScrollBar
        End Get
        Set(ByVal Value As Boolean)
            Me.MyScrollBar.Visible = Value
            pShowScrollBar = Value
            Invalidate()
        End Set
    End Property

    Public Property ListSeparator() As Boolean
        Get
            Return pListSeparator
        End Get
        Set(ByVal Value As Boolean)
            pListSeparator = Value
            Invalidate()
        End Set
    End Property

    Public Property AutoLinefeed() As Boolean
        Get
            Return pAutoLineFeed
        End Get
        Set(ByVal Value As Boolean)
            ' No repaint is requested, so the change shows on the next paint. It affects text
            ' entries and right-justified images only.
            pAutoLineFeed = Value
        End Set
    End Property
    Private Sub ClassAdvancedListView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Every resize scrolls back to the top. The value change raises ValueChanged, which sets
        ' ScrollIndex to 0.
        Me.MyScrollBar.Value = 0
    End Sub
End Class
