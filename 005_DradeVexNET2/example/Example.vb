' What a page does with DradeVex.NET2: turns a visitor's search into the WHERE part of a query,
' then marks the search terms in a text.
' Usage: mono Example.exe "search expression" "text"
Module Example

    Sub Main(ByVal Args() As String)
        Dim Search As New DradeVex.NET2.WebSearchControl()
        Search.SearchColumns = "Song_Name, Writer, Lyrics"
        Search.TypeOfSearch = DradeVex.NET2.WebSearchControl.enuTypeOfSearch.Expression
        Console.WriteLine("WHERE" & Search.getWhereClause(Args(0)))

        Dim Terms() As String = Search.getSearchTerms()
        Console.WriteLine("Search terms: " & String.Join(", ", Terms))

        Dim Marker As New DradeVex.NET2.Highlighter()
        Console.WriteLine(Marker.getMarkedText(Args(1), Terms, "<mark>", "</mark>"))
    End Sub

End Module
