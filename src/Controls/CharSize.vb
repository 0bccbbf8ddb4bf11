' Measures text in one font and fits it to pixel widths. Each character is measured once on a
' shared offscreen Graphics and stored in a shared dictionary keyed by font, so every instance for
' the same font fills and reads the same array. A string's size is the sum of its character widths
' and its tallest height; with caching off, whole strings are measured directly. WrapString breaks
' text into lines by words and recurses on the rest, and CollapseString cuts text to a prefix
' ending in "..." that fits.
Imports System.Collections.Specialized

Namespace Controls
	Public Class CharSize
		Private Shared CharSizes As New HybridDictionary
		Private Sizes() As SizeF
		Private Shared offscreenBMP As New Bitmap(10, 10)
		Private Shared offscreenGFX As System.Drawing.Graphics = Graphics.FromImage(offscreenBMP)
		Private pMyFont As Font
		Private Cached As Boolean

		Public Sub New(ByVal MyFont As Font)
			Me.New(MyFont, True)
		End Sub

		Public Sub New(ByVal MyFont As Font, ByVal ShouldCache As Boolean)
			pMyFont = MyFont
			Cached = ShouldCache
			If Cached = True Then
				' The key joins name, size and style with no separator, so "Arial", "10" and
				' "Bold" give "Arial10Bold".
				Dim TheKey As String = MyFont.Name & MyFont.Size.ToString & MyFont.Style.ToString
				If CharSizes.Contains(TheKey) = True Then
					Sizes = CType(CharSizes(TheKey), SizeF())
				Else
					' The array has slots 0 to 255, indexed by AscW of the character. It is stored
					' so later instances with the same key reuse it.
					ReDim Sizes(255)
					CharSizes.Add(TheKey, Sizes)
				End If
			Else
				ReDim Sizes(255)
			End If
		End Sub

		Public Function SizeOf(ByVal S As String) As SizeF
			Dim ReturnF As New SizeF

			If Cached = True Then
				Dim i As Integer

				For i = 0 To S.Length - 1
					Dim GetSize As SizeF = SizeOf(S.Chars(i))
					ReturnF.Width += GetSize.Width
					If GetSize.Height > ReturnF.Height Then
						ReturnF.Height = GetSize.Height
					End If
				Next
			Else
				Return offscreenGFX.MeasureString(S, pMyFont)
			End If

			Return ReturnF
		End Function

		Private Function SizeOf(ByVal C As Char) As SizeF
			If Cached = True Then
				' A character code above the upper bound grows the array. ReDim Preserve makes a
				' new array, so it is stored again under the key for the other instances.
				If Sizes.GetUpperBound(0) < AscW(C) Then
					ReDim Preserve Sizes(AscW(C))
					CharSizes(pMyFont.Name & pMyFont.Size.ToString & pMyFont.Style.ToString) = Sizes
				End If
				' A size of zero in both width and height marks a slot that has not been measured
				' yet.
				If Sizes(AscW(C)).Width = 0 And Sizes(AscW(C)).Height = 0 Then
					Sizes(AscW(C)) = offscreenGFX.MeasureString(C.ToString, pMyFont)
				End If
				Return Sizes(AscW(C))
			Else
				Return offscreenGFX.MeasureString(C.ToString, pMyFont)
			End If
		End Function

		Public Function WrapString(ByVal S As String, ByVal TotalWidth As Integer) As String()
			Return WrapString(S, TotalWidth, TotalWidth)
		End Function

		Public Function WrapString(ByVal S As String, ByVal TotalWidth As Integer, ByVal FirstLineWidth As Integer) As String()
			Dim ssF As SizeF = SizeOf(S)

			If ssF.Width > FirstLineWidth Then
				' This string is too wide to be put on one line...

				' Let's split the words in to a string array...
				Dim Words() As String = S.Split(Nothing)

				Dim Accum As String = ""
				Dim NewAccum As String = ""
				Dim FirstLine As String = ""
				Dim SplitRelay As Boolean = False

				Dim i As Integer
				For i = 0 To Words.GetUpperBound(0)
					' Accum holds the words before word i, so when the loop exits on overflow it
					' is the longest prefix that fits, and i points at the first word left out.
					Accum = NewAccum
					NewAccum &= Words(i)
					If Not (i = Words.GetUpperBound(0)) Then
						NewAccum &= " "
					End If

					ssF = SizeOf(NewAccum)
					If ssF.Width > FirstLineWidth Then
						SplitRelay = True
						Exit For
					End If
				Next

				' Only a first word that overflows alone, with both widths equal, is cut one
				' character at a time until it plus "..." fits, and is then skipped. With unequal
				' widths the first line stays empty.
				If Accum = "" And TotalWidth = FirstLineWidth Then
					' The first item was too long... Split IT...

					Accum = NewAccum
					Do
						ssF = SizeOf(Accum & "...")
						If ssF.Width <= FirstLineWidth Then
							Exit Do
						End If

						Accum = Accum.Substring(0, Accum.Length - 1)
					Loop Until Accum = ""

					Accum &= "..."
					i += 1
				End If

				For x As Integer = i To Words.GetUpperBound(0)
					FirstLine &= Words(x)
					If Not (x = Words.GetUpperBound(0)) Then
						FirstLine &= " "
					End If
				Next

				If FirstLine <> "" Then
					' The remaining words are wrapped with TotalWidth for every line and placed
					' after the first line.
					Dim ScratchArray() As String = WrapString(FirstLine, TotalWidth, TotalWidth)
					Dim FinalArray(ScratchArray.Length) As String

					' Set the first item on the FinalArray to the first line...
					FinalArray(0) = Accum

					Array.Copy(ScratchArray, 0, FinalArray, 1, ScratchArray.Length)

					' Now we compile the final array...

					Return FinalArray
				Else
					Dim FinalArray(0) As String
					FinalArray(0) = Accum

					Return FinalArray
				End If
			Else
				Dim FinalArray(0) As String
				FinalArray(0) = S

				Return FinalArray
			End If
		End Function

		Public Function CollapseString(ByVal S As String, ByVal Width As Integer) As String
			'***NOTE***For more professional/generalized algorithms for dealing with
			' character spacing, please refer to Microsft's article on the subject:
			' http://support.microsoft.com/default.aspx?scid=kb;en-us;307208

			Dim SS As SizeF = SizeOf(S & "...")
			' Estimates the fitting length by proportion: for 20 characters that measure 200 with
			' "..." and a Width of 100, SF is 0.5 and MayFit is 10.
			Dim SF As Single = Width / SS.Width
			Dim MayFit As Integer = Len(S) * SF

			Dim Working As String = Mid(S, 1, MayFit) & "..."
			Dim WorkingOld As String = Working

			SS = SizeOf(Working)
			Dim ShouldContinue As Boolean
			If SS.Width < Width Then
				If MayFit < Len(S) Then
					' Grows one character at a time; Working keeps the previous candidate, which
					' is returned once the new one reaches Width.
					Do
						MayFit += 1
						Working = WorkingOld
						WorkingOld = Mid(S, 1, MayFit) & "..."

						SS = SizeOf(WorkingOld)
						If SS.Width < Width Then ShouldContinue = True Else ShouldContinue = False
					Loop Until ShouldContinue = False Or MayFit >= Len(S)
					Return Working
				Else
					Return S
				End If
			Else
				If Len(Working) > 4 Then
					' Shrinks one character at a time until a candidate fits or is four characters
					' or fewer, then returns that last candidate.
					Do
						MayFit -= 1
						Working = WorkingOld
						WorkingOld = Mid(S, 1, MayFit) & "..."

						SS = SizeOf(WorkingOld)
						If SS.Width < Width Then ShouldContinue = True Else ShouldContinue = False
					Loop Until ShouldContinue = True Or Len(WorkingOld) <= 4

					Return WorkingOld
				Else
					Return ""
				End If
			End If
		End Function

	End Class
End Namespace
