Imports DalbeBex.DataStructures
Imports DalbeBex.DataStructures.Sets

Namespace Library

	''' <summary>Maps the validated parts of the download and partial files on disk.</summary>
	''' <remarks>Part of DalbeBex's download resume capbilities.</remarks>
	Public Class ValidParts
		Implements ISerializable

		''' <summary>Only holds one copy of each validated part.</summary>
		Private MyValidatedParts As New ASet

		''' <summary>Just constructs a new object of this type.</summary>
		Public Sub New()
		End Sub

		''' <summary>Constructs a new object of this type and populates it with the
		''' data from a stream (e.g. FileStream) thorugh its Deserialize() method.</summary>
		Public Sub New(ByVal FileObjStream As IO.Stream)
			Deserialize(FileObjStream)
		End Sub

		''' <summary>Returns true if the file has ranges of data that are valid.</summary>
		Public Function IsAnyAvailable() As Boolean
			SyncLock Me
				' True when at least one range is stored.
				Return Not (MyValidatedParts.SetRanges.Count = 0)
			End SyncLock
		End Function

		Public Sub AddToValidated(ByVal ThePart As SetRange)
			SyncLock Me
				' Make temp set with the artbitray ranges.
				Dim NewValidPArt As New ASet
				' The part is wrapped in a one-range set so it can go through Union. The stored
				' set is then replaced by the result.
				NewValidPArt.SetRanges.Add(ThePart)
				' Union it with the MyValidatedParts to add it in.
				MyValidatedParts = MyValidatedParts.Union(NewValidPArt)
			End SyncLock
		End Sub

		''' <summary>Returns the intersection of TheRange with MyValidatedParts or
		''' Nothing if neither part of TheRange "intersects" a Valid part.</summary>
		''' <param name="TheRange">The range to check against the MyValidatedParts</param>
		Public Function GetValidatedIn(ByVal TheRange As SetRange) As SetRange
			SyncLock Me
				' Make temp Aset with TheRange in it
				Dim TempSet As New ASet
				TempSet.SetRanges.Add(TheRange)

				' Get the intersection of MyValidatedParts and TempSet
				Dim TheValidatedASet As ASet = MyValidatedParts.Intersection(TempSet)

				' Return the requested value from whatever the TheValidatedASet gives
				If TheValidatedASet.SetRanges.Count = 0 Then
					Return Nothing
				Else
					' Only the first range of the intersection is returned. Any further ranges it
					' holds are dropped.
					Dim ValidatedRange As SetRange = CType(TheValidatedASet.SetRanges.Item(0), SetRange)
					Return ValidatedRange
				End If
			End SyncLock
		End Function

		''' <summary>Gets a string of valid parts (e.g. bytes 0-14,20-34).</summary>
		Public Function GetX_Available_Ranges() As String
			SyncLock Me
				If MyValidatedParts.SetRanges.Count = 0 Then
					' With no ranges the result is empty, so the bytes prefix only appears when at
					' least one range exists.
					Return ""
				End If

				Dim TheString As New System.Text.StringBuilder
				TheString.Append("bytes ")
				Dim i As Integer
				For i = 0 To MyValidatedParts.SetRanges.Count - 1
					Dim TheValidPart As SetRange = CType(MyValidatedParts.SetRanges.Item(i), SetRange)
					' Ranges are inclusive at both ends. For example, stored ranges 0-14 and 20-34
					' give bytes 0-14,20-34,, and the trailing comma is removed below.
					TheString.Append(TheValidPart.Low.ToString + "-" + TheValidPart.High.ToString + ",")
				Next
				' Remove the last character which is a comma after the last part.
				TheString.Remove(TheString.Length - 1, 1)
				Return TheString.ToString
			End SyncLock
		End Function

		''' <summary>Returns this class's object's SyncRoot object.</summary>
		Public Function SyncRoot() As Object
			' This is the same object the methods here lock. A caller can SyncLock it to keep
			' several calls consistent with each other.
			Return Me
		End Function

        Public Function GetASet() As ASet
            ' Returns the stored set itself, taken outside the lock.
            Return MyValidatedParts
        End Function

        ''' <summary>Deserializes the object from a stream.</summary>
        Public Sub Deserialize(ByVal FileObjStream As IO.Stream) Implements ISerializable.Deserialize
            ' The format is an Int32 count followed by Low and High as Int64 pairs, matching
            ' Serialize. Ranges are appended as read, without Union and without locking.
            Dim br As New IO.BinaryReader(FileObjStream)
            ' since version 0.3
            Dim Count As Integer = br.ReadInt32
            Dim i As Integer
            For i = 0 To Count - 1
                Dim Low As Long = br.ReadInt64
                Dim High As Long = br.ReadInt64()
                Dim TheNewSetRange As New SetRange(Low, High)
                MyValidatedParts.SetRanges.Add(TheNewSetRange)
            Next
        End Sub

        ''' <summary>Serializes the object to a stream.</summary>
        Public Sub Serialize(ByVal FileObjStream As IO.Stream) Implements ISerializable.Serialize
            SyncLock Me
                Dim bw As New IO.BinaryWriter(FileObjStream)
                ' No need to Write TYPE b/c ValidParts has only version 1.
                bw.Write(MyValidatedParts.SetRanges.Count)
                Dim i As Integer
                For i = 0 To MyValidatedParts.SetRanges.Count - 1
                    Dim ThePartNeedsToSave As SetRange = CType(MyValidatedParts.SetRanges.Item(i), SetRange)
                    bw.Write(ThePartNeedsToSave.Low)
                    bw.Write(ThePartNeedsToSave.High)
                Next
            End SyncLock
        End Sub

        ''' <summary>Returns the length of the file without how many bytes are empty.
        ''' </summary>
        Public ReadOnly Property Length() As Integer
            Get
                SyncLock Me
                    Dim i As Integer
                    Dim SubTotal As Integer
                    Dim TheRange As SetRange
                    For i = 0 To MyValidatedParts.SetRanges.Count - 1
                        TheRange = CType(MyValidatedParts.SetRanges.Item(i), SetRange)
                        ' Ranges are inclusive, so 0-14 counts 15 bytes. CInt throws
                        ' OverflowException for a single range longer than Integer.MaxValue.
                        SubTotal += CInt(TheRange.High - TheRange.Low + 1)
                    Next
                    Return SubTotal
                End SyncLock
            End Get
        End Property

    End Class

End Namespace
