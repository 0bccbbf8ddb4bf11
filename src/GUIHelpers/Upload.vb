Namespace GUIHelpers
''' <summary>
''' Builds the uploads list on the main form's uploads panel and lays it out to fit.
''' </summary>
Public Class Upload
    Private MyForm As FormMain 'main form variable
    Friend AListViewUploads As Controls.AdvListView.AdvListView3

    Public Sub New()
        ' FormMain.FormInstance must already be set, or the panel lookup below fails.
        MyForm = FormMain.FormInstance 'get the main form
        AListViewUploads = New Controls.AdvListView.AdvListView3
        With AListViewUploads
            .SelectStyle = Controls.AdvListView.AdvListView3.SelectStyleEnum.None
            .Visible = True
        End With
        'add the filename and status details to the downloads tab
        MyForm.PanelUploads.Controls.Add(AListViewUploads)
        'linking to message handler to arrange for updates of listview
        'from non gui processes
        MessageService.AddTransferService(TransferService, _
                                          ClassThreadMessageHandler.tMsgTransferService.UploadInitList, _
                                          AListViewUploads)

    End Sub
    ''' <summary>
    ''' Rebuilds the entry layout on every call. Each entry is 30 scaled pixels high: the filename
    ''' and a 73-wide cell on the first row, and a full-width cell on the second.
    ''' </summary>
    Public Sub Resize()
        Dim ADef As Controls.AdvListView.CellDefinition
        Dim AEntryDef As Controls.AdvListView.EntryDefinition
        Dim ListWidth As Int32
        'position label
        MyForm.LabelUploads.Location = New Point(Scale.X(4), Scale.Y(4))
        MyForm.LabelUploads.Size = New Size(Scale.X(200), Scale.Y(16))

        'size listview
        'set the listview columns
        AEntryDef = New Controls.AdvListView.EntryDefinition(Scale.Y(30))
        ' Cell widths follow PanelUploads' width, so that panel must be sized before this runs.
        ListWidth = MyForm.PanelUploads.Width - Scale.X(27)
        'Add filename cell
        ADef = New Controls.AdvListView.CellDefinition(Scale.X(1), Scale.Y(1), ListWidth - Scale.X(75), Scale.Y(14))
        AEntryDef.AddCell(ADef)
        ' Starts 4 pixels past the first cell's width. At scale 1 with ListWidth 200, the first
        ' cell is 125 wide and this one spans 129 to 202.
        ADef = New Controls.AdvListView.CellDefinition(ADef.Placement.Width + Scale.X(4), Scale.Y(1), Scale.X(73), Scale.Y(14))
        AEntryDef.AddCell(ADef)
        ADef = New Controls.AdvListView.CellDefinition(Scale.X(1), Scale.Y(16), ListWidth, Scale.Y(14))
        AEntryDef.AddCell(ADef)
        AEntryDef.Consolidate()
        With AListViewUploads
            .SetEntryDefinition(AEntryDef)
            ' Sits 5 scaled pixels below the label. The height subtracts the label's top and
            ' height plus a 10-pixel margin.
            .Location = New System.Drawing.Point(Scale.X(5), MyForm.LabelUploads.Top + MyForm.LabelUploads.Height + Scale.Y(5))
            .Size = New System.Drawing.Size(MyForm.PanelUploads.Width - Scale.X(10), _
                                            MyForm.PanelUploads.Height - MyForm.LabelUploads.Height - MyForm.LabelUploads.Top - Scale.Y(10))
        End With
    End Sub
End Class
End Namespace
