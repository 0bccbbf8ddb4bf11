' Builds the transfer settings page inside the main form's settings panel: numeric boxes and check
' boxes for download, upload and hash-tree options, an Apply button and a vertical scroll bar. The
' constructor creates and wires every control and then loads the stored values through
' SettingsService. Any edit enables Apply, which writes every value back and asks the transfer,
' upload and tree-hashing code to reload its settings. Resize lays the controls out from the
' panel's size, and scrolling calls it again with a negative offset so the whole page moves up.
Imports System.Windows.Forms
Imports System.Drawing
Namespace UIHelpers
	Public Class SettingsTransfer

		''' <summary>
		''' Declared WithEvents so the Handles clause on MyScroll_ValueChanged binds to this scroll
		''' bar.
		''' </summary>
		Private WithEvents MyScroll As VScrollBar

		Dim MyPanel As Panel
		''' <summary>
		''' Field initializers run before the constructor body, so FormMain.FormInstance must
		''' already be set when this class is created.
		''' </summary>
		Dim MyForm As FormMain = FormMain.FormInstance
		Dim MyMaxDLCon As NumericUpDown
		Dim MyMaxDLSes As NumericUpDown
		Dim MyMaxQueuedCon As NumericUpDown
		Dim MyULSpeed As NumericUpDown
		Dim MyWWWCons As NumericUpDown
		Dim MyIsNonG2 As CheckBox
		Dim MyIsTHEX As CheckBox
		Dim MyIsTigerRealTime As CheckBox
		Dim LabelDLCon As Label
		Dim LabelDLSes As Label
		Dim LabelQCon As Label
		Dim LabelULSpeed As Label
		Dim LabelULKbps As Label
		Dim LabelWWWCons As Label
		Dim ApplyButton As Controls.AdvButton

		''' <summary>
		''' Controls go into the form's PanelSettingsTransfer. Each input's Minimum and Maximum
		''' bound what a stored setting may hold. The closing ResetValues call fires the
		''' ValueChanged handlers, which enable Apply, but ResetValues turns Apply off again, so the
		''' page opens with it disabled.
		''' </summary>
		Public Sub New(ByVal ThePanel As Panel)
			MyPanel = MyForm.PanelSettingsTransfer
			MyScroll = New VScrollBar
			MyScroll.Width = Scale.X(10)
			MyPanel.Controls.Add(MyScroll)
			Dim TheLabel As New Label With {.Text = "Connections per session:"}
			LabelDLCon = TheLabel
			MyPanel.Controls.Add(TheLabel)
			Dim TheNumeric As New NumericUpDown With {.Minimum = 1, .Maximum = 8}
			AddHandler TheNumeric.ValueChanged, AddressOf Change
			MyMaxDLCon = TheNumeric
			MyPanel.Controls.Add(TheNumeric)
			LabelDLSes = New Label With {.Text = "Download sessions:"}
			MyPanel.Controls.Add(LabelDLSes)
			MyMaxDLSes = New NumericUpDown With {.Minimum = 1, .Maximum = 5}
			AddHandler MyMaxDLSes.ValueChanged, AddressOf Change
			MyPanel.Controls.Add(MyMaxDLSes)
			TheLabel = New Label With {.Text = "Queued connections:"}
			LabelQCon = TheLabel
			MyPanel.Controls.Add(TheLabel)
			TheNumeric = New NumericUpDown With {.Minimum = 1, .Maximum = 32}
			AddHandler TheNumeric.ValueChanged, AddressOf Change
			MyMaxQueuedCon = TheNumeric
			MyPanel.Controls.Add(TheNumeric)
			TheLabel = New Label With {.Text = "Upload speed:"}
			LabelULSpeed = TheLabel
			MyPanel.Controls.Add(TheLabel)
			' Upload speed is entered in the units shown by the Kbps label placed to its right.
			TheNumeric = New NumericUpDown With {.Minimum = 30, .Maximum = 102400000}
			AddHandler TheNumeric.ValueChanged, AddressOf Change
			MyULSpeed = TheNumeric
			MyPanel.Controls.Add(TheNumeric)
			TheLabel = New Label With {.Text = "Kbps"}
			LabelULKbps = TheLabel
			MyPanel.Controls.Add(TheLabel)
			TheLabel = LabelULSpeed
			Dim TheCheck As New CheckBox With {.Text = "Communicate with non-G2 clients."}
			AddHandler TheCheck.CheckStateChanged, AddressOf Change
			MyIsNonG2 = TheCheck
			MyPanel.Controls.Add(TheCheck)
			TheCheck = New CheckBox With {.Text = "Generate THEX tree on request."}
			AddHandler TheCheck.CheckStateChanged, AddressOf Change
			MyIsTHEX = TheCheck
			MyPanel.Controls.Add(TheCheck)
			TheCheck = New CheckBox With {.Text = "Verify downloads in real-time."}
			AddHandler TheCheck.CheckStateChanged, AddressOf Change
			MyIsTigerRealTime = TheCheck
			MyPanel.Controls.Add(TheCheck)
			LabelWWWCons = New Label With {.Text = "WWW Multi-source:"}
			MyPanel.Controls.Add(LabelWWWCons)
			MyWWWCons = New NumericUpDown With {.Minimum = 1, .Maximum = 6}
			AddHandler MyWWWCons.ValueChanged, AddressOf Change
			MyPanel.Controls.Add(MyWWWCons)
			ApplyButton = New Controls.AdvButton With {.Text = "Apply", .Enabled = False}
			MyPanel.Controls.Add(ApplyButton)
			AddHandler ApplyButton.Click, AddressOf Apply
			ResetValues()
		End Sub

		''' <summary>
		''' Only the header label and the Apply button use YOffset directly. Every other control is
		''' chained from the header label's Bottom, so the whole page shifts by the same amount.
		''' Number boxes are right-aligned and stop short of the scroll bar.
		''' </summary>
		Public Sub Resize(Optional ByVal YOffset As Int32 = 0)
			With MyScroll
				.Left = MyPanel.Width - .Width
				.Top = 0
				.Height = MyPanel.Height
			End With
			MyForm.LabelSettingsTransfer.Location = New Point(Scale.X(4), Scale.Y(4) + YOffset)
			MyForm.LabelSettingsTransfer.Size = New Size(Scale.X(150), Scale.Y(16))
			With LabelDLSes
				.Left = Scale.X(5)
				.Top = MyForm.LabelSettingsTransfer.Bottom + Scale.Y(10)
				' Leaves 80 scaled pixels on the right: 75 for the number box plus a 5 pixel
				' margin.
				.Width = ((MyPanel.Width - .Left) - Scale.X(80)) - MyScroll.Width
				.Height = Scale.Y(20)
			End With
			With MyMaxDLSes
				.Top = LabelDLSes.Top
				.Width = Scale.X(75)
				.Left = (MyPanel.Width - .Width) - Scale.X(5) - MyScroll.Width
				.Height = Scale.Y(20)
			End With
			With LabelDLCon
				.Left = Scale.X(5)
				.Top = LabelDLSes.Bottom + Scale.Y(5)
				.Width = LabelDLSes.Width
				.Height = Scale.Y(20)
			End With
			With MyMaxDLCon
				.Top = LabelDLCon.Top
				.Width = Scale.X(75)
				.Left = (MyPanel.Width - .Width) - Scale.X(5) - MyScroll.Width
				.Height = Scale.Y(20)
			End With
			With LabelQCon
				.Left = LabelDLCon.Left
				.Top = LabelDLCon.Bottom + Scale.Y(5)
				.Width = LabelDLCon.Width
				.Height = LabelDLCon.Height
			End With
			With MyMaxQueuedCon
				.Left = MyMaxDLCon.Left
				.Top = MyMaxDLCon.Bottom + Scale.Y(5)
				.Width = MyMaxDLCon.Width
				.Height = MyMaxDLCon.Height
			End With
			With LabelULSpeed
				.Left = LabelQCon.Left
				.Top = LabelQCon.Bottom + Scale.Y(5)
				' The label is 30 pixels narrower because the upload box below is moved 30 left to
				' make room for the Kbps label.
				.Width = LabelQCon.Width - Scale.X(30)
				.Height = LabelQCon.Height
			End With
			With MyULSpeed
				.Left = MyMaxQueuedCon.Left - Scale.X(30)
				.Top = MyMaxQueuedCon.Bottom + Scale.Y(5)
				.Width = MyMaxQueuedCon.Width
				.Height = MyMaxQueuedCon.Height
			End With
			With LabelULKbps
				.Left = MyULSpeed.Right
				.Top = MyULSpeed.Top
				.Width = Scale.X(50)
				.Height = MyULSpeed.Height
			End With
			With LabelWWWCons
				.Left = LabelULSpeed.Left
				.Top = LabelULSpeed.Bottom + Scale.Y(5)
				.Width = LabelQCon.Width
				.Height = LabelULSpeed.Height
			End With
			With MyWWWCons
				.Left = MyMaxQueuedCon.Left
				.Top = MyULSpeed.Bottom + Scale.Y(5)
				.Width = MyMaxQueuedCon.Width
				.Height = MyMaxQueuedCon.Height
			End With
			With MyIsNonG2
				.Left = LabelWWWCons.Left
				.Top = LabelWWWCons.Bottom + Scale.Y(5)
				.Width = (MyPanel.Width - Scale.X(10)) - MyScroll.Width
				.Height = LabelWWWCons.Height
			End With
			With MyIsTHEX
				.Left = MyIsNonG2.Left
				.Top = MyIsNonG2.Bottom + Scale.Y(5)
				.Width = (MyPanel.Width - Scale.X(10)) - MyScroll.Width
				.Height = MyIsNonG2.Height
			End With
			With MyIsTigerRealTime
				.Left = MyIsNonG2.Left
				.Top = MyIsTHEX.Bottom + Scale.Y(5)
				.Width = (MyPanel.Width - Scale.X(10)) - MyScroll.Width
				.Height = MyIsNonG2.Height
			End With
			With ApplyButton
				.Top = Scale.Y(4) + YOffset
				.Left = (MyPanel.Width - Scale.X(55)) - MyScroll.Width
				.Height = Scale.Y(20)
				.Width = Scale.X(50)
			End With
			' The scroll range is recomputed only on a real resize (offset 0). Calls driven by
			' scrolling pass a non-zero offset, so they do not reset Value back to 0. For example,
			' with a panel 200 high and the last check box ending at 300, the range gives Maximum
			' 300, LargeChange 200 and SmallChange 50.
			If YOffset = 0 Then
				If MyIsTigerRealTime.Bottom > MyPanel.Height Then
					MyScroll.Enabled = True
					MyScroll.Maximum = MyIsTigerRealTime.Bottom
					MyScroll.LargeChange = MyPanel.Height
					MyScroll.SmallChange = CInt(MyScroll.LargeChange / 4)
					MyScroll.Value = 0
				Else
					MyScroll.Enabled = False
				End If
			End If
		End Sub

		''' <summary>
		''' Each setting is read as text. Decimal.Parse and Boolean.Parse throw on text they cannot
		''' parse. Assigning a number outside a box's Minimum and Maximum throws
		''' ArgumentOutOfRangeException.
		''' </summary>
		Public Sub ResetValues()
			MyMaxDLSes.Value = Decimal.Parse(SettingsService.ReadWrite("Transfers.Downloads.MaxDownloadingSessions", Nothing))
			MyMaxDLCon.Value = Decimal.Parse(SettingsService.ReadWrite("Transfers.Downloads.MaxDownloadingConnections", Nothing))
			MyMaxQueuedCon.Value = Decimal.Parse(SettingsService.ReadWrite("Transfers.Downloads.MaxQueuedConnections", Nothing))
			MyULSpeed.Value = Decimal.Parse(SettingsService.ReadWrite("Transfers.Uploads.Speed", Nothing))
			MyWWWCons.Value = Decimal.Parse(SettingsService.ReadWrite("Transfers.Downloads.WWWMultiSourceCount", Nothing))
			MyIsTHEX.Checked = Boolean.Parse(SettingsService.ReadWrite("Transfers.Uploads.THEX", Nothing))
			MyIsNonG2.Checked = Boolean.Parse(SettingsService.ReadWrite("Transfers.NonG2", Nothing))
			MyIsTigerRealTime.Checked = Boolean.Parse(SettingsService.ReadWrite("Transfers.Downloads.TigerRealTime", Nothing))
			ApplyButton.Enabled = False
		End Sub

		''' <summary>
		''' All values are written before the three ResetSettings calls, so those calls can pick up
		''' the new settings. Boolean values are stored as "True" or "False", which Boolean.Parse in
		''' ResetValues reads back.
		''' </summary>
		Private Sub Apply(ByVal s As Object, ByVal e As EventArgs)
			With SettingsService
				.ReadWrite("Transfers.Downloads.MaxDownloadingSessions", MyMaxDLSes.Value.ToString)
				.ReadWrite("Transfers.Downloads.MaxDownloadingConnections", MyMaxDLCon.Value.ToString)
				.ReadWrite("Transfers.Downloads.MaxQueuedConnections", MyMaxQueuedCon.Value.ToString)
				.ReadWrite("Transfers.Uploads.Speed", MyULSpeed.Value.ToString)
				.ReadWrite("Transfers.Downloads.WWWMultiSourceCount", MyWWWCons.Value.ToString)
				.ReadWrite("Transfers.Uploads.THEX", MyIsTHEX.Checked.ToString)
				.ReadWrite("Transfers.NonG2", MyIsNonG2.Checked.ToString)
				.ReadWrite("Transfers.Downloads.TigerRealTime", MyIsTigerRealTime.Checked.ToString)
			End With
			TransferService.ResetSettings()
			TransferService.MyUploadServer.ResetSettings()
			Hash.Tiger.Tree.ResetSettings()
			ApplyButton.Enabled = False
		End Sub

		''' <summary>
		''' One shared handler for every input, so any edit makes the pending values applicable.
		''' </summary>
		Private Sub Change(ByVal s As Object, ByVal e As EventArgs)
			ApplyButton.Enabled = True
		End Sub

		''' <summary>
		''' Scrolling down by 50 calls Resize(-50), which places the header at Scale.Y(4) minus 50
		''' and moves every chained control up with it.
		''' </summary>
		Private Sub MyScroll_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyScroll.ValueChanged
			Resize(MyScroll.Value * -1)
		End Sub

	End Class
End Namespace
