Namespace Library.SQL

	''' <summary>BOTH REGULAR AND SCHEMA QUERIES SHOULD MADE BY OBJECTS OF THIS TYPE.</summary>
	Public Class Query

		' Type of tokens.
		Public Enum TokenTypes
			Inclusive = 0
			Exclusive = 1
		End Enum

		Public Structure TokenStruct
			Dim Type As TokenTypes
			Dim IsCompound As Boolean
			Dim Token As String
		End Structure

		Private Const MinTokenLength As Integer = 3

		Public Tokens() As TokenStruct

		''' <summary>
		''' Default construct. Use this to make a blank Query object and then
		''' create a criteria of tokens by calling MakeTokens.
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Takes a string of words which will become the tokens. Words surrounded
		''' by double qoutes are kept in double quotes and added as a single word
		''' token. Single words are then added as tokens.
		''' </summary>
		''' <param name="TheTextQuery">The string to be tokenized.</param>
		''' <remarks>The Matrix -> {The, Matrix}, "The Matrix" -> {The Matrix},
		''' "The Matrix" Thriller -> {The Matrix, Thriller}.</remarks>
		Public Sub New(ByVal TheTextQuery As String)
			' If there is a null query, then make 0 tokens.
			If TheTextQuery Is Nothing Then
				' A zero-length array rather than Nothing, so callers can loop to Tokens.Length -
				' 1 without a null check.
				ReDim Tokens(-1)
				Exit Sub
			End If

			Call MakeTokens(TheTextQuery)
		End Sub

        Public Sub MakeTokens(ByVal TheTokens As String)
            Dim i As Integer
            Dim m As Integer
            Dim GeneralTokensList As New ArrayList
            Dim GeneralTokensArray() As String
            Dim SpaceTokensArray() As String
            ' Splitting on the double quote puts quoted text at the odd indices. For example, a "b
            ' c" d gives {a , b c,  d}. An unmatched quote leaves the text after it at an odd
            ' index, so that text is also taken as one phrase.
            GeneralTokensArray = TheTokens.Split(New Char() {CType("""", Char)})
            Dim OneToken As Query.TokenStruct
			' Phrases are added before single words, so they come first in Tokens. The processor
			' narrows results in token order. Each is handed on in its quotes, which makes it
			' compound.
			For i = 1 To GeneralTokensArray.Length - 1 Step 2
                OneToken = MakeToken("""" & GeneralTokensArray(i) & """")
                If OneToken.Token <> "" Then
                    GeneralTokensList.Add(OneToken)
                End If
			Next

			For i = 0 To GeneralTokensArray.Length - 1 Step 2
                ' Runs of spaces produce empty strings here. MakeToken turns them into tokens with
                ' no text, and the check below drops them.
                SpaceTokensArray = Split(GeneralTokensArray(i), " ")
                For m = 0 To SpaceTokensArray.Length - 1
                    OneToken = MakeToken(SpaceTokensArray(m))
                    If OneToken.Token <> "" Then
                        GeneralTokensList.Add(OneToken)
                    End If
                Next
			Next
            Me.Tokens = CType(GeneralTokensList.ToArray(GetType(TokenStruct)), TokenStruct())
        End Sub

		Private Function MakeToken(ByVal TheTextToken As String) As TokenStruct
			Dim NewToken As New TokenStruct
			' A leading minus makes the token exclusive. The minus is removed before the length
			' check, so -video becomes the exclusive token video.
			If TheTextToken.StartsWith("-") Then
				NewToken.Type = TokenTypes.Exclusive
				TheTextToken = TheTextToken.Remove(0, 1)
			Else
				NewToken.Type = TokenTypes.Inclusive
			End If

			If TheTextToken.StartsWith("""") And TheTextToken.EndsWith("""") And TheTextToken.Length > 1 Then
				NewToken.IsCompound = True
				TheTextToken = TheTextToken.Remove(0, 1)
				TheTextToken = TheTextToken.Remove(TheTextToken.Length - 1, 1)
			End If

			' Too-short words are returned with Token left as Nothing. Callers compare it to "",
			' which VB treats as equal to Nothing, so the word is dropped. For example, -ab leaves
			' ab, which has 2 characters and is dropped.
			If TheTextToken.Length < MinTokenLength Then Return NewToken

			NewToken.Token = TheTextToken

			Return NewToken
		End Function
	End Class
End Namespace
