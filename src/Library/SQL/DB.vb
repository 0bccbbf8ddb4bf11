#If Not _SILVERLIGHT

Namespace Library.SQL

    ''' <summary>
    ''' Inverted index from lower-cased, trimmed keyword to an ArrayList of the File objects indexed
    ''' under it. Each file appears at most once per keyword. A key exists only while its list has
    ''' at least one file.
    ''' </summary>
    Public Class DB

        Private MyHash As New Hashtable

        Public Sub New()

            ' The wrapper makes single calls thread-safe, but check-then-act sequences still need
            ' SyncLock on SyncRoot, as every method below uses.
            MyHash = Hashtable.Synchronized(MyHash)

        End Sub

#Region "Database Specific"

        ''' <summary>
        ''' Schema fields whose values TokenizeSchema indexes and compound GetResults searches. Both
        ''' read this one list, so adding a field changes both what is indexed and what a compound
        ''' search accepts.
        ''' </summary>
        Private Shared UseSchemaNames() As String = {"abstract", _
            "album", _
            "artist", _
            "ASIN", _
            "author", _
            "CDDBID", _
            "collector", _
            "comments", _
            "company", _
            "description", _
            "director", _
            "distributer", _
            "fileDescription", _
            "initials", _
            "ISBN", _
            "keywords", _
            "label", _
            "releasegroup", _
            "releaseNotes", _
            "originalFileName", _
            "producer", _
            "publisher", _
            "realdescription", _
            "series", _
            "stars", _
            "studio", _
            "subject", _
            "title"}

        Public Sub AddFileName(ByVal TheFile As File)

            ' Add all the file's name tokens
            Dim Tokens() As String = TokenizeFileName(TheFile)
            For Counter As Integer = 0 To Tokens.Length - 1

                ' Split yields empty strings between adjacent separators. Skipping them keeps
                ' empty keywords out of the index.
                If Tokens(Counter) <> "" Then

                    AddKeyword(Tokens(Counter), TheFile)

                End If ' != ""

            Next ' Counter

        End Sub

        ''' <summary>
        ''' Tokens are re-derived from the current FileName. Call this while the name still matches
        ''' what AddFileName saw, or the old keywords stay indexed.
        ''' </summary>
        Public Sub RemoveFileName(ByVal TheFile As File)

            ' Remove all the file's name tokens
            Dim Tokens() As String = TokenizeFileName(TheFile)
            For Counter As Integer = 0 To Tokens.Length - 1

                If Tokens(Counter) <> "" Then

                    RemoveKeyword(Tokens(Counter), TheFile)

                End If ' != ""

            Next ' Counter

        End Sub

        Public Sub AddSchema(ByVal TheFile As File, ByVal TheSchema As Schema.Schema)

            ' Adds all the file's schema values
            Dim Tokens() As String = TokenizeSchema(TheSchema)

            For Counter As Integer = 0 To Tokens.Length - 1

                If Tokens(Counter) <> "" Then

                    AddKeyword(Tokens(Counter), TheFile)

                End If ' != ""

            Next ' Counter

        End Sub

        ''' <summary>
        ''' Keywords are matched by value. Pass a schema holding the same values that were added, or
        ''' stale keywords remain.
        ''' </summary>
        Public Sub RemoveSchema(ByVal TheFile As File, ByVal TheSchema As Schema.Schema)

            ' Remove all the file's schema values
            Dim Tokens() As String = TokenizeSchema(TheSchema)

            For Counter As Integer = 0 To Tokens.Length - 1

                If Tokens(Counter) <> "" Then

                    RemoveKeyword(Tokens(Counter), TheFile)

                End If ' != ""

            Next ' Counter

        End Sub

        Public Sub AddURNs(ByVal TheFile As File, ByVal TheURN As URN)

            ' Add all the file's URN tokens
            Dim Tokens() As String = TokenizeURNs(TheURN)

            For Counter As Integer = 0 To Tokens.Length - 1

                If Tokens(Counter) <> "" Then

                    AddKeyword(Tokens(Counter), TheFile)

                End If ' != ""

            Next ' Counter

        End Sub

        Public Sub RemoveURNs(ByVal TheFile As File, ByVal TheURN As URN)

            ' Remove all the file's URNs tokens
            Dim Tokens() As String = TokenizeURNs(TheURN)

            For Counter As Integer = 0 To Tokens.Length - 1

                If Tokens(Counter) <> "" Then

                    RemoveKeyword(Tokens(Counter), TheFile)

                End If ' != ""

            Next ' Counter

        End Sub

        ''' <summary>
        ''' Returns a copy of the files indexed under the keyword. With IsCompound set, each file
        ''' must also contain the keyword in its name or a listed schema field.
        ''' </summary>
        Public Function GetResults(ByVal TheKeyword As String, ByVal IsCompound As Boolean) As ArrayList

            ' Normalise the same way AddKeyword does, or the lookup misses stored keys.
            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            ' A phrase is never a keyword itself: it is looked up by its first word, and the
            ' compound test below keeps only the files holding the whole phrase.
            Dim TheKey As String = TheKeyword
            If IsCompound Then TheKey = TheKeyword.Split(TokenSeparators)(0)

            ' We don't need to synchronize the ACTUAL search, just based on the Hashtable
            SyncLock MyHash.SyncRoot

                Dim Results As ArrayList
                If MyHash.Contains(TheKey) Then

                    Results = DirectCast(MyHash(TheKey), ArrayList)
                    ' Clone gives the caller its own list, so removals here or by the caller never
                    ' touch the index. The File objects themselves are shared.
                    Results = DirectCast(Results.Clone, ArrayList)

                Else ' No results

                    ' Nothing means the keyword is not indexed at all. After compound filtering,
                    ' an empty list can be returned instead.
                    Return Nothing

                End If ' MyHash.Contains(TheKeyword)

                ' If we aren't searching compound, no need to analyze
                If Not IsCompound Then

                    Return Results

                End If ' Not IsCompound

                ' If we are searching for compounded values, make sure that they really
                ' exist in the result filename OR someplace in the schema
                Dim Counter As Integer
                ' Walk backwards so RemoveAt does not shift entries not yet visited.
                For Counter = Results.Count - 1 To 0 Step -1

                    ' A file stays only if the keyword occurs, case-insensitively, in its name
                    ' with extension and without directory, or in one of the UseSchemaNames
                    ' fields.
                    If System.IO.Path.GetFileName(CType(Results(Counter), File).FileName). _
                        ToLower.IndexOf(TheKeyword) = -1 Then

                        ' Check to see if the schema actually contains what we were looking for
                        If CType(Results(Counter), File).Schema IsNot Nothing Then

                            Dim InnerCounter As Integer
                            Dim Found As Boolean = False

                            ' A field the schema does not hold reads as "".
                            For InnerCounter = 0 To UseSchemaNames.Length - 1

                                If (CType(Results(Counter), File).Schema. _
                                    GetValue(UseSchemaNames(InnerCounter)) & "").ToLower.IndexOf(TheKeyword) <> -1 Then

                                    Found = True
                                    Exit For

                                End If ' IndexOf()

                            Next ' Inner Counter

                            If Not Found Then

                                Results.RemoveAt(Counter)

                            End If ' Not Found

                        Else ' Not In Schema

                            Results.RemoveAt(Counter)

                        End If ' Nothing

                    End If ' IndexOf()

                Next ' Counter

                Return Results

            End SyncLock

        End Function

        ''' <summary>
        ''' Narrows an earlier result set to the files found for the keyword that are also in
        ''' Results. Returns Nothing if none remain. GetResults takes the same lock again on this
        ''' thread, which SyncLock allows.
        ''' </summary>
        Public Function GetResultsIn(ByVal TheKeyword As String, ByVal Results As ArrayList, _
            ByVal IsCompound As Boolean) As ArrayList

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            ' We don't need to synchronize the ACTUAL search, just based on the Hashtable
            SyncLock MyHash.SyncRoot

                ' Get all the results for this keyword
                Dim SearchResults As ArrayList = GetResults(TheKeyword, IsCompound)
                If SearchResults Is Nothing Then

                    Return Nothing

                End If ' Nothing

                ' Only take files from SearchResults that are in Results
                ' as well
                For SearchCounter As Integer = SearchResults.Count - 1 To 0 Step -1

                    ' Check if this particular result is in our current results
                    Dim IsIn As Boolean = False
                    For Counter As Integer = 0 To Results.Count - 1

                        ' Membership is by reference identity, not Equals, so an equal but
                        ' distinct File does not count. Cost grows with the product of both list
                        ' sizes.
                        If SearchResults(SearchCounter) Is Results(Counter) Then

                            IsIn = True

                        End If ' Is

                    Next ' Counter

                    ' Not in Results? Toss
                    If Not IsIn Then

                        SearchResults.RemoveAt(SearchCounter)

                    End If ' Not IsIn

                Next ' SearchCounter

                ' If we threw out all of them...
                If SearchResults.Count = 0 Then

                    ' Unlike GetResults, an empty result is reported as Nothing.
                    Return Nothing

                End If ' No more

                Return SearchResults

            End SyncLock

        End Function

        ''' <summary>
        ''' Excludes files by removing from Results, in place, every file found for the keyword. The
        ''' caller's list is modified and returned as the same instance, or Nothing if it ends up
        ''' empty.
        ''' </summary>
        Public Function GetResultsNotIn(ByVal TheKeyword As String, ByVal Results As ArrayList, _
            ByVal IsCompound As Boolean) As ArrayList

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            ' We don't need to synchronize the ACTUAL search, just based on the Hashtable
            SyncLock MyHash.SyncRoot

                ' Get all the results for this keyword
                Dim SearchResults As ArrayList = GetResults(TheKeyword, IsCompound)
                If SearchResults Is Nothing Then

                    ' No file matches the keyword, so nothing is excluded and Results comes back
                    ' untouched.
                    Return Results

                End If ' Nothing

                ' Only keep files from Results that are not in SearchResults
                For SearchCounter As Integer = Results.Count - 1 To 0 Step -1

                    ' Check if this particular result is in the search results
                    Dim IsIn As Boolean = False
                    For Counter As Integer = 0 To SearchResults.Count - 1

                        If SearchResults(Counter) Is Results(SearchCounter) Then

                            IsIn = True

                        End If ' Is

                    Next ' Counter

                    ' In Results? Toss
                    If IsIn Then

                        Results.RemoveAt(SearchCounter)

                    End If ' IsIn

                Next ' SearchCounter

                ' If we kept all of them (aka, didn't find anything not in results)
                If Results.Count = 0 Then

                    Return Nothing

                End If ' No missing

                Return Results

            End SyncLock

        End Function

        ''' <summary>
        ''' Starts from the files indexed under the keyword. Keeps only those whose schema type
        ''' equals TheSchemaType and whose TheFieldName value contains the keyword,
        ''' case-insensitively. The keyword must itself be an indexed token, or Nothing is returned.
        ''' The list may also come back empty.
        ''' </summary>
        Public Function GetSchemaResults(ByVal TheSchemaType As String, ByVal TheFieldName As String, ByVal TheKeyword As String, ByVal IsCompound As Boolean) As System.Collections.ArrayList

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            ' We don't need to synchronize the ACTUAL search, just based on the Hashtable
            SyncLock MyHash.SyncRoot

                ' Make a copy
                Dim Results As ArrayList
                If MyHash.Contains(TheKeyword) Then

                    Results = DirectCast(MyHash(TheKeyword), ArrayList)
                    Results = DirectCast(Results.Clone, ArrayList)

                Else ' No results

                    Return Nothing

                End If ' MyHash.Contains(TheKeyword)

                For Counter As Integer = Results.Count - 1 To 0 Step -1

                    Dim CurrentFile As File = CType(Results(Counter), File)

                    If CurrentFile.Schema IsNot Nothing Then

                        If CurrentFile.Schema.SchemaType = TheSchemaType Then

                            Dim Values As String = CurrentFile.Schema.GetValue(TheFieldName)
                            ' A schema without this field drops the file rather than matching it.
                            If Values IsNot Nothing Then

                                Values = Values.ToLower

                                If Values.IndexOf(TheKeyword) = -1 Then

                                    Results.RemoveAt(Counter)

                                End If ' IndexOf()

                            Else ' Doesn't that field

                                Results.RemoveAt(Counter)

                            End If ' Nothing

                        Else ' The wrong namespace

                            Results.RemoveAt(Counter)

                        End If ' Namespace

                    Else ' No schema

                        Results.RemoveAt(Counter)

                    End If ' Not Nothing

                Next ' Counter

                Return Results

            End SyncLock

        End Function

        ''' <summary>
        ''' Same intersection as GetResultsIn, over the schema-restricted search.
        ''' </summary>
        Public Function GetSchemaResultsIn(ByVal TheSchemaType As String, ByVal TheFieldName As String, ByVal TheKeyword As String, ByVal Results As System.Collections.ArrayList, ByVal IsCompound As Boolean) As System.Collections.ArrayList

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            ' We don't need to synchronize the ACTUAL search, just based on the Hashtable
            SyncLock MyHash.SyncRoot

                ' Get all the results for this keyword
                Dim SearchResults As ArrayList = GetSchemaResults(TheSchemaType, TheFieldName, TheKeyword, IsCompound)
                If SearchResults Is Nothing Then

                    Return Nothing

                End If ' Nothing

                ' Only take files from SearchResults that are in Results
                ' as well
                For SearchCounter As Integer = SearchResults.Count - 1 To 0 Step -1

                    ' Check if this particular result is in our current results
                    Dim IsIn As Boolean = False
                    For Counter As Integer = 0 To Results.Count - 1

                        If SearchResults(SearchCounter) Is Results(Counter) Then

                            IsIn = True

                        End If ' Is

                    Next ' Counter

                    ' Not in Results? Toss
                    If Not IsIn Then

                        SearchResults.RemoveAt(SearchCounter)

                    End If ' Not IsIn

                Next ' SearchCounter

                ' If we threw out all of them...
                If SearchResults.Count = 0 Then

                    Return Nothing

                End If ' No more

                Return SearchResults

            End SyncLock

        End Function

        ''' <summary>
        ''' Same in-place exclusion as GetResultsNotIn, over the schema-restricted search. The
        ''' caller's Results is modified.
        ''' </summary>
        Public Function GetSchemaResultsNotIn(ByVal TheSchemaType As String, ByVal TheFieldName As String, ByVal TheKeyword As String, ByVal Results As System.Collections.ArrayList, ByVal IsCompound As Boolean) As System.Collections.ArrayList

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            ' We don't need to synchronize the ACTUAL search, just based on the Hashtable
            SyncLock MyHash.SyncRoot

                ' Get all the results for this keyword
                Dim SearchResults As ArrayList = GetSchemaResults(TheSchemaType, TheFieldName, TheKeyword, IsCompound)
                If SearchResults Is Nothing Then

                    Return Results

                End If ' Nothing

                ' Only keep files from Results that are not in SearchResults
                For SearchCounter As Integer = Results.Count - 1 To 0 Step -1

                    ' Check if this particular result is in the search results
                    Dim IsIn As Boolean = False
                    For Counter As Integer = 0 To SearchResults.Count - 1

                        If SearchResults(Counter) Is Results(SearchCounter) Then

                            IsIn = True

                        End If ' Is

                    Next ' Counter

                    ' In Results? Toss
                    If IsIn Then

                        Results.RemoveAt(SearchCounter)

                    End If ' IsIn

                Next ' SearchCounter

                ' If we kept all of them (aka, didn't find anything not in results)
                If Results.Count = 0 Then

                    Return Nothing

                End If ' No missing

                Return Results

            End SyncLock

        End Function

        ''' <summary>
        ''' Records TheFile under the normalised keyword. Repeating the same pair changes nothing.
        ''' </summary>
        Private Sub AddKeyword(ByVal TheKeyword As String, ByVal TheFile As File)

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            SyncLock MyHash.SyncRoot

                Dim Results As ArrayList

                If MyHash.Contains(TheKeyword) Then

                    Results = DirectCast(MyHash(TheKeyword), ArrayList)

                    ' Keeping one entry per file lets RemoveKeyword rely on a single Remove.
                    If Not Results.Contains(TheFile) Then

                        ' Add the new result
                        Results.Add(TheFile)

                    End If ' Not contains

                Else ' Doesn't contain

                    ' Add the first result
                    Results = New ArrayList(1)
                    Results.Add(TheFile)
                    ' The QHT hears about a keyword only when it first appears. RemoveKeyword
                    ' tells it when the last file leaves, so the two calls stay paired per
                    ' keyword.
                    MyHash.Add(TheKeyword, Results)

                    ' Add to the QHT Manager
                    NetworkCore.QHTManager.Add(TheKeyword)

                End If ' MyHash.Contains(TheKeyword)

            End SyncLock

        End Sub

        ''' <summary>
        ''' Undoes AddKeyword. An unknown keyword, or a file not listed under it, is ignored.
        ''' </summary>
        Private Sub RemoveKeyword(ByVal TheKeyword As String, ByVal TheFile As File)

            TheKeyword = TheKeyword.ToLower
            TheKeyword = TheKeyword.Trim

            SyncLock MyHash.SyncRoot

                ' Get the results for this keyword
                Dim Results As ArrayList

                If MyHash.ContainsKey(TheKeyword) Then

                    Results = DirectCast(MyHash(TheKeyword), ArrayList)

                    ' Remove the result
                    Results.Remove(TheFile)

                    ' If we ran completely out of files with this keyword, remove the keyword
                    If Results.Count = 0 Then

                        ' Remove from QHT
                        NetworkCore.QHTManager.Remove(TheKeyword)

                        ' Remove from the Hash
                        MyHash.Remove(TheKeyword)

                    End If ' Count = 0

                End If ' ContainsKey()

            End SyncLock

        End Sub

        ''' <summary>
        ''' Keywords from the file name: its pieces without the extension, plus the last piece with
        ''' the extension.
        ''' </summary>
        Private Function TokenizeFileName(ByVal TheFile As File) As String()

            ' Create a holder for all the tokens
            Dim Tokens As New ArrayList

            ' Add the name of the file
            Dim Filename As String = System.IO.Path.GetFileNameWithoutExtension(TheFile.FileName)

            ' Set the string tokenizer to the filename
            Dim Temp() As String = Filename.Split(TokenSeparators)

            ' Add the tokens
            Tokens.AddRange(Temp)

            ' Add the filename with extension
            Dim Extension As String = System.IO.Path.GetExtension(TheFile.FileName)
            ' Also index the last piece joined to the extension. A name split into "My" and "Song"
            ' with extension ".mp3" yields "My", "Song" and "Song.mp3". Split always returns at
            ' least one element, so this index is valid. A name ending in a separator gives an
            ' empty last piece, and the extension alone becomes a keyword.
            Tokens.Add(Temp(Temp.Length - 1) & Extension)

            ' Return
            Return DirectCast(Tokens.ToArray(Type.GetType("System.String")), String())

        End Function

        ''' <summary>
        ''' Nothing yields an empty array. Only UseSchemaNames fields are read, and fields returning
        ''' Nothing are skipped.
        ''' </summary>
        Private Function TokenizeSchema(ByVal TheSchema As Schema.Schema) As String()

            ' Create a holder for all the tokens
            Dim Tokens As New ArrayList

            ' Add to the database
            If TheSchema IsNot Nothing Then

                ' Add the schema
                For Counter As Integer = 0 To UseSchemaNames.Length - 1

                    ' Get the schema
                    Dim Schema As String = TheSchema.GetValue(UseSchemaNames(Counter))

                    ' Use all the values from it
                    If Schema IsNot Nothing Then

                        ' Add the strings
                        Tokens.AddRange(Schema.Split(TokenSeparators))

                    End If

                Next ' For Counter

            End If ' Schema IsNot Nothing

            Return DirectCast(Tokens.ToArray(Type.GetType("System.String")), String())

        End Function

        ''' <summary>
        ''' The whole URN text becomes one keyword, not split. Nothing gives an empty array.
        ''' </summary>
        Private Function TokenizeURNs(ByVal TheURN As URN) As String()

            ' Create a holder for all the tokens
            Dim Tokens As New ArrayList

            ' Add to the database
            If TheURN IsNot Nothing Then

                ' Add the urn
                Tokens.Add(TheURN.ToString)

            End If ' TheURN

            Return DirectCast(Tokens.ToArray(Type.GetType("System.String")), String())

        End Function

        ''' <summary>
        ''' Calls compile away unless the DebugSQLDB symbol is defined.
        ''' </summary>
        <Conditional("DebugSQLDB")> _
        Private Sub DebugWrite(ByVal Text As String)

            DebugService.Write("SQL.DB", Text, False)

        End Sub

#End Region

    End Class

End Namespace
#End If
