Imports System.ComponentModel.Design
Imports DradeVex

' DradeVex (002 and 003): its licence checks refuse here, and the tests show each refusal as it happens.
Public Class DradeVexTests

    ' Outside a web request the check meets a host address of Nothing: the message of that exception comes back.
    <Fact>
    Public Sub GetWhereClauseRefusesWithoutLicenceForSearchAndEmptySearch()
        Dim Search As New WebSearchControl()
        Search.SearchColumns = "Song_Name, Lyrics"
        ' Takes the message from the same exception thrown directly, so the expected text follows
        ' whatever message the runtime uses.
        Dim Refusal As String = Assert.Throws(Of ArgumentNullException)(Function() Text.Encoding.ASCII.GetBytes(CStr(Nothing))).Message
        Assert.Equal(Refusal, Search.getWhereClause("rain dust"))
        Assert.Equal(Refusal, Search.getWhereClause(""))
        ' After a refused clause no search terms are kept.
        Assert.Empty(Search.getSearchTerms())
    End Sub

    <Fact>
    Public Sub SearchColumnsAreKeptOnceInLowerCaseAndRemovedByNameOrIndex()
        Dim Search As New WebSearchControl()
        ' The setter lowercases the names, and AddSearchColumn treats "WRITER" as the existing
        ' writer, so it returns False.
        Search.SearchColumns = "Song_Name, Writer"
        Assert.Equal("song_name, writer", Search.SearchColumns)
        Assert.False(Search.AddSearchColumn("WRITER"))
        Assert.True(Search.AddSearchColumn("Lyrics"))
        Assert.True(Search.RemoveSearchColumn("song_NAME"))
        Assert.False(Search.RemoveSearchColumn("Album"))
        ' Columns run song_name, writer, lyrics. Removing song_name leaves writer at 0 and lyrics
        ' at 1. Index 1 then removes lyrics, and a second call at index 1 finds nothing to remove
        ' and returns False.
        Assert.True(Search.RemoveSearchColumn(1))
        Assert.False(Search.RemoveSearchColumn(1))
        Assert.Equal("writer", Search.SearchColumns)
        Search.RemoveAllSearchColumns()
        Assert.Equal("", Search.SearchColumns)
    End Sub

    <Fact>
    Public Sub NoiseWordsAreMatchedInAnyCase()
        Dim Search As New WebSearchControl()
        ' A new instance already counts "The" as a noise word.
        Assert.True(Search.IsNoiseWord("The"))
        Search.AddNoiseWord("Dusk")
        Assert.True(Search.IsNoiseWord("DUSK"))
        Assert.False(Search.IsNoiseWord("rain"))
        Assert.True(Search.RemoveNoiseWord("dUsk"))
        Assert.False(Search.IsNoiseWord("dusk"))
        Assert.False(Search.RemoveNoiseWord("dusk"))
        Search.RemoveAllNoiseWords()
        ' RemoveAllNoiseWords clears the built-in words too.
        Assert.False(Search.IsNoiseWord("the"))
    End Sub

    ' Outside a web request the check meets a local address of Nothing and throws.
    <Fact>
    Public Sub GetMarkedTextRefusesWithoutLicence()
        Dim Marker As New Highlighter()
        Marker.AddHighlightWord("rain", "<b>", "</b>")
        ' Unlike getWhereClause, the exception escapes getMarkedText instead of being returned as
        ' text.
        Assert.Throws(Of ArgumentNullException)(Function() Marker.getMarkedText("the rain falls"))
    End Sub

    <Fact>
    Public Sub FirstWordPositionFollowsAddedAndRemovedWords()
        Dim Marker As New Highlighter()
        Marker.AddHighlightWord("road", "<b>", "</b>")
        Marker.AddHighlightWord("Dust", "mark")
        Marker.ASPAddHighlightWord("red", "True", "False", "False", "", "", "", "yellow")
        Dim Word As New HighlightWord()
        Word.Word = "sky"
        Marker.AddHighlightWord(Word)
        ' Words added through all four overloads are searched. SKY at 6 comes before RED at 10,
        ' DUST at 14 and ROAD at 19.
        Assert.Equal(6, Marker.getFirstWordPosition("WHITE SKY, red dust road"))
        ' "red" matches inside "Redder" at 0, because matching is by substring.
        Assert.Equal(0, Marker.getFirstWordPosition("Redder sky"))
        Marker.RemoveHighlightWord("red")
        ' With red removed, only SKY remains at 7.
        Assert.Equal(7, Marker.getFirstWordPosition("Redder sky"))
        Assert.Equal(-1, Marker.getFirstWordPosition("no rain"))
        Marker.RemoveAllHighlightWords()
        Assert.Null(Marker.HighlightWords)
    End Sub

    ' Reads the item type as the designer does, through CollectionEditor's own members.
    Private Class EditorProbe
        Inherits SearchColumnCollectionEditor

        Public Sub New()
            ' ArrayList is the collection type the editor is built for.
            MyBase.New(GetType(ArrayList))
        End Sub

        Public Function NewItem() As Object
            ' CreateInstance and CollectionItemType are protected, so the subclass reaches them
            ' for the test.
            Return CreateInstance(CollectionItemType)
        End Function

        Public ReadOnly Property ItemTypes() As Type()
            Get
                Return NewItemTypes
            End Get
        End Property
    End Class

    <Fact>
    Public Sub CollectionEditorCreatesSearchColumns()
        Dim Editor As New EditorProbe()
        ' Only SearchColumn is offered as a new item type.
        Assert.Equal(New Type() {GetType(SearchColumn)}, Editor.ItemTypes)
        Assert.IsType(Of SearchColumn)(Editor.NewItem())
    End Sub

End Class
