Imports System.Text.RegularExpressions
Imports DradeVex.NET2
Imports W = DradeVex.NET2.WebSearchControl

' DradeVex.NET2 (005 and 001): WebSearchControl and Highlighter, whose licence checks pass by their built-in values.
Public Class NET2SearchTests

    Private Shared Function NewSearch(ByVal Columns As String) As WebSearchControl
        Dim Search As New WebSearchControl()
        Search.SearchColumns = Columns
        Return Search
    End Function

    ' The WHERE clause with its runs of white space folded.
    Private Shared Function Clause(ByVal Search As WebSearchControl, ByVal Expression As String) As String
        ' Folding and trimming lets the expected clauses ignore the generator's own spacing.
        Return Regex.Replace(Search.getWhereClause(Expression), "\s+", " ").Trim()
    End Function

    <Fact>
    Public Sub WhereClauseOfTheBoxTextAndItsSearchTerms()
        Dim Search As WebSearchControl = NewSearch("Song_Name, Lyrics")
        ' getWhereClause with no argument reads this Text.
        Search.Text = "Rain dust" & vbCrLf & "rain"
        ' Compared unfolded: each term keeps its case and repeats appear. Terms are joined with
        ' AND inside a column, and columns with OR.
        Assert.Equal(" (  song_name LIKE '%Rain%' AND song_name LIKE '%dust%' AND song_name LIKE '%rain%' )  OR  (  lyrics LIKE '%Rain%' AND lyrics LIKE '%dust%' AND lyrics LIKE '%rain%' ) ", Search.getWhereClause())
        ' The term list is lowercased with duplicates dropped, so "Rain" and "rain" give one term.
        Assert.Equal(New String() {"rain", "dust"}, Search.getSearchTerms())
        ' The terms string joins the terms with Chr(13).
        Assert.Equal("rain" & Chr(13) & "dust", Search.getSearchTermsString())
        Assert.Equal(2, Search.getSearchTermsArray().Count)
    End Sub

    <Theory>
    <InlineData(W.enuTypeOfSearch.AnyWord, "( song_name LIKE '%rain%' OR song_name LIKE '%dust%' ) OR ( lyrics LIKE '%rain%' OR lyrics LIKE '%dust%' )")>
    <InlineData(W.enuTypeOfSearch.ExactPhrase, "( song_name LIKE '%rain dust%' ) OR ( lyrics LIKE '%rain dust%' )")>
    <InlineData(W.enuTypeOfSearch.NotContainPhrase, "( song_name NOT LIKE '%rain dust%' ) OR ( lyrics NOT LIKE '%rain dust%' )")>
    <InlineData(W.enuTypeOfSearch.NotContainAnyWord, "( song_name NOT LIKE '%rain%' OR song_name NOT LIKE '%dust%' ) OR ( lyrics NOT LIKE '%rain%' OR lyrics NOT LIKE '%dust%' )")>
    <InlineData(W.enuTypeOfSearch.NotContainAllWords, "( song_name NOT LIKE '%rain%' AND song_name NOT LIKE '%dust%' ) OR ( lyrics NOT LIKE '%rain%' AND lyrics NOT LIKE '%dust%' )")>
    Public Sub EachTypeOfSearch(ByVal Type As W.enuTypeOfSearch, ByVal Expected As String)
        Dim Search As WebSearchControl = NewSearch("Song_Name, Lyrics")
        Search.TypeOfSearch = Type
        Assert.Equal(Expected, Clause(Search, "rain dust"))
    End Sub

    <Theory>
    <InlineData("rain AND (dust OR ""tin roof"") -spring", "( lyrics LIKE '%rain%' AND ( lyrics LIKE '%dust%' OR lyrics LIKE '%tin roof%' ) AND lyrics NOT LIKE '%spring%' )")>
    <InlineData("rain +dust |road", "( lyrics LIKE '%rain%' AND lyrics LIKE '%dust%' OR lyrics LIKE '%road%' )")>
    <InlineData("rain+dust-road", "( lyrics LIKE '%rain%' AND lyrics LIKE '%dust%' AND lyrics NOT LIKE '%road%' )")>
    <InlineData("rain|dust", "( lyrics LIKE '%rain%' OR lyrics LIKE '%dust%' )")>
    <InlineData("-rain(dust)", "( lyrics NOT LIKE '%rain%' AND ( lyrics LIKE '%dust%' ) )")>
    <InlineData("NOT rain", "( lyrics NOT LIKE '%rain%' )")>
    <InlineData("a\+b\-c rain", "( lyrics LIKE '%a+b-c%' AND lyrics LIKE '%rain%' )")>
    <InlineData("a\:b rain", "( lyrics LIKE '%a:b%' AND lyrics LIKE '%rain%' )")>
    <InlineData("(the) rain ()", "( lyrics LIKE '%rain%' )")>
    <InlineData("rain (dust", "( lyrics LIKE '%rain%' AND ( lyrics LIKE '%dust%' ) )")>
    Public Sub ExpressionOperatorsBracketsPhrasesAndEscapes(ByVal Expression As String, ByVal Expected As String)
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        Search.TypeOfSearch = W.enuTypeOfSearch.Expression
        Assert.Equal(Expected, Clause(Search, Expression))
    End Sub

    <Fact>
    Public Sub NotBeforeABracketNegatesItInEveryColumn()
        Dim Search As WebSearchControl = NewSearch("Song_Name, Lyrics")
        Search.TypeOfSearch = W.enuTypeOfSearch.Expression
        ' NOT before a bracket wraps the whole group, and the group is repeated for each column.
        Assert.Equal("( NOT ( song_name LIKE '%rain%' OR song_name LIKE '%dust%' ) ) OR ( NOT ( lyrics LIKE '%rain%' OR lyrics LIKE '%dust%' ) )", Clause(Search, "NOT (rain OR dust)"))
    End Sub

    <Fact>
    Public Sub ExpressionKeywordsDefaultOperatorAndSpecialCharacters()
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        Search.TypeOfSearch = W.enuTypeOfSearch.Expression
        Search.KeywordAND = "und"
        Search.DefaultOperator = W.enuDefaultOperator.OR
        ' The renamed keyword matches "UND" in any case. "dust road" has no operator, so the OR
        ' default joins them.
        Assert.Equal("( lyrics LIKE '%rain%' AND lyrics LIKE '%dust%' OR lyrics LIKE '%road%' )", Clause(Search, "rain UND dust road"))
        Search.UseSpecialCharacters = False
        ' With special characters off, "+" stays part of the term.
        Assert.Equal("( lyrics LIKE '%rain%' OR lyrics LIKE '%+dust%' )", Clause(Search, "rain +dust"))
    End Sub

    <Theory>
    <InlineData(W.enuSQLSyntax.MSAccessSQL, W.enuSearchingLogic.Boolean, "( lyrics LIKE '*rain*' AND lyrics LIKE '*d_st%*' )")>
    <InlineData(W.enuSQLSyntax.MySQLWithLikeKeyword, W.enuSearchingLogic.Boolean, "( lyrics LIKE '%rain%' AND lyrics LIKE '%d\_st\%' )")>
    <InlineData(W.enuSQLSyntax.MySQLFullTextSearch, W.enuSearchingLogic.Boolean, "MATCH(lyrics) AGAINST ('+rain, +d\_st\%' IN BOOLEAN MODE)")>
    <InlineData(W.enuSQLSyntax.MSSQLWithLikeKeyword, W.enuSearchingLogic.Boolean, "( lyrics LIKE '%rain%' AND lyrics LIKE '%d[_]st[%]%' )")>
    <InlineData(W.enuSQLSyntax.MSSQLFullTextSearch, W.enuSearchingLogic.Boolean, "( CONTAINS(lyrics, 'rain') AND CONTAINS(lyrics, 'd_st*') )")>
    <InlineData(W.enuSQLSyntax.MSSQLFullTextSearch, W.enuSearchingLogic.FormsOf, "( CONTAINS(lyrics, 'FORMSOF(INFLECTIONAL, rain)') AND CONTAINS(lyrics, 'FORMSOF(INFLECTIONAL, dst)') )")>
    <InlineData(W.enuSQLSyntax.MSSQLFullTextSearch, W.enuSearchingLogic.Sounds, "( SOUNDEX('rain') = SOUNDEX(lyrics) AND SOUNDEX('dst') = SOUNDEX(lyrics) )")>
    <InlineData(W.enuSQLSyntax.OracleText, W.enuSearchingLogic.Boolean, "( ( CONTAINS(lyrics, '{rain}', 1) > 0) AND( CONTAINS(lyrics, '{d st }', 2) > 0) )")>
    <InlineData(W.enuSQLSyntax.OracleText, W.enuSearchingLogic.About, "( ( CONTAINS(lyrics, ABOUT('{rain}'), 1) > 0) AND( CONTAINS(lyrics, ABOUT('{dst}'), 2) > 0) )")>
    Public Sub EachSQLSyntax(ByVal Syntax As W.enuSQLSyntax, ByVal Logic As W.enuSearchingLogic, ByVal Expected As String)
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        Search.SQLSyntax = Syntax
        Search.SearchingLogic = Logic
        Assert.Equal(Expected, Clause(Search, "rain d_st%"))
    End Sub

    <Fact>
    Public Sub MSSQLFullTextExactPhraseKeepsItsSpaces()
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        Search.SQLSyntax = W.enuSQLSyntax.MSSQLFullTextSearch
        Search.TypeOfSearch = W.enuTypeOfSearch.ExactPhrase
        ' The phrase sits in double quotes inside the single quotes so CONTAINS keeps the space.
        Assert.Equal("( CONTAINS(lyrics, '""rain dust""') )", Clause(Search, "rain dust"))
    End Sub

    <Fact>
    Public Sub MySQLFullTextAnyWordLeavesEachTermOptional()
        Dim Search As WebSearchControl = NewSearch("Song_Name, Lyrics")
        Search.SQLSyntax = W.enuSQLSyntax.MySQLFullTextSearch
        Search.TypeOfSearch = W.enuTypeOfSearch.AnyWord
        ' AnyWord drops the "+" prefix, and both columns share one MATCH list.
        Assert.Equal("MATCH(song_name, lyrics) AGAINST ('rain, dust' IN BOOLEAN MODE)", Clause(Search, "rain dust"))
    End Sub

    <Fact>
    Public Sub ColumnsFilterAndWhatColumns()
        Dim Search As WebSearchControl = NewSearch("Song_Name, Lyrics")
        ' The "lyrics:" prefix limits every term of the clause to that column.
        Assert.Equal("( lyrics LIKE '%rain%' AND lyrics LIKE '%dust%' )", Clause(Search, "lyrics:rain dust"))
        ' An escaped colon is not a column filter, so the term goes to both columns.
        Assert.Equal("( song_name LIKE '%a:b%' ) OR ( lyrics LIKE '%a:b%' )", Clause(Search, "a\:b"))
        Search.WhatColumns = W.enuWhatColumns.AllColumns
        ' AllColumns joins the column groups with AND instead of OR.
        Assert.Equal("( song_name LIKE '%rain%' ) AND ( lyrics LIKE '%rain%' )", Clause(Search, "rain"))
        Search.UseColumnsFilter = False
        ' With the filter off, "lyrics:rain" is an ordinary term in every column.
        Assert.Equal("( song_name LIKE '%lyrics:rain%' ) AND ( lyrics LIKE '%lyrics:rain%' )", Clause(Search, "lyrics:rain"))
    End Sub

    <Fact>
    Public Sub WildCardsEscapingAndWhereToSearch()
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        ' By default * becomes %, ? becomes _, and an apostrophe is doubled for SQL. An escaped *
        ' stays literal.
        Assert.Equal("( lyrics LIKE '%ra%n%' AND lyrics LIKE '%ro_d%' AND lyrics LIKE '%O''Neil%' AND lyrics LIKE '%a*b%' )", Clause(Search, "ra*n ro?d O'Neil a\*b"))
        Search.MultipleWildCard = W.enuMultipleWildCard.Percent
        Search.SingleWildCard = W.enuSingleWildCard.Underscore
        ' With Percent and Underscore chosen, * is literal while % and _ pass through as
        ' wildcards.
        Assert.Equal("( lyrics LIKE '%ra*n%' AND lyrics LIKE '%5%_x%' )", Clause(Search, "ra*n 5%_x"))
        Search.UseWildCards = False
        ' With wildcards off, ? stays literal, and % and _ are backslash-escaped.
        Assert.Equal("( lyrics LIKE '%ro?d%' AND lyrics LIKE '%5\%\_x%' )", Clause(Search, "ro?d 5%_x"))
        Search.WhereToSearch = W.enuWhereToSearch.ExactRecord
        ' ExactRecord adds no wildcard, BeginningOfRecord adds one only after the term, and
        ' EndOfRecord only before it.
        Assert.Equal("( lyrics LIKE 'rain' )", Clause(Search, "rain"))
        Search.WhereToSearch = W.enuWhereToSearch.BeginningOfRecord
        Assert.Equal("( lyrics LIKE 'rain%' )", Clause(Search, "rain"))
        Search.WhereToSearch = W.enuWhereToSearch.EndOfRecord
        Assert.Equal("( lyrics LIKE '%rain' )", Clause(Search, "rain"))
        Search.SQLSyntax = W.enuSQLSyntax.MSAccessSQL
        ' Under Access syntax the leading wildcard becomes *.
        Assert.Equal("( lyrics LIKE '*rain' )", Clause(Search, "rain"))
    End Sub

    <Fact>
    Public Sub NoiseWordsShortWordsAndWordsNumberLeaveTermsOut()
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        Search.AddNoiseWord("The")
        Search.MinSearchWordLength = 4
        ' "the", "after" and "dry" are left out of both the clause and the term list.
        Assert.Equal("( lyrics LIKE '%rain%' )", Clause(Search, "the rain after dry"))
        Assert.Equal(New String() {"rain"}, Search.getSearchTerms())
        Search.MaxSearchWordsNumber = 0
        ' No terms may be used, so the always-false " 2 = 1 " comes back.
        Assert.Equal(" 2 = 1 ", Search.getWhereClause("rain"))
        Search.MaxSearchWordsNumber = 2
        ' Only the first two terms are kept, in both simple and expression searches.
        Assert.Equal("( lyrics LIKE '%rain%' AND lyrics LIKE '%dust%' )", Clause(Search, "rain dust road sky"))
        Search.TypeOfSearch = W.enuTypeOfSearch.Expression
        Assert.Equal("( lyrics LIKE '%rain%' AND lyrics LIKE '%dust%' )", Clause(Search, "rain dust road sky"))
        ' The noise word before the bracket goes, and the bracket is kept.
        Assert.Equal("( lyrics LIKE '%rain%' AND ( lyrics LIKE '%dust%' ) )", Clause(Search, "rain the(dust)"))
    End Sub

    <Theory>
    <InlineData(W.enuIfError.TwoIsOne, " 2 = 1 ", " 2 = 1 ", " 2 = 1 ")>
    <InlineData(W.enuIfError.EmptyString, "", "", "")>
    <InlineData(W.enuIfError.ThrowException, "Search Control Error Message 101: Search string is empty.", "Search Control Error Message 102: There is no columns to search.", "Search Control Error Message 103: Where clause is empty.")>
    Public Sub IfErrorForEmptySearchNoColumnsAndNoTerms(ByVal IfError As W.enuIfError, ByVal Empty As String, ByVal NoColumns As String, ByVal NoTerms As String)
        Dim Search As WebSearchControl = NewSearch("Lyrics")
        Search.IfError = IfError
        ' The lambda turns a thrown error into its message so all three settings compare as
        ' strings.
        Dim Result = Function(Expression As String) As String
                         Try
                             Return Search.getWhereClause(Expression)
                         Catch ex As Exception
                             Return ex.Message
                         End Try
                     End Function
        Assert.Equal(Empty, Result(" " & vbCrLf))
        Assert.Equal(NoTerms, Result("a an"))
        Search.RemoveAllSearchColumns()
        ' Columns are removed last so the first two cases still have a column.
        Assert.Equal(NoColumns, Result("rain"))
    End Sub

    <Fact>
    Public Sub SearchColumnsAndNoiseWords()
        Dim Search As WebSearchControl = NewSearch("Song_Name, Writer")
        Assert.Equal("song_name, writer", Search.SearchColumns)
        Assert.False(Search.AddSearchColumn("WRITER"))
        Assert.True(Search.AddSearchColumn("Lyrics"))
        Assert.True(Search.RemoveSearchColumn("Song_name"))
        Assert.False(Search.RemoveSearchColumn("Album"))
        ' After removing song_name, index 0 is writer, and -1 removes nothing.
        Assert.True(Search.RemoveSearchColumn(0))
        Assert.False(Search.RemoveSearchColumn(-1))
        Assert.Equal("( lyrics LIKE '%rain%' )", Clause(Search, "rain"))
        Search.AddNoiseWord("Dusk")
        Assert.True(Search.IsNoiseWord("dUSK"))
        Assert.True(Search.RemoveNoiseWord("DUSK"))
        Assert.False(Search.IsNoiseWord("dusk"))
        Search.AddNoiseWord("rain")
        Search.RemoveAllNoiseWords()
        Assert.False(Search.IsNoiseWord("rain"))
        Search.RemoveAllSearchColumns()
        Assert.Equal("", Search.SearchColumns)
    End Sub

