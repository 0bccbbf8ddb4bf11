' Forwards every search result handed to this dispatcher straight to listeners through the
' NewSearchResult event; the search-start notification is ignored.
Option Explicit On
Option Strict On

Namespace Transfers.Search

Public Class SearchResultsDLDispatcher
    Inherits SearchResults.ClassSearchResultsDispatcher

    Public Event NewSearchResult(ByVal NewSearchResult As DalbeBex.SearchResults.StructSearchResult)

    Public Overrides Sub SearchStarted()
    End Sub

    Public Overloads Overrides Sub Add(ByVal TheSearchResult As DalbeBex.SearchResults.StructSearchResult)
        RaiseEvent NewSearchResult(TheSearchResult)
    End Sub

End Class

End Namespace
