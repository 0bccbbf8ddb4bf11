Namespace Library.SQL

	''' <summary>
	''' Processes general and schema queries against a DB.
	''' </summary>
	Public Class Processor

		Private MyDB As DB

		Public Sub New(ByVal TheDB As DB)
			MyDB = TheDB
		End Sub

        ''' <summary>
        ''' Calls methods to process each part of the query and returns the results.
        ''' </summary>
        ''' <param name="TheSchemaType">Just a string like Audio, Image, or Video</param>
        Public Function ProcessQuery(ByVal TheGeneralQ As Query, ByVal TheSchemaType As String, ByVal TheSchemaQ As Collections.Specialized.ListDictionary) As File()
			' Nothing means no inclusive token has been looked up yet. This differs from an empty
			' list, which means a lookup matched nothing.
			Dim QResults As ArrayList = Nothing
            Dim ExtraQueue As New Queue

            ' Go through TheGeneralQuery.Tokens and process them in order until you
            ' run out of results. Store all the tokens that are exclusive into a Queue
            ' for later processing. Exclusive tokens may be returned later, but
            ' have to be !later! in the query. (e.g. Xanadu Sigur Ros somesite.com -video)
            If TheGeneralQ IsNot Nothing Then
                Dim j As Integer
                ' The first inclusive token searches the whole DB. Each later inclusive token only
                ' filters the previous results. The loop stops as soon as nothing is left.
                For j = 0 To TheGeneralQ.Tokens.Length - 1
                    If TheGeneralQ.Tokens(j).Type = Query.TokenTypes.Inclusive Then
                        If QResults Is Nothing Then
                            QResults = MyDB.GetResults(TheGeneralQ.Tokens(j).Token, TheGeneralQ.Tokens(j).IsCompound)
                            If QResults Is Nothing Then
                                Exit For
                            ElseIf QResults.Count = 0 Then
                                Exit For
                            End If
                        Else
                            QResults = MyDB.GetResultsIn(TheGeneralQ.Tokens(j).Token, QResults, TheGeneralQ.Tokens(j).IsCompound)
                            If QResults Is Nothing OrElse QResults.Count = 0 Then
                                Exit For
                            End If
                        End If
                    Else
                        ' Exclusive tokens are held back so they only ever remove items from
                        ' inclusive results. A query with only exclusive tokens leaves QResults as
                        ' Nothing and ends with Nothing.
                        ExtraQueue.Enqueue(TheGeneralQ.Tokens(j))
                    End If
                Next

                If QResults IsNot Nothing AndAlso QResults.Count <> 0 Then
                    ' Process the queue by going through the exclusive queue items.
                    ' Stop processing if there are no results.
                    Dim TheToken As Query.TokenStruct
                    Do While ExtraQueue.Count <> 0
                        TheToken = CType(ExtraQueue.Dequeue(), Query.TokenStruct)
                        QResults = MyDB.GetResultsNotIn(TheToken.Token, QResults, TheToken.IsCompound)
                        If QResults Is Nothing OrElse QResults.Count = 0 Then Exit Do
                    Loop

                    ' For SchemaType searching, if TheSchemaQ is "" then search all
                    ' files for the SchemaType. Otherwise, search for the TheSchemaQ
                    ' tokens in that schema's names.
                    If TheSchemaType IsNot Nothing Then
                        ' TheSchemaQ must not be Nothing whenever TheSchemaType is set. SQL.Search
                        ' passes both or neither.
                        If TheSchemaQ.Count > 0 Then
                            ' A SchemaQ was passed. Return a list of files matching the
                            ' all the schema requirements.
                            Dim SchematicMatches As ArrayList = ProcessSchemaQ(TheSchemaType, TheSchemaQ)
                            If SchematicMatches Is Nothing Then
                                QResults = Nothing
                            Else
                                ' The loop walks backwards so RemoveAt does not shift items that
                                ' have not been visited yet. The effect is to keep only the
                                ' results also found by the schema search.
                                For j = QResults.Count - 1 To 0 Step -1
                                    If Not SchematicMatches.Contains(QResults.Item(j)) Then
                                        QResults.RemoveAt(j)
                                    End If
                                Next
                            End If
                        Else
                            ' TheSchemaQ == "" the search is for all the file with schemas
                            ' matching TheSchemaType.
                            Dim TheFile As DalbeBex.Library.File
                            For j = QResults.Count - 1 To 0 Step -1
                                TheFile = CType(QResults.Item(j), DalbeBex.Library.File)
                                ' Files without a schema are kept. Only files whose schema type
                                ' differs are removed.
                                If TheFile.Schema IsNot Nothing Then
                                    If TheFile.Schema.SchemaType <> TheSchemaType Then QResults.RemoveAt(j)
                                End If
                                ' Just keep the files without Schemas in the QResults
                            Next
                        End If
                    End If
                End If
            ElseIf TheGeneralQ Is Nothing And TheSchemaQ IsNot Nothing Then
                ' Do only Schema Query
                QResults = ProcessSchemaQ(TheSchemaType, TheSchemaQ)
            Else
                ' Both queries are null. Just quickly return some nulls.
                Return Nothing
            End If

            ' An empty result returns Nothing, never a zero-length array, so callers must check
            ' for Nothing.
            If QResults Is Nothing OrElse QResults.Count = 0 Then Return Nothing
            ' The type name must be the full name of File. ToArray needs that element type for the
            ' cast to File() to succeed.
            Return CType(QResults.ToArray(System.Type.GetType("DalbeBex.Library.File")), DalbeBex.Library.File())
        End Function

        ''' <summary>
        ''' Every schema item must match (AND across items). SchemaItemMatches carries over from one
        ''' item to the next, so the second item's tokens filter the first item's matches. It
        ''' returns Nothing if TheSchemaQ is empty or the first item has no inclusive token.
        ''' </summary>
        Private Function ProcessSchemaQ(ByVal TheSchemaType As String, ByVal TheSchemaQ As Collections.Specialized.ListDictionary) As ArrayList
            Dim SchemaItemMatches As ArrayList = Nothing
            Dim i As Integer
            Dim TheCurrentSchemaQuery As Query
            Dim TheCurrentSchemaItemName As String
            Dim SchemaQEnumerator As IDictionaryEnumerator = TheSchemaQ.GetEnumerator
            Dim ExtraQueue As New Queue
            Do While SchemaQEnumerator.MoveNext
                ' Map the names to files
                TheCurrentSchemaItemName = CType(SchemaQEnumerator.Key, String)
                TheCurrentSchemaQuery = CType(SchemaQEnumerator.Value, Query)
                ' The queue is cleared so one item's exclusive tokens are never applied under the
                ' next item's name.
                ExtraQueue.Clear()
                For i = 0 To TheCurrentSchemaQuery.Tokens.Length - 1
                    If TheCurrentSchemaQuery.Tokens(i).Type = Query.TokenTypes.Inclusive Then
                        If SchemaItemMatches Is Nothing Then
                            SchemaItemMatches = MyDB.GetSchemaResults(TheSchemaType, TheCurrentSchemaItemName, TheCurrentSchemaQuery.Tokens(i).Token, TheCurrentSchemaQuery.Tokens(i).IsCompound)
                            If SchemaItemMatches Is Nothing Then
                                Exit For
                            ElseIf SchemaItemMatches.Count = 0 Then
                                Exit For
                            End If
                        Else
                            SchemaItemMatches = MyDB.GetSchemaResultsIn(TheSchemaType, TheCurrentSchemaItemName, TheCurrentSchemaQuery.Tokens(i).Token, SchemaItemMatches, TheCurrentSchemaQuery.Tokens(i).IsCompound)
                            If SchemaItemMatches Is Nothing OrElse SchemaItemMatches.Count = 0 Then
                                Exit For
                            End If
                        End If
                    Else
                        ExtraQueue.Enqueue(TheCurrentSchemaQuery.Tokens(i))
                    End If
                Next
                If SchemaItemMatches IsNot Nothing AndAlso SchemaItemMatches.Count > 0 Then
                    ' Process the exclusive tokens in the ExtraQueue
                    ' Stop processing if there are no results.
                    Dim TheToken As Query.TokenStruct

                    Do While ExtraQueue.Count <> 0
                        TheToken = CType(ExtraQueue.Dequeue(), Query.TokenStruct)
                        SchemaItemMatches = MyDB.GetSchemaResultsNotIn(TheSchemaType, TheCurrentSchemaItemName, TheToken.Token, SchemaItemMatches, TheToken.IsCompound)
                        If SchemaItemMatches Is Nothing OrElse SchemaItemMatches.Count = 0 Then Exit Do
                    Loop
                End If
                ' An item that leaves nothing ends the whole search. The Nothing or empty list is
                ' returned as it stands.
                If SchemaItemMatches Is Nothing OrElse SchemaItemMatches.Count = 0 Then
                    ' If SchemaItemMatches is empty for even one SchemaItemName
                    ' then the Queries fails and we jump out of the loop.
                    Exit Do
                End If
            Loop
            Return SchemaItemMatches
        End Function

	End Class

End Namespace