End Class

Public Class NET2HighlighterTests

    <Fact>
    Public Sub MarksEveryHighlightWordInAnyCase()
        Dim Marker As New Highlighter()
        Marker.AddHighlightWord("rain", "<em>", "</em>")
        Marker.AddHighlightWord("ROAD", "<em>", "</em>")
        ' Matching ignores case, so "ROAD" marks "road" and "rain" marks "Rain". The output keeps
        ' the text's own case.
        Assert.Equal("<em>Rain</em> on the <em>road</em>, <em>rain</em>.", Marker.getMarkedText("Rain on the road, rain."))
    End Sub

    <Fact>
    Public Sub SimpleCssClassAndAdvancedModes()
        Dim Marker As New Highlighter()
        Marker.AddHighlightWord("rain", True, True, True, "Arial", "12px", "red", "yellow")
        Marker.AddHighlightWord("dust", "hl")
        Dim Word As New HighlightWord()
        Word.Word = "sky"
        Marker.AddHighlightWord(Word)
        Marker.ASPAddHighlightWord("road", "False", "False", "True", "", "", "", "")
        ' Traces all four modes. rain has every style. dust gets class hl. The bare HighlightWord
        ' sky is Simple, with Bold and Italic on by default. road comes from strings, with only
        ' underline.
        Assert.Equal("<SPAN style=""BACKGROUND-COLOR: yellow;color:red;font-family:Arial;font-size:12px;""><u><i><b>rain</b></i></u></span>, <span class='hl'>dust</span>, <SPAN style=""""><i><b>sky</b></i></span>, <SPAN style=""""><u>road</u></span>", Marker.ASPGetMarkedText("rain, dust, sky, road"))
    End Sub

    <Fact>
    Public Sub GetMarkedTextWithTheWordsGiven()
        Dim Marker As New Highlighter()
        Dim Words() As String = {"rain", "dust"}
        Assert.Equal("<b>rain</b> and <b>dust</b>", Marker.getMarkedText("rain and dust", Words, "<b>", "</b>"))
        Assert.Equal("<span class='hl'>rain</span> and <span class='hl'>dust</span>", Marker.getMarkedText("rain and dust", Words, "hl"))
        ' Only the background is set, so the style holds one entry, and only b is opened.
        Assert.Equal("<SPAN style=""BACKGROUND-COLOR: yellow;""><b>rain</b></span> and <SPAN style=""BACKGROUND-COLOR: yellow;""><b>dust</b></span>", Marker.getMarkedText("rain and dust", Words, True, False, False, "", "", "", "yellow"))
    End Sub

    <Fact>
    Public Sub RemovedWordsAreNoLongerMarked()
        Dim Marker As New Highlighter()
        Marker.AddHighlightWord("rain", "hl")
        Marker.AddHighlightWord("dust", "hl")
        Marker.RemoveHighlightWord("rain")
        ' A removed word is left as plain text.
        Assert.Equal("rain and <span class='hl'>dust</span>", Marker.getMarkedText("rain and dust"))
        Marker.RemoveAllHighlightWords()
        ' With no words stored, the text comes back unchanged.
        Assert.Equal("rain and dust", Marker.getMarkedText("rain and dust"))
    End Sub

    <Fact>
    Public Sub FirstWordPositionIsTheEarliestOfAnyWord()
        Dim Marker As New Highlighter()
        Marker.AddHighlightWord("road", "hl")
        Marker.AddHighlightWord("Dust", "hl")
        ' DUST at 4 comes before road at 9.
        Assert.Equal(4, Marker.getFirstWordPosition("Red DUST road"))
        Assert.Equal(-1, Marker.getFirstWordPosition("no rain"))
    End Sub

End Class
