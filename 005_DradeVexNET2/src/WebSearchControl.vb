Imports System.Collections.Specialized
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Web
Imports System.Text
''' <summary>
''' Turns the text typed into this ASP.NET TextBox into the condition part of an SQL WHERE clause,
''' built from the configured search columns, noise words and wildcard characters in one of eight
''' SQL dialects. getWhereClause drives everything. It first reads the request's host name and local
''' address and checks the license code. It then splits or scans the search text according to
''' TypeOfSearch, runs each accepted word through GetValidWordString and GetValidWordCharacters for
''' escaping and wildcard translation, and passes the result to WriteSearchTerm, which writes one
''' predicate per column; the per-column groups are joined with OR or AND according to WhatColumns.
''' Each call clears and refills the search-term list exposed by getSearchTerms and its siblings,
''' and empty results are answered according to IfError, so every option field must be set before
''' getWhereClause is called.
''' </summary>
<Description("DradeVex Search Control")> _
<ToolboxData("<{0}:WebSearchControl runat=server></{0}:WebSearchControl>")> _
<ComClass(WebSearchControl.ClassID, WebSearchControl.InterfaceID, WebSearchControl.EventsID)> _
<ValidationProperty("Text")> _
Public Class WebSearchControl
    Inherits TextBox

#Region "Declarations"
    'Creates list of noise words. At this point it is a list of English language words. 
    Private _DefaultNoiseWords As String() = New String() { _
       "about", "1", _
       "after", "2", _
       "all", _
       "also", "3", _
       "an", "4", _
       "and", "5", _
       "another", "6", _
       "any", "7", _
       "are", "8", _
       "as", "9", _
       "at", "0", _
       "be", "$", _
       "because", _
       "been", _
       "before", _
       "being", _
       "between", _
       "both", _
       "but", _
       "by", _
       "came", _
       "can", _
       "come", _
       "could", _
       "did", _
       "do", _
       "each", _
       "for", _
       "from", _
       "get", _
       "got", _
       "has", _
       "had", _
       "he", _
       "have", _
       "her", _
       "here", _
       "him", _
       "himself", _
       "his", _
       "how", _
       "if", _
       "in", _
       "into", _
       "is", _
       "it", _
       "like", _
       "make", _
       "many", _
       "me", _
       "might", _
       "more", _
       "most", _
       "much", _
       "must", _
       "my", _
       "never", _
       "now", _
       "of", _
       "on", _
       "only", _
       "or", _
       "other", _
       "our", _
       "out", _
       "over", _
       "said", _
       "same", _
       "see", _
       "should", _
       "since", _
       "some", _
       "still", _
       "such", _
       "take", _
       "than", _
       "that", _
       "the", _
       "their", _
       "them", _
       "then", _
       "there", _
       "these", _
       "they", _
       "this", _
       "those", _
       "through", _
       "to", _
       "too", _
       "under", _
       "up", _
       "very", _
       "was", _
       "way", _
       "we", _
       "well", _
       "were", _
       "what", _
       "where", _
       "which", _
       "while", _
       "who", _
       "with", _
       "would", _
       "you", _
       "your", _
       "a", _
       "b", _
       "c", _
       "d", _
       "e", _
       "f", _
       "g", _
       "h", _
       "i", _
       "j", _
       "k", _
       "l", _
       "m", _
       "n", _
       "o", _
       "p", _
       "q", _
       "r", _
       "s", _
       "t", _
       "u", _
       "v", _
       "w", _
       "x", _
       "y", _
       "z"}

    ' Represents control license code, hash value of current URL.
    Private _LicenseCode1 As String = ""

    ' Represents key word for AND operator, English is default ("AND").
    Private _KeywordAND As String = "AND"

    ' Represents key word for OR operator, English is default ("OR").
    Private _KeywordOR As String = "OR"

    ' Represents key word for NOT operator, English is default ("NOT").
    Private _KeywordNot As String = "NOT"

    ''' <summary>
    ''' When True, the Expression parser in getWhereClause treats an unescaped + or | as a separator
    ''' that ends the current word and sets AND or OR for the next one, and treats an unescaped - as
    ''' a separator that negates the next word; when False, all three are kept as ordinary word
    ''' characters.
    ''' </summary>
    Private _UseSpecialCharacters As Boolean = True

    ' Represents type of search experession.
    Private _TypeOfSearch As enuTypeOfSearch = enuTypeOfSearch.AllWords

    ' Arraylist Of names of table columns used in search.
    Private _SearchColumnsNameArray As New ArrayList
    ''' <summary>
    ''' Runs parallel to _SearchColumnsNameArray: the same index holds the name in the case it was
    ''' given, while the other list holds the lower-cased copy that matching and SQL generation
    ''' read. Every add, remove and clear in this class touches both lists together, so their counts
    ''' stay equal and an index from one is valid in the other.
    ''' </summary>
    Private _SearchColumnsArray As New ArrayList

    ' Represents type of SQL and search technology, used to create 'WHERE' part of SQL statement.
    Private _SQLSyntax As enuSQLSyntax = enuSQLSyntax.ANSIStandardSQL

    ' Represents where in table record will search for terms: term exact as table record, search term only on the beginning, end or anywhere (default value) in the record. It is used in SQLSyntax = ANSIStandardSQL.
    Private _WhereToSearch As enuWhereToSearch = enuWhereToSearch.MiddleOfRecord

    ' Represents search operator used if search expression does not contains it.
    Private _DefaultOperator As enuDefaultOperator = enuDefaultOperator.AND

    ' When true, we can search using wild cards (* and ?).
    Private _UseWildCards As Boolean = True

    ''' <summary>
    ''' Decides how the per-column groups built by getWhereClause are joined: AnyColumn puts OR
    ''' between them, so a row matches when any column matches, and any other value puts AND between
    ''' them.
    ''' </summary>
    Private _WhatColumns As enuWhatColumns = enuWhatColumns.AnyColumn
    ''' <summary>
    ''' Chooses the predicate form WriteSearchTerm writes for the full-text syntaxes and which
    ''' punctuation GetValidWordCharacters strips, and decides whether double quotes form phrases in
    ''' Expression mode; the LIKE-based syntaxes write the same LIKE predicate whatever its value.
    ''' </summary>
    Private _SearchingLogic As enuSearchingLogic = enuSearchingLogic.Boolean

    ' Represents what multiple wild card is used.
    Private _MultipleWildCard As enuMultipleWildCard = enuMultipleWildCard.Asterisk

    ' Represents what single wild card is used.
    Private _SingleWildCard As enuSingleWildCard = enuSingleWildCard.Question

    ' Contains list of searh words that will be ignored in search.
    Private _NoiseWordsCollection As New StringCollection
    ' Represents length in characters of a smallest word that will be included in search. 
    ' Shorter words will be ignored in search.
    Private _MinSearchWordLength As Integer = 3

    ' If True, users are enabled to use double dot to search for a term in specific column only.
    Private _UseColumnsFilter As Boolean = True

    ' If True, we can use backslash as an escape character for all wild cards and boolean operators.
    Private _UseBackslash As Boolean = False

    ' What to do if control does not filter result (e.g. there is zero search terms).
    Private _IfError As enuIfError = enuIfError.TwoIsOne

    ' Max search word number, counted from the beginning.
    Private _MaxSearchWordsNumber As Integer = 10

    ' Check server name.
    Private _CheckServerName As Boolean = True

    ' Contains list of all search terms.
    Private _SearchTermsArray As New ArrayList

    ''' <summary>
    ''' Class-level loop counter shared by the SearchColumns property, getSearchTerms and
    ''' getSearchTermsString; its value carries over between calls, and each of those loops
    ''' overwrites it.
    ''' </summary>
    Private i As Integer = 0
    Private j As Integer = 0
    ''' <summary>
    ''' getWhereClause reaches this field as Me.k for the look-ahead that finds a word beginning
    ''' with a colon, separately from its own local k, which drives the word loop; GetColumnName's
    ''' parameter j and getWhereClause's local j likewise shadow the field j.
    ''' </summary>
    Private k As Integer = 0

    ''' <summary>
    ''' Host name from the current request URL, lower-cased before it is encoded and compared with
    ''' LicenseCode.
    ''' </summary>
    Private _WebSiteName As String
    ''' <summary>
    ''' The server's local IP address as reported by the LOCAL_ADDR server variable; its encoded
    ''' form is the last value tried against LicenseCode.
    ''' </summary>
    Private _LocalAddress As String
    ''' <summary>
    ''' Fallback for _WebSiteName when the request cannot be read, and also the name whose encoded
    ''' form is compared with _WebSiteHashValue in the first license test.
    ''' </summary>
    Private _WebSiteShortName As String = "localhost"

    ' Key for crypting code
    Private _CryptKey As String = "oenoewqwfdmsoeefeeewf"

    ''' <summary>
    ''' Text returned by LastMessage. getWhereClause sets it to message 105 when the license test
    ''' fails, and to 101, 102 or 103 only in the Else branches of its IfError handling; a
    ''' successful call leaves the previous message in place.
    ''' </summary>
    Private _strLastMessage As String

    ' Represents error message no.101
    Private _ErrorMessage_101 As String = "Search Control Error Message 101: Search string is empty."

    ' Represents error message no.102
    Private _ErrorMessage_102 As String = "Search Control Error Message 102: There is no columns to search."

    ' Represents error message no.103
    Private _ErrorMessage_103 As String = "Search Control Error Message 103: Where clause is empty."

    ' Represents error message no.104
    Private _ErrorMessage_104 As String = "Search Control Error Message 104: Search string contains denied characters."

    ' Represents error message no.105
    Private _ErrorMessage_105 As String = "Search Control Error Message 105: There is no valid license."

    ' Represents message no.200
    Private _Message_200 As String = "Search Control Message 200: OK"

    ''' <summary>
    ''' COM identity used by the ComClass attribute on this class; changing any of these three GUIDs
    ''' makes COM clients see a different class, interface or event interface.
    ''' </summary>
    Public Const ClassID As String = "BAC598B4-63CB-464a-805F-B3F05984BE3D"
    Public Const InterfaceID As String = "66CCC479-C30A-4a8c-A010-E9F392374469"
    Public Const EventsID As String = "52D9183C-21C5-4980-851D-300ED3D8CC3C"

#End Region

#Region "Parameters"
    ' If true, special characters +, - and | are used in Boolean Queries.
    <Description("If true, special characters +, - and | are used in queries like keywords AND, NOT and OR."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property UseSpecialCharacters() As Boolean
        Get
            Return _UseSpecialCharacters
        End Get
        Set(ByVal Value As Boolean)
            _UseSpecialCharacters = Value
        End Set
    End Property

    ' Keyword for AND operator. Property should be used for non-English language sites.
    <Description("Used in non-english sites, to specify what word is used for AND operator."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property KeywordAND() As String
        Get
            Return _KeywordAND
        End Get
        Set(ByVal Value As String)
            ' Stored in upper case. getWhereClause upper-cases both sides when it compares a word
            ' with this keyword, so "and", "And" and "AND" all act as the operator. A Nothing
            ' value makes ToUpper throw NullReferenceException.
            _KeywordAND = Value.ToUpper
        End Set
    End Property

    ' Keyword for OR operator. Property should be used for non-English language sites.
    <Description("Used in non-english sites, to specify what word is used for OR operator."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property KeywordOR() As String
        Get
            Return _KeywordOR
        End Get
        Set(ByVal Value As String)
            ' Upper-cased in the same way as KeywordAND; in Expression mode, a word equal to it
            ' sets OR as the joiner for the following term in every column.
            _KeywordOR = Value.ToUpper
        End Set
    End Property

    ' Keyword for NOT operator. Property should be used for non-English language sites.
    <Description("Used in non-english sites, to specify what word is used for NOT operator."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property KeywordNOT() As String
        Get
            Return _KeywordNot
        End Get
        Set(ByVal Value As String)
            ' Upper-cased in the same way as KeywordAND; in Expression mode, a word equal to it
            ' negates only the next accepted term or the next bracket group.
            _KeywordNot = Value.ToUpper
        End Set
    End Property

    ' License Code is crypted string (hash value) with root Web address.
    <Description("License code for control registration"), Category("Search Options"), Browsable(True), Bindable(True)> Public Property LicenseCode() As String
        Get
            Return _LicenseCode1
        End Get
        Set(ByVal Value As String)
            ' Compared in getWhereClause with the Base64 output of EncodeText for the lower-cased
            ' request host and for the local address; a match on either one lets the call go on to
            ' build the clause.
            _LicenseCode1 = Value
        End Set
    End Property

    ' Type of search: AllWords, AnyWord, ExactPhrase or Expression. Default value is AllWords
    <Description("It specifies type of Search. There are four possible values: phrase, all words, any word and boolean search expression"), Category("Search Options"), Browsable(True), Bindable(True)> Public Property TypeOfSearch() As enuTypeOfSearch
        Get
            Return _TypeOfSearch
        End Get
        Set(ByVal Value As enuTypeOfSearch)
            ' Read once per getWhereClause call by its Select Case. ExactPhrase and
            ' NotContainPhrase take the whole text as one term, Expression runs the character
            ' parser, and the four word types split the text on spaces.
            _TypeOfSearch = Value
        End Set
    End Property

    ' Table column names used in search. They are separated by commas.
    <Description("Table columns names separated by comma. Although search results can display many table columns, Control will search listed columns only."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property SearchColumns() As String
        Get
            ' Rebuilds the list from the lower-cased names joined by ", ", so the getter does not
            ' return the exact text that was set: " Title, Body " reads back as "title, body".
            Dim strReturn As String = ""
            If _SearchColumnsNameArray.Count > 0 Then
                For i = 0 To _SearchColumnsNameArray.Count - 1 Step 1
                    If i > 0 Then strReturn &= ", "
                    strReturn &= _SearchColumnsNameArray.Item(i)
                Next
                Return strReturn
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Value is split on commas and each piece is trimmed; the name list gets the
            ' lower-cased piece and the other list gets the piece in its given case. Both lists
            ' are cleared first, so this replaces any columns added with AddSearchColumn. Empty
            ' pieces are kept, so setting "" leaves one empty column name rather than zero
            ' columns, and a Nothing value throws.
            Dim SearchColumnsStringArray() As String = Value.Split(",")
            _SearchColumnsNameArray.Clear()
            _SearchColumnsArray.Clear()
            For i = 0 To SearchColumnsStringArray.Length - 1 Step 1
                _SearchColumnsNameArray.Add(Trim(SearchColumnsStringArray(i).ToLower))
                _SearchColumnsArray.Add(Trim(SearchColumnsStringArray(i)))
            Next
        End Set
    End Property

    ' Represents searching technology, used to create 'WHERE' part of SQL statement.
    ' Default value is ANSIStandardSQL.
    <Description("Represents searching technology, could be standard ANSII SQL or specific syntax used on MS SQL, Oracle, MySQL or MS Access databases."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property SQLSyntax() As enuSQLSyntax
        Get
            Return _SQLSyntax
        End Get
        Set(ByVal Value As enuSQLSyntax)
            _SQLSyntax = Value
        End Set
    End Property

    ' Represents where in table record will search for terms: term exact as table recorner, search term only on the beginning, end or anywhere (default value) in the record. It is used in SQLSyntax = ANSIStandardSQL.
    <Description("Used in standard ANSI SQL search. It specifies where in table record will search for terms: term exact as table record, search term only on the beginning, end or anywhere (default value) in the record."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property WhereToSearch() As enuWhereToSearch
        Get
            Return _WhereToSearch
        End Get
        Set(ByVal Value As enuWhereToSearch)
            _WhereToSearch = Value
        End Set
    End Property

    ' Represents search operator used if search expression 
    ' does not contains it. Possible value is AND or OR and default value is AND.
    <Description("It represents default boolean operator (could be ""AND"" or ""OR"") if operator is missing."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property DefaultOperator() As enuDefaultOperator
        Get
            Return _DefaultOperator
        End Get
        Set(ByVal Value As enuDefaultOperator)
            ' Used in Expression mode as the joiner placed between two terms when the text gives
            ' none; its AND and OR values are assigned straight into the parser's
            ' enuCurrentOperator state.
            _DefaultOperator = Value
        End Set
    End Property

    ' If set to true, we can use wild cards to replace zero or more characters.  Single wild card (enuSingleWildCard.Question) is question mark and multiple wild card (enuMultipleWildCard.Asterisk) is asterisk (*). Default value is True.
    <Description("If set to true, you can use multiple or single wild cards to replace zero or more characters in search terms."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property UseWildCards() As Boolean
        Get
            Return _UseWildCards
        End Get
        Set(ByVal Value As Boolean)
            _UseWildCards = Value
            ' Turning wildcards on always resets both kinds to asterisk and question mark, and
            ' turning them off sets both to None, so any custom choice made through SingleWildCard
            ' or MultipleWildCard must be set after this property.
            If _UseWildCards Then
                _MultipleWildCard = enuMultipleWildCard.Asterisk
                _SingleWildCard = enuSingleWildCard.Question
            Else
                _MultipleWildCard = enuMultipleWildCard.None
                _SingleWildCard = enuSingleWildCard.None
            End If
        End Set
    End Property

    ' Represents what single wild card is used. Default is question mark.
    <Description("Specifies using of single wild card."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property SingleWildCard() As enuSingleWildCard
        Get
            Return _SingleWildCard
        End Get
        Set(ByVal Value As enuSingleWildCard)
            _SingleWildCard = Value
            ' Keeps _UseWildCards consistent with the two wildcard settings: it becomes False only
            ' when both the single and the multiple wildcard are None. MultipleWildCard below
            ' applies the same rule.
            If _SingleWildCard = enuSingleWildCard.None And _MultipleWildCard = enuMultipleWildCard.None Then
                _UseWildCards = False
            Else
                _UseWildCards = True
            End If
        End Set
    End Property

    ' Represents what multiple wild card is used. Default is asterisk (*).
    <Description("Specifies using of multiple wild card."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property MultipleWildCard() As enuMultipleWildCard
        Get
            Return _MultipleWildCard
        End Get
        Set(ByVal Value As enuMultipleWildCard)
            _MultipleWildCard = Value
            If _SingleWildCard = enuSingleWildCard.None And _MultipleWildCard = enuMultipleWildCard.None Then
                _UseWildCards = False
            Else
                _UseWildCards = True
            End If
        End Set
    End Property

    ' Represents what type of searching is used. Default value is Boolean.
    <Description("Represents which searching logic (boolean, sounds etc.) will be used."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property SearchingLogic() As enuSearchingLogic
        Get
            Return _SearchingLogic
        End Get
        Set(ByVal Value As enuSearchingLogic)
            _SearchingLogic = Value
        End Set
    End Property

    ' Represents booolean operator used if there is more than one table columns to search.
    <Description("Represents a boolean operator used if there is more than one table columns to search. If operator is Any, than it returns row if search term is in any of search columns."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property WhatColumns() As enuWhatColumns
        Get
            Return _WhatColumns
        End Get
        Set(ByVal Value As enuWhatColumns)
            _WhatColumns = Value
        End Set
    End Property

    ' Represents collection of noise words. So, user can add or remove words from this collections.
    <Description("Specifies common words, ingored in search."), Category("Search Options"), Browsable(True), Bindable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor("System.Windows.Forms.Design.StringCollectionEditor, System.Design", "System.Drawing.Design.UITypeEditor, System.Drawing")> _
       Public Property NoiseWords() As StringCollection
        Get
            Return _NoiseWordsCollection
        End Get
        Set(ByVal Value As StringCollection)
            ' Replaces the collection object itself, including the defaults loaded by the
            ' constructor. IsNoiseWord lower-cases the word it tests and then looks for an exact
            ' entry, so only lower-case entries in a collection assigned here can ever match; a
            ' Nothing collection makes every word count as a non-noise word.
            _NoiseWordsCollection = Value
        End Set
    End Property

    ' Minimal length of search words in characters. Shorter words will be ignored in search.
    <Description("Specifies minimum word length. Search terms shorter than this value will be ignored in search. It is usually used for single characters, numbers etc."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property MinSearchWordLength() As Integer
        Get
            Return _MinSearchWordLength
        End Get
        Set(ByVal Value As Integer)
            ' Compared with the word as typed, after any column prefix is removed, and not with
            ' its escaped form; with the default of 3, "go" is dropped and "big" is kept.
            _MinSearchWordLength = Value
        End Set
    End Property

    ' If True, users are enabled to use double dot to search for a term in specific column only.
    <Description("If True, users are enabled to use double dot to search for a term in specific column only."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property UseColumnsFilter() As Boolean
        Get
            Return _UseColumnsFilter
        End Get
        Set(ByVal Value As Boolean)
            ' When False, getWhereClause never splits off a column prefix, so a colon stays in the
            ' word and ColumnName stays "*", making every term apply to every search column.
            _UseColumnsFilter = Value
        End Set
    End Property

    ' If True, we can use backslash as an escape character for all 
    ' wild cards and boolean operators.
    <Description("Used as escape sequence if use want to search for bool operators characters, like +,- and |"), Category("Search Options"), Browsable(True), Bindable(True)> Public Property UseBackslash() As Boolean
        Get
            Return _UseBackslash
        End Get
        Set(ByVal Value As Boolean)
            _UseBackslash = Value
        End Set
    End Property

    ' Represents what to do if control does not filter result (e.g. there is zero search terms).
    ' Possible values: EmptyString, 2=1, ThrowException. Default value is 2=1
    <Description("Specifies what to do if control does not filter results (e.g. there is zero search terms). In that case, control could return nothing, all records, or simply make an exception."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property IfError() As enuIfError
        Get
            Return _IfError
        End Get
        Set(ByVal Value As enuIfError)
            _IfError = Value
        End Set
    End Property

    ' Gets message about last action (e.g. error message, record found message).
    <Description("Gets message about last action."), Category("Search Options"), Browsable(False), Bindable(True)> Public ReadOnly Property LastMessage() As String
        Get
            Return _strLastMessage
        End Get
    End Property

    ' Max search words number. Script ignors all words after that value in the search.
    <Description("Maximum number of search words, counted from the beginning. All words after this number are ignored in search results."), Category("Search Options"), Browsable(True), Bindable(True)> Public Property MaxSearchWordsNumber() As Integer
        Get
            Return _MaxSearchWordsNumber
        End Get
        Set(ByVal Value As Integer)
            ' Values below -1 are raised to -1. The MySQL full-text branch of getWhereClause
            ' returns a single space for 0 and tests the count with equality, so -1 never stops
            ' its loop. The other branches test iCount < limit, which every word fails when the
            ' limit is -1 or 0.
            If Value < -1 Then
                Value = -1
            End If
            _MaxSearchWordsNumber = Value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ' Adds new search column to collection. It returns true if column is added, and false if allready exists.
    <Description("Adds new search column to collection")> Public Function AddSearchColumn( _
       ByVal ColumnName As String _
    ) As Boolean
        ' The duplicate test is case-insensitive because it searches the lower-cased list. Unlike
        ' the SearchColumns setter, the name is not trimmed here, so " Title" and "title" count as
        ' different columns; a Nothing name throws from ToLower.
        Dim iIndex As Integer = -1
        If _SearchColumnsNameArray.Contains(ColumnName.ToLower) Then
            iIndex = _SearchColumnsNameArray.IndexOf(ColumnName.ToLower)
        End If
        If iIndex >= 0 Then
            Return False
        Else
            _SearchColumnsNameArray.Add(ColumnName.ToLower)
            _SearchColumnsArray.Add(ColumnName)
            Return True
        End If
    End Function

    ' Removes existing search column.
    Public Function RemoveSearchColumn( _
       ByVal ColumnName As String _
    ) As Boolean
        ' Looks the name up case-insensitively and removes the entry at the same index from both
        ' lists so they stay aligned; returns False when the name is absent.
        Dim iIndex As Integer = -1
        If _SearchColumnsNameArray.Contains(ColumnName.ToLower) Then
            iIndex = _SearchColumnsNameArray.IndexOf(ColumnName.ToLower)
        End If
        If iIndex >= 0 Then
            _SearchColumnsNameArray.RemoveAt(iIndex)
            _SearchColumnsArray.RemoveAt(iIndex)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function RemoveSearchColumn(ByVal Index As Integer) As Boolean
        ' Both bounds are checked, so an out-of-range index returns False instead of throwing.
        If Index >= 0 And Index < _SearchColumnsNameArray.Count Then
            _SearchColumnsNameArray.RemoveAt(Index)
            _SearchColumnsArray.RemoveAt(Index)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function RemoveAllSearchColumns() As Boolean
        ' Always returns True; until a column is added again, getWhereClause answers with its
        ' IfError response and message 102.
        _SearchColumnsNameArray.Clear()
        _SearchColumnsArray.Clear()
        Return True
    End Function

    ' Adds new noise word to collection.
    Public Function AddNoiseWord(ByVal NoiseWord As String) As Boolean
        ' Lower-cased so that IsNoiseWord can find it. No duplicate test is made, so a word added
        ' twice is stored twice, and RemoveNoiseWord must then be called twice to remove it.
        _NoiseWordsCollection.Add(NoiseWord.ToLower)
        Return True
    End Function

    Public Function RemoveNoiseWord(ByVal NoiseWord As String) As Boolean
        Dim iIndex As Integer = -1
        ' Removes only the first entry equal to the lower-cased word; returns False when no entry
        ' is found.
        If _NoiseWordsCollection.Contains(NoiseWord.ToLower) Then
            iIndex = _NoiseWordsCollection.IndexOf(NoiseWord.ToLower)
        End If
        If iIndex >= 0 Then
            _NoiseWordsCollection.RemoveAt(iIndex)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function RemoveNoiseWord(ByVal Index As Integer) As Boolean
        If Index < _NoiseWordsCollection.Count Then
            _NoiseWordsCollection.RemoveAt(Index)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function RemoveAllNoiseWords() As Boolean
        ' Clears the built-in defaults as well, so afterwards only the length and count limits
        ' filter words.
        _NoiseWordsCollection.Clear()
        Return True
    End Function

    ' Checks if the word is noise word.
    Public Function IsNoiseWord(ByVal Word As String) As Boolean
        ' The collection can be Nothing only through the NoiseWords setter, and then no word is
        ' noise. Otherwise the lower-cased word must equal an entry exactly: "The" matches "the",
        ' but "the," does not.
        If Not _NoiseWordsCollection Is Nothing Then
            If _NoiseWordsCollection.IndexOf(Word.ToLower) < 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ' Adds new Search Term to collection.
    Private Function AddSearchTerm(ByVal SearchTerm As String) As Boolean
        ' Terms are stored lower-cased and a repeat is skipped, so "Data data" records one term;
        ' getWhereClause ignores the Boolean result.
        If Not _SearchTermsArray.Contains(SearchTerm.ToLower) Then
            _SearchTermsArray.Add(SearchTerm.ToLower)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Called at the start of every getWhereClause call that passes the license test, so the term
    ''' list always describes only the latest call.
    ''' </summary>
    Private Function RemoveSearchTerm() As Boolean
        _SearchTermsArray.Clear()
        Return True
    End Function

    ' Returns list of all search terms.
    Public Function getSearchTermsArray() As ArrayList
        ' Returns the field itself rather than a copy, so the caller sees the list change on the
        ' next getWhereClause call, and any change the caller makes is seen by the other getters.
        Return _SearchTermsArray
    End Function

    Public Function getSearchTerms() As String()
        ' The array is declared with upper bound Count - 1, which for an empty list gives a
        ' zero-length array, so callers get an empty array rather than Nothing.
        Dim strArray(_SearchTermsArray.Count - 1) As String
        For i = 0 To _SearchTermsArray.Count - 1
            strArray(i) = _SearchTermsArray.Item(i)
        Next
        Return strArray
    End Function

    Public Function getSearchTermsString() As String
        Dim strReturn As String = ""
        For i = 0 To _SearchTermsArray.Count - 1
            ' Each term is followed by a carriage return, and the final Trim removes the last one:
            ' terms "alpha" and "beta" give "alpha", a CR, then "beta", and an empty list gives
            ' "".
            strReturn &= _SearchTermsArray.Item(i) & Chr(13)
        Next
        strReturn = strReturn.Trim
        Return strReturn
    End Function

    ' Converts a search character into its escaped form for the current SQL syntax.
    Private Function GetValidWordCharacters( _
       ByVal SearchCharacter As Char, _
       ByVal Backslash As Boolean, _
       ByVal Term As Boolean _
    ) As String
        ' Get the valid wrapped in single quotes and escaped search characters
        If _SQLSyntax = enuSQLSyntax.ANSIStandardSQL Then
            ' Returns the text that stands for one character inside the quoted term for the
            ' current _SQLSyntax. GetValidWordString passes the preceding-backslash flag as Term
            ' and its own caller's quote flag as Backslash. For ANSIStandardSQL, an unescaped * or
            ' ? becomes the LIKE wildcard % or _ when the configured wildcard includes it, while
            ' an escaped one stays literal; with the defaults, "dat*" gives "dat%".
            If SearchCharacter = "*" Then
                If Term Then
                    Return "*"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf SearchCharacter = "?" Then
                If Term Then
                    Return "?"
                Else
                    If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf SearchCharacter = "%" Then
                ' A typed % or _ is escaped with a backslash so that LIKE matches it literally,
                ' unless it was not escaped and the configured wildcard includes it; with the
                ' default settings, "50%" becomes "50\%".
                If Term Then
                    Return "\%"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "\_"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf SearchCharacter = "'" Then
                ' Doubling the single quote keeps the term inside the '...' literal that
                ' WriteSearchTerm writes around it: "it's" becomes "it''s".
                Return "''"
            ElseIf SearchCharacter = "\" Then
                ' A literal backslash is doubled so it is not read as the backslash that escapes %
                ' and _.
                Return "\\"
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.MSAccessSQL Then
            ' MSAccessSQL uses * and ? as LIKE wildcards and brackets for literals, so escaped or
            ' unconfigured * and ? are written as [*] and [?]; [ and # are bracketed too, so they
            ' match only themselves.
            If SearchCharacter = "*" Then
                If Term Then
                    Return "[*]"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "*"
                    Else
                        Return "[*]"
                    End If
                End If
            ElseIf SearchCharacter = "[" Then
                Return "[[]"
            ElseIf SearchCharacter = "#" Then
                Return "[#]"
            ElseIf SearchCharacter = "?" Then
                If Term Then
                    Return "[?]"
                Else
                    If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "?"
                    Else
                        Return "[?]"
                    End If
                End If
            ElseIf SearchCharacter = "%" Then
                ' In this syntax % and _ are ordinary characters; when the configuration names
                ' them as wildcards, an unescaped % is rewritten to * and an unescaped _ to ?, and
                ' otherwise they pass through unchanged.
                If Term Then
                    Return "%"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "*"
                    Else
                        Return "%"
                    End If
                End If
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "_"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "?"
                    Else
                        Return "_"
                    End If
                End If
            ElseIf SearchCharacter = "," Then
                ' Comma and full stop are bracketed as well, so each matches only itself.
                Return "[,]"
            ElseIf SearchCharacter = "." Then
                Return "[.]"
            ElseIf SearchCharacter = "'" Then
                Return "''"
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.MSSQLFullTextSearch Then
            ' For every logic except Boolean, anything that is not a letter, a digit or a single
            ' quote is removed, so in the word-list modes "e-mail" is searched as "email".
            If _SearchingLogic <> enuSearchingLogic.Boolean Then
                If SearchCharacter <> "'" And Not Char.IsLetterOrDigit(SearchCharacter) Then
                    Return ""
                End If
            End If
            ' Characters that carry meaning inside a CONTAINS string are kept only when Backslash
            ' is True, which GetValidWordString sets from its caller's quote flag. Outside a
            ' quoted phrase they are removed; inside one they survive, so the phrase keeps its
            ' spaces and punctuation.
            If SearchCharacter = "*" Then
                If Backslash Then Return "*" Else Return ""
            ElseIf SearchCharacter = "[" Then
                If Backslash Then Return "[" Else Return ""
            ElseIf SearchCharacter = "]" Then
                If Backslash Then Return "]" Else Return ""
            ElseIf SearchCharacter = "(" Then
                If Backslash Then Return "(" Else Return ""
            ElseIf SearchCharacter = ")" Then
                If Backslash Then Return ")" Else Return ""
            ElseIf SearchCharacter = " " Then
                If Backslash Then Return " " Else Return ""
            ElseIf SearchCharacter = "!" Then
                If Backslash Then Return "!" Else Return ""
            ElseIf SearchCharacter = "'" Then
                Return "''"
            ElseIf SearchCharacter = "," Then
                If Backslash Then Return "," Else Return ""
            ElseIf SearchCharacter = "^" Then
                Return "^"
            ElseIf SearchCharacter = "%" Then
                ' An escaped % or _ passes through unchanged; otherwise the wildcard settings
                ' decide whether it is rewritten to * or ? or left as it is.
                If Term Then
                    Return "%"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "*"
                    Else
                        Return "%"
                    End If
                End If
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "_"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "?"
                    Else
                        Return "_"
                    End If
                End If
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.MSSQLWithLikeKeyword Then
            ' MSSQLWithLikeKeyword uses brackets to make characters literal: an escaped or
            ' unconfigured % becomes [%], and [ itself becomes [[] so it cannot open a character
            ' range.
            If SearchCharacter = "*" Then
                If Term Then
                    Return "*"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf SearchCharacter = "[" Then
                Return "[[]"
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "[_]"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "[_]"
                    End If
                End If
            ElseIf SearchCharacter = "%" Then
                If Term Then
                    Return "[%]"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "[%]"
                    End If
                End If
            ElseIf SearchCharacter = "'" Then
                Return "''"
            ElseIf SearchCharacter = "?" Then
                If Term Then
                    Return "?"
                Else
                    If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.MySQLFullTextSearch Then
            ' For Sounds and About logic only, non-alphanumeric characters other than the single
            ' quote are removed; with Boolean and FormsOf they go on to the escape rules below.
            If _SearchingLogic = enuSearchingLogic.Sounds Or _SearchingLogic = enuSearchingLogic.About Then
                If SearchCharacter <> "'" And Not Char.IsLetterOrDigit(SearchCharacter) Then
                    Return ""
                End If
            End If
            If SearchCharacter = "*" Then
                If Term Then
                    Return "*"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf SearchCharacter = "?" Then
                If Term Then
                    Return "?"
                Else
                    If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf SearchCharacter = "%" Then
                If Term Then
                    Return "\%"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "\_"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf SearchCharacter = "\" Then
                Return "\\"
            ElseIf SearchCharacter = "'" Then
                Return "''"
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.MySQLWithLikeKeyword Then
            ' Here the wildcard setting is tested before the escape flag: with the asterisk
            ' configured, an unescaped * becomes % and an escaped one stays *, and without it
            ' every * stays literal.
            If SearchCharacter = "*" Then
                If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                    If Term Then
                        Return "*"
                    Else
                        Return "%"
                    End If
                Else
                    Return "*"
                End If
            ElseIf SearchCharacter = "\" Then
                ' A backslash is written as four, so that after the string literal and then LIKE
                ' each remove one level of escaping, one literal backslash is matched.
                Return "\\\\"
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "\_"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf SearchCharacter = "%" Then
                If Term Then
                    Return "\%"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf SearchCharacter = "?" Then
                If Term Then
                    Return "?"
                Else
                    If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf SearchCharacter = "'" Then
                Return "''"
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.OracleText Then
            ' For OracleText with any logic except Boolean, non-alphanumeric characters other than
            ' the single quote are removed right here.
            If _SearchingLogic <> enuSearchingLogic.Boolean Then
                If SearchCharacter <> "'" And Not Char.IsLetterOrDigit(SearchCharacter) Then
                    Return ""
                End If
            End If
            ' With Boolean logic, wildcards the configuration allows become % or _, and characters
            ' that act as operators in a CONTAINS query (brackets, braces, + - | \ , > ~) are
            ' replaced by a space, so they split the text instead of joining it.
            If _SearchingLogic = enuSearchingLogic.Boolean Then
                If SearchCharacter = "*" Then
                    If Term Then
                        Return " "
                    Else
                        If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                            Return "%"
                        Else
                            Return " "
                        End If
                    End If
                ElseIf SearchCharacter = "%" Then
                    If Term Then
                        Return " "
                    Else
                        If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                            Return "%"
                        Else
                            Return " "
                        End If
                    End If
                ElseIf SearchCharacter = "?" Then
                    If Term Then
                        Return "?"
                    Else
                        If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                            Return "_"
                        Else
                            Return "?"
                        End If
                    End If
                ElseIf SearchCharacter = "_" Then
                    If Term Then
                        Return " "
                    Else
                        If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                            Return "_"
                        Else
                            Return " "
                        End If
                    End If
                ElseIf SearchCharacter = "*" Then
                    Return " "
                ElseIf SearchCharacter = "[" Then
                    Return " "
                ElseIf SearchCharacter = "]" Then
                    Return " "
                ElseIf SearchCharacter = "(" Then
                    Return " "
                ElseIf SearchCharacter = ")" Then
                    Return " "
                ElseIf SearchCharacter = "+" Then
                    Return " "
                ElseIf SearchCharacter = "-" Then
                    Return " "
                ElseIf SearchCharacter = "|" Then
                    Return " "
                ElseIf SearchCharacter = "\" Then
                    Return " "
                ElseIf SearchCharacter = "{" Then
                    Return " "
                ElseIf SearchCharacter = "}" Then
                    Return " "
                ElseIf SearchCharacter = "_" Then
                    Return " "
                ElseIf SearchCharacter = "%" Then
                    Return " "
                ElseIf SearchCharacter = "'" Then
                    Return "''"
                ElseIf SearchCharacter = "," Then
                    Return " "
                ElseIf SearchCharacter = ">" Then
                    Return " "
                ElseIf SearchCharacter = "~" Then
                    Return " "
                End If
            Else
                If SearchCharacter = "*" Then
                    Return ""
                ElseIf SearchCharacter = "[" Then
                    Return ""
                ElseIf SearchCharacter = "]" Then
                    Return ""
                ElseIf SearchCharacter = "(" Then
                    Return ""
                ElseIf SearchCharacter = ")" Then
                    Return ""
                ElseIf SearchCharacter = "+" Then
                    Return ""
                ElseIf SearchCharacter = "-" Then
                    Return ""
                ElseIf SearchCharacter = "|" Then
                    Return ""
                ElseIf SearchCharacter = "\" Then
                    Return ""
                ElseIf SearchCharacter = "{" Then
                    Return ""
                ElseIf SearchCharacter = "}" Then
                    Return ""
                ElseIf SearchCharacter = "_" Then
                    Return ""
                ElseIf SearchCharacter = "%" Then
                    Return ""
                ElseIf SearchCharacter = "'" Then
                    Return "''"
                ElseIf SearchCharacter = "," Then
                    Return ""
                ElseIf SearchCharacter = ">" Then
                    Return ""
                ElseIf SearchCharacter = "~" Then
                    Return ""
                End If
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.OracleWithLikeKeyword Then
            ' OracleWithLikeKeyword follows the backslash escaping used for ANSIStandardSQL:
            ' literal % and _ become \% and \_, a backslash is doubled, and a configured * or ?
            ' maps to % or _.
            If SearchCharacter = "*" Then
                If Term Then
                    Return "*"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Asterisk Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf SearchCharacter = "\" Then
                Return "\\"
            ElseIf SearchCharacter = "_" Then
                If Term Then
                    Return "\_"
                Else
                    If _SingleWildCard = enuSingleWildCard.Underscore Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf SearchCharacter = "%" Then
                If Term Then
                    Return "\%"
                Else
                    If _MultipleWildCard = enuMultipleWildCard.Percent Or _MultipleWildCard = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf SearchCharacter = "?" Then
                If Term Then
                    Return "?"
                Else
                    If _SingleWildCard = enuSingleWildCard.Question Or _SingleWildCard = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf SearchCharacter = "'" Then
                Return "''"
            End If
        End If
        ' Any character no branch has returned for, including every letter and digit, comes back
        ' unchanged as a one-character string.
        Return SearchCharacter
    End Function

    ' Converts a search word into its escaped form for the current SQL syntax.
    Private Function GetValidWordString( _
       ByVal SearchString As String, _
       ByVal Term As Boolean _
    ) As String
        Dim i2 As Integer
        Dim strReturn As String = ""
        ' Works through the characters of SearchString one by one; the caller's Term flag is
        ' handed on unchanged to GetValidWordCharacters as its Backslash argument.
        Dim chArray() As Char = SearchString.ToCharArray
        Dim bCurrentCharIsBackslash As Boolean
        ' Get the valid wrapped in single quotes and escaped search characters
        i2 = 0
        bCurrentCharIsBackslash = False
        For i2 = 0 To chArray.Length - 1
            ' A backslash that is not itself escaped is dropped and only marks the next character
            ' as escaped; that next character, like any other, is translated with the flag, and
            ' the flag is then cleared. So "\\" yields one escaped backslash, "a\*" sends * as
            ' escaped, and a trailing lone backslash disappears.
            If chArray(i2) = "\" And Not bCurrentCharIsBackslash Then
                bCurrentCharIsBackslash = True
            Else
                strReturn = strReturn & GetValidWordCharacters(chArray(i2), Term, bCurrentCharIsBackslash)
                bCurrentCharIsBackslash = False
            End If
        Next
        ' A word that escaping reduced to nothing returns "" before any wildcard is added, and
        ' every caller treats "" as "no term".
        If strReturn = "" Then Return ""
        ' For the LIKE syntaxes, % is added at each side WhereToSearch leaves open, unless one is
        ' already there. With MiddleOfRecord "data" becomes "%data%", with EndOfRecord it becomes
        ' "%data", and ExactRecord adds nothing. A typed wildcard can already fill a side: with
        ' the default asterisk, "data*" becomes "data%", and then only the leading % is added.
        If _SQLSyntax = enuSQLSyntax.ANSIStandardSQL Or _SQLSyntax = enuSQLSyntax.MySQLWithLikeKeyword Or _SQLSyntax = enuSQLSyntax.MSSQLWithLikeKeyword Or _SQLSyntax = enuSQLSyntax.OracleWithLikeKeyword Then
            ' Use wild cards in aninsi sql syntax 
            If _WhereToSearch = enuWhereToSearch.EndOfRecord Then
                If Not strReturn.StartsWith("%") Then
                    strReturn = "%" & strReturn
                End If
            ElseIf _WhereToSearch = enuWhereToSearch.BeginningOfRecord Then
                If Not strReturn.EndsWith("%") Then
                    strReturn = strReturn & "%"
                End If
            ElseIf _WhereToSearch = enuWhereToSearch.MiddleOfRecord Then
                If Not strReturn.StartsWith("%") Then
                    strReturn = "%" & strReturn
                End If
                If Not strReturn.EndsWith("%") Then
                    strReturn = strReturn & "%"
                End If
            End If
        ElseIf _SQLSyntax = enuSQLSyntax.MSAccessSQL Then
            ' Use wild cards in ms access syntax
            If _WhereToSearch = enuWhereToSearch.EndOfRecord Then
                ' MSAccessSQL gets the same padding with * in place of %; the full-text syntaxes
                ' get no padding at all.
                If Not strReturn.StartsWith("*") Then
                    strReturn = "*" & strReturn
                End If
            ElseIf _WhereToSearch = enuWhereToSearch.BeginningOfRecord Then
                If Not strReturn.EndsWith("*") Then
                    strReturn = strReturn & "*"
                End If
            ElseIf _WhereToSearch = enuWhereToSearch.MiddleOfRecord Then
                If Not strReturn.StartsWith("*") Then
                    strReturn = "*" & strReturn
                End If
                If Not strReturn.EndsWith("*") Then
                    strReturn = strReturn & "*"
                End If
            End If
        End If
        Return strReturn
    End Function

    ' Write search term in 'WHERE' part of SQL statement string.
    Private Function WriteSearchTerm( _
       ByVal SearchTerm As String, _
       ByVal ColumnName As String, _
       ByVal QuoteInTerm As Boolean, _
       ByVal CurrentOperator As enuCurrentOperator, _
       ByVal NotOperatorExists As Boolean, _
       Optional ByVal iCount As Integer = 0 _
    ) As String
        Dim TermOperator As String
        Dim newPartWhereClause As String = ""
        ' CheckColumnName returns the name unchanged, so the lower-cased name from
        ' _SearchColumnsNameArray is written into the SQL exactly as stored.
        TermOperator = CheckColumnName(ColumnName)
        ' The joiner comes first, so the caller decides whether this predicate continues a chain;
        ' Disabled writes nothing, which callers use for the first predicate of a column group or
        ' bracket.
        If CurrentOperator = enuCurrentOperator.AND Then
            newPartWhereClause &= " AND"
        ElseIf CurrentOperator = enuCurrentOperator.OR Then
            newPartWhereClause &= " OR"
        End If
        If SQLSyntax = enuSQLSyntax.ANSIStandardSQL Or SQLSyntax = enuSQLSyntax.MSAccessSQL Or SQLSyntax = enuSQLSyntax.MSSQLWithLikeKeyword Or SQLSyntax = enuSQLSyntax.MySQLWithLikeKeyword Or SQLSyntax = enuSQLSyntax.OracleWithLikeKeyword Then
            ' The LIKE syntaxes give " [joiner] column [NOT] LIKE 'term'": with joiner AND, column
            ' title and term %data%, the result is " AND title LIKE '%data%'". SearchTerm is
            ' written as given, so it must already have been escaped by GetValidWordString.
            newPartWhereClause &= " " & TermOperator
            If NotOperatorExists Then newPartWhereClause &= " NOT"
            newPartWhereClause &= " LIKE '"
            newPartWhereClause &= SearchTerm
            newPartWhereClause &= "'"
        ElseIf SQLSyntax = enuSQLSyntax.MSSQLFullTextSearch Then
            ' For MSSQLFullTextSearch the NOT comes before the function. When QuoteInTerm is True,
            ' the term is wrapped in double quotes inside the single-quoted string, which makes it
            ' a phrase: " CONTAINS(title, '"big data"')".
            If NotOperatorExists Then newPartWhereClause &= " NOT"
            If SearchingLogic = enuSearchingLogic.Boolean Then
                newPartWhereClause &= " CONTAINS(" & TermOperator & ", '"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= SearchTerm
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "')"
            ElseIf SearchingLogic = enuSearchingLogic.About Or SearchingLogic = enuSearchingLogic.FormsOf Then
                ' About and FormsOf both write the same FORMSOF(INFLECTIONAL, ...) form.
                newPartWhereClause &= " CONTAINS(" & TermOperator & ", 'FORMSOF(INFLECTIONAL, "
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= SearchTerm
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= ")')"
            ElseIf SearchingLogic = enuSearchingLogic.Sounds Then
                ' Sounds compares the SOUNDEX codes of the term and the column and ignores
                ' QuoteInTerm.
                newPartWhereClause &= " SOUNDEX('" & SearchTerm & "') = SOUNDEX(" & TermOperator & ")"
            End If
        ElseIf SQLSyntax = enuSQLSyntax.MySQLFullTextSearch Then
            If NotOperatorExists Then newPartWhereClause &= " NOT"
            ' For MySQLFullTextSearch, Boolean and FormsOf both use BOOLEAN MODE and About uses
            ' QUERY EXPANSION, each as a MATCH on the one column; a negated Sounds predicate reads
            ' " NOT col SOUNDS LIKE 'term'".
            If SearchingLogic = enuSearchingLogic.Boolean Or SearchingLogic = enuSearchingLogic.FormsOf Then
                newPartWhereClause &= " MATCH (" & TermOperator & ") AGAINST ('"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= SearchTerm
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "' IN BOOLEAN MODE)"
            ElseIf SearchingLogic = enuSearchingLogic.About Then
                newPartWhereClause &= " MATCH (" & TermOperator & ") AGAINST ('"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= SearchTerm
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "' WITH QUERY EXPANSION)"
            ElseIf SearchingLogic = enuSearchingLogic.Sounds Then
                newPartWhereClause &= " " & TermOperator & " " & "SOUNDS LIKE '" & SearchTerm & "'"
            End If
        ElseIf SQLSyntax = enuSQLSyntax.OracleText Then
            ' For OracleText the whole predicate is wrapped in parentheses and the term is placed
            ' in braces. iCount becomes the CONTAINS label, so each predicate in one statement
            ' gets its own number from the caller's running iWordsCount, while the phrase path
            ' always passes 2. FormsOf prefixes the term with $, Sounds prefixes it with !, and
            ' About uses ABOUT(); each result is compared with > 0.
            newPartWhereClause &= "("
            If NotOperatorExists Then newPartWhereClause &= " NOT"
            If SearchingLogic = enuSearchingLogic.Boolean Then
                newPartWhereClause &= " CONTAINS(" & TermOperator & ", '"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "{" & SearchTerm & "}"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "', " & iCount & ") > 0"
            ElseIf SearchingLogic = enuSearchingLogic.FormsOf Then
                newPartWhereClause &= " CONTAINS(" & TermOperator & ", '$"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "{" & SearchTerm & "}"
                If QuoteInTerm Then newPartWhereClause &= Chr(34)
                newPartWhereClause &= "', " & iCount & ") > 0"
            ElseIf SearchingLogic = enuSearchingLogic.About Then
                newPartWhereClause &= " CONTAINS(" & TermOperator & ", ABOUT('{" & SearchTerm & "}'), " & iCount & ") > 0"
            ElseIf SearchingLogic = enuSearchingLogic.Sounds Then
                newPartWhereClause &= " CONTAINS(" & TermOperator & ", '!{" & SearchTerm & "}', " & iCount & ") > 0"
            End If
            newPartWhereClause &= ")"
        End If
        Return newPartWhereClause
    End Function

    ' Check if column has specified table name.
    Private Function CheckColumnName(ByVal ColumnName As String) As String
        ' Returns the name unchanged; every column name written into the SQL passes through this
        ' one point.
        Return ColumnName
    End Function

    ' Get columns name from search expression.
    Private Sub GetColumnName(ByRef SearchExpression As String, ByRef ColumnName As String, ByVal j As Integer, ByRef SearchExpressionCharArray() As Char)
        ' Changes SearchExpression and ColumnName through ByRef. j is ByVal, so the look-ahead
        ' below does not move the caller's position in the character array.
        Dim ColumnSeparatorIndex As Integer = 0
        If _UseColumnsFilter Then ' Look for column name if specified.
            ' Take column name if specified.
            If SearchExpression.IndexOf(":") > 0 Then
                ' A colon after the first character splits "title:data" into column "title" and
                ' term "data". If a backslash stands right before the colon, nothing changes and
                ' the colon stays in the term.
                ColumnSeparatorIndex = SearchExpression.IndexOf(":")
                If SearchExpression.Substring(ColumnSeparatorIndex - 1, 1) <> "\" Then
                    ColumnName = SearchExpression.Substring(0, ColumnSeparatorIndex)
                    SearchExpression = SearchExpression.Substring(ColumnSeparatorIndex + 1, SearchExpression.Length - ColumnSeparatorIndex - 1)
                    ColumnName = ColumnName.Trim
                    SearchExpression = SearchExpression.Trim
                End If
            ElseIf SearchExpression.IndexOf(":") = 0 Then
                ' A leading colon has no column name before it and is simply removed: ":data"
                ' becomes "data", with ColumnName unchanged.
                SearchExpression = SearchExpression.TrimStart(":")
            Else
                ' With no colon in the term, the characters after position j are scanned for the
                ' next non-space. If it is a colon, the whole term becomes the column name and the
                ' term is emptied; for "title :data", "title" becomes the column, and ":data"
                ' later loses its colon.
                While j < SearchExpressionCharArray.Length - 1
                    j = j + 1
                    If SearchExpressionCharArray(j) <> " " Then
                        If SearchExpressionCharArray(j) = ":" Then
                            ColumnName = SearchExpression
                            SearchExpression = ""
                        End If
                        Exit While
                    End If
                End While
            End If
            ' "*" means every search column. ColumnName is a ByRef local of getWhereClause that is
            ' not reset between terms, so once a term names a column, later terms without their
            ' own prefix stay restricted to it.
            If ColumnName = "" Then
                ColumnName = "*" ' Search in all columns
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the condition text for the whole search expression. After the license test it checks
    ''' for empty input and missing columns, then takes one of three paths by _TypeOfSearch, and
    ''' finally applies the IfError rule if nothing usable was produced. Message 105, or an
    ''' exception message from the license step, is returned in place of a clause.
    ''' </summary>
    Public Function getWhereClause(ByVal SearchExpression As String) As String
        ' get domain and server names
        Try
            ' Outside a web request HttpContext.Current is Nothing, so the property access throws
            ' and the catch falls back to the fixed short name; _LocalAddress then keeps its
            ' previous value.
            _LocalAddress = HttpContext.Current.Request.ServerVariables("LOCAL_ADDR")
            _WebSiteName = HttpContext.Current.Request.Url.Host
        Catch ex As Exception
            _WebSiteName = _WebSiteShortName
        End Try

        ' Licence code verification
        Try
            ' The call stops here with message 105, returned as the result text, only when both
            ' values are still Nothing.
            If _WebSiteName Is Nothing And _LocalAddress Is Nothing Then
                _strLastMessage = _ErrorMessage_105
                Return _strLastMessage
            End If
            ' Lower-casing happens before encoding, so a LicenseCode must be produced from the
            ' lower-case host name. The three tests below are tried in order, and the first match
            ' lets the call continue: the encoded short name against the built-in value, then the
            ' encoded host, then the encoded local address against LicenseCode.
            _WebSiteName = _WebSiteName.ToLower
            ' Validate license key based on license code and current webiste url
            If EncodeText(_WebSiteShortName, _CryptKey) = _WebSiteHashValue Then
            ElseIf EncodeText(_WebSiteName, _CryptKey) = _LicenseCode1 Then
            ElseIf EncodeText(_LocalAddress, _CryptKey) = _LicenseCode1 Then
            Else
                ' With no match, message 105 itself is returned where a clause is expected.
                _strLastMessage = _ErrorMessage_105
                Return _strLastMessage
            End If
        Catch CodeEx As Exception
            ' Any exception inside the test, such as EncodeText receiving a Nothing address, is
            ' not rethrown; its Message text becomes the return value.
            Return CodeEx.Message
        End Try

        ' Clear search terms array.
        RemoveSearchTerm()

        ' Line breaks become spaces and the ends are trimmed; this cleaned copy is what the empty
        ' test and every path below read.
        Dim LocalSearchString As String = SearchExpression
        LocalSearchString = LocalSearchString.Replace(vbCrLf, " ")
        LocalSearchString = LocalSearchString.Trim
        ' With the default TwoIsOne, " 2 = 1 " is a condition that is never true, so the query
        ' runs and returns no rows; EmptyString returns "", and ThrowException throws with message
        ' 101.
        If LocalSearchString = "" Then
            If _IfError = enuIfError.EmptyString Then
                Return ""
            ElseIf _IfError = enuIfError.TwoIsOne Then
                Return " 2 = 1 "
            ElseIf _IfError = enuIfError.ThrowException Then
                Throw New Exception(_ErrorMessage_101)
            Else
                _strLastMessage = _ErrorMessage_101
            End If
        End If
        ' The same three responses apply when no search columns are configured, this time with
        ' message 102.
        If _SearchColumnsNameArray.Count < 1 Then
            If _IfError = enuIfError.EmptyString Then
                Return ""
            ElseIf _IfError = enuIfError.TwoIsOne Then
                Return " 2 = 1 "
            ElseIf _IfError = enuIfError.ThrowException Then
                Throw New Exception(_ErrorMessage_102)
            Else
                _strLastMessage = _ErrorMessage_102
            End If
        End If

        ' Declare variables.
        Dim SearchExpressionStringArray() As String = SearchExpression.Split(" ")
        ' "*" is the column value meaning "every search column" until a term names one.
        Dim ColumnName As String = "*"
        Dim WhereClause As String = ""
        Dim ColumnSeparatorIndex As Integer = 0
        Dim WhereClausePart As String = ""
        Dim WhereClausePartTerm As String = ""
        Dim ColumnHasTerms As Boolean = False
        Dim WhereClauseStart As Boolean = False
        Dim CurrentTerm As String = ""
        ' Set CurrentOperator by default.
        Dim CurrentOperator As enuCurrentOperator = enuCurrentOperator.Disabled
        Dim NotOperatorExists As Boolean = False
        Dim Quote As Boolean = False
        Dim DoubleBackslash As Boolean = False
        ' iCount counts accepted terms and is tested against MaxSearchWordsNumber; iWordsCount
        ' counts written predicates and is passed to WriteSearchTerm as the OracleText label, so
        ' it keeps rising across columns.
        Dim iCount As Integer = 0
        Dim iWordsCount As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim SearchExpressionCharArray() As Char
        ' The Expression parser keeps one slot per search column in each of these arrays, because
        ' a term may apply to some columns only. SearchArray holds that column's finished text,
        ' TermQueryArray the text produced by the current character, BracketsArray the
        ' open-bracket depth, CurrentOperatorArray the joiner for the next predicate, and
        ' GroupStartArray whether the current group still has no term.
        Dim SearchArray() As String
        Dim TermQueryArray() As String
        Dim BracketsArray() As Integer
        Dim CurrentOperatorArray() As enuCurrentOperator
        Dim GroupStartArray() As Boolean

        Select Case _TypeOfSearch
            Case enuTypeOfSearch.AllWords, enuTypeOfSearch.AnyWord, enuTypeOfSearch.NotContainAllWords, enuTypeOfSearch.NotContainAnyWord
                ' For MySQLFullTextSearch with no colon anywhere in the text, one MATCH over all
                ' search columns is written instead of a predicate per column. With columns title
                ' and body, AllWords and "big data", the result is " MATCH(title, body) AGAINST
                ' ('+big, +data' IN BOOLEAN MODE)". Words are filtered here by length and count,
                ' not by the noise list.
                If _SQLSyntax = enuSQLSyntax.MySQLFullTextSearch And LocalSearchString.IndexOf(":") = -1 Then
                    ' MySQL Fulltext Syntax.
                    ' More than one column and without column selection.
                    If _MaxSearchWordsNumber = 0 Then Return " "
                    WhereClause = ""
                    SearchExpressionStringArray = LocalSearchString.Split(" ")
                    ' The NotContain types negate the whole MATCH.
                    If _TypeOfSearch = enuTypeOfSearch.NotContainAllWords Or _TypeOfSearch = enuTypeOfSearch.NotContainAnyWord Then
                        WhereClause &= " NOT"
                    End If
                    WhereClause &= " MATCH("
                    For j = 0 To _SearchColumnsNameArray.Count - 1
                        If j <> 0 Then WhereClause &= ", "
                        WhereClause &= CheckColumnName(_SearchColumnsNameArray.Item(j))
                    Next
                    WhereClause &= ") AGAINST ('"
                    WhereClausePart = ""
                    'Get the search words filters
                    For j = 0 To SearchExpressionStringArray.Length - 1
                        If _UseColumnsFilter Then
                            If SearchExpressionStringArray(k).IndexOf(":") > 0 Then
                                ColumnSeparatorIndex = SearchExpressionStringArray(k).IndexOf(":")
                                If SearchExpressionStringArray(k).Substring(ColumnSeparatorIndex - 1, 1) <> "\" Then
                                    ColumnName = SearchExpressionStringArray(k).Substring(0, ColumnSeparatorIndex)
                                    SearchExpressionStringArray(k) = SearchExpressionStringArray(k).Substring(ColumnSeparatorIndex + 1, SearchExpressionStringArray(k).Length - ColumnSeparatorIndex - 1)
                                    ColumnName = ColumnName.Trim
                                    SearchExpressionStringArray(k) = SearchExpressionStringArray(k).Trim
                                End If
                            ElseIf SearchExpressionStringArray(k).IndexOf(":") = 0 Then
                                SearchExpressionStringArray(k) = SearchExpressionStringArray(k).TrimStart(":")
                            Else
                                Me.k = k
                                While Me.k < SearchExpressionStringArray.Length - 1
                                    Me.k = Me.k + 1
                                    If SearchExpressionStringArray(Me.k) <> "" Then
                                        If SearchExpressionStringArray(Me.k).Substring(0, 1) = ":" Then
                                            ColumnName = SearchExpressionStringArray(k).ToString
                                            SearchExpressionStringArray(k) = ""
                                            Exit While
                                        End If
                                    End If
                                End While
                            End If
                            If ColumnName = "" Then ColumnName = "*"  ' Search in all columns
                        End If
                        If SearchExpressionStringArray(j).Length >= _MinSearchWordLength Then
                            ' Get the current search term
                            WhereClausePartTerm = GetValidWordString(SearchExpressionStringArray(j), False)
                            If WhereClausePartTerm <> "" Then
                                ' The limit is checked only after a word has produced a term, so
                                ' short or fully stripped words do not count towards
                                ' MaxSearchWordsNumber.
                                If iCount = _MaxSearchWordsNumber Then
                                    Exit For
                                End If
                                ' Terms are separated by ", " inside the AGAINST string; the +
                                ' added below for the all-words types marks each term as required.
                                If WhereClausePart <> "" Then
                                    WhereClausePart &= ", "
                                End If
                                If _TypeOfSearch = enuTypeOfSearch.AllWords Or _TypeOfSearch = enuTypeOfSearch.NotContainAllWords Then
                                    WhereClausePart &= "+"
                                End If ' A term without + is optional: a row with any of them matches
                                ' Add the term to search terms collection
                                AddSearchTerm(SearchExpressionStringArray(j))
                                iCount = iCount + 1
                                WhereClausePart &= WhereClausePartTerm
                                iWordsCount = iWordsCount + 1
                            End If
                        End If
                    Next
                    WhereClausePart &= "' IN BOOLEAN MODE)"
                    WhereClause &= WhereClausePart
                    ' Single column (More columns names defined in individual WHERE clause)
                Else
                    ' Otherwise one bracketed group is built per search column, and the groups are
                    ' joined by WhatColumns. With columns title and body, AllWords,
                    ' ANSIStandardSQL, MiddleOfRecord and "big data", the title group is " title
                    ' LIKE '%big%' AND title LIKE '%data%'", and the body group follows after " OR
                    ' ".
                    For j = 0 To _SearchColumnsNameArray.Count - 1
                        WhereClausePart = ""
                        ' The text is split again for each column because the column-prefix
                        ' handling below rewrites array elements in place.
                        SearchExpressionStringArray = LocalSearchString.Split(" ")
                        ColumnName = "*"
                        ColumnHasTerms = False
                        ' The word limit is counted per column, so each column gets up to
                        ' MaxSearchWordsNumber predicates.
                        iCount = 0
                        For k = 0 To SearchExpressionStringArray.Length - 1
                            SearchExpressionStringArray(k) = SearchExpressionStringArray(k).Trim
                            If SearchExpressionStringArray(k) <> "" Then
                                If _UseColumnsFilter Then
                                    ' Same colon rules as GetColumnName: "title:big" sets the
                                    ' column and leaves the word "big".
                                    If SearchExpressionStringArray(k).IndexOf(":") > 0 Then
                                        ColumnSeparatorIndex = SearchExpressionStringArray(k).IndexOf(":")
                                        If SearchExpressionStringArray(k).Substring(ColumnSeparatorIndex - 1, 1) <> "\" Then
                                            ColumnName = SearchExpressionStringArray(k).Substring(0, ColumnSeparatorIndex)
                                            SearchExpressionStringArray(k) = SearchExpressionStringArray(k).Substring(ColumnSeparatorIndex + 1, SearchExpressionStringArray(k).Length - ColumnSeparatorIndex - 1)
                                            ColumnName = ColumnName.Trim
                                            SearchExpressionStringArray(k) = SearchExpressionStringArray(k).Trim
                                        End If
                                    ElseIf SearchExpressionStringArray(k).IndexOf(":") = 0 Then
                                        SearchExpressionStringArray(k) = SearchExpressionStringArray(k).TrimStart(":")
                                    Else
                                        ' A word followed by a word that starts with a colon
                                        ' becomes the column name and is blanked, so "title :big"
                                        ' gives column title and then, once its leading colon is
                                        ' trimmed, the term big. ColumnName is reset only at the
                                        ' start of each column pass, so a prefix stays in force
                                        ' for the words after it.
                                        Me.k = k
                                        While Me.k < SearchExpressionStringArray.Length - 1
                                            Me.k = Me.k + 1
                                            If SearchExpressionStringArray(Me.k) <> "" Then
                                                If SearchExpressionStringArray(Me.k).Substring(0, 1) = ":" Then
                                                    ColumnName = SearchExpressionStringArray(k).ToString
                                                    SearchExpressionStringArray(k) = ""
                                                    Exit While
                                                End If
                                            End If
                                        End While
                                    End If
                                    If ColumnName = "" Then ColumnName = "*"  ' Search in all columns
                                End If
                                ' Quote is never set in this path, so the word is escaped as
                                ' unquoted text.
                                WhereClausePartTerm = GetValidWordString(SearchExpressionStringArray(k), Quote)
                                ' A word becomes a predicate only if it survives escaping, is not
                                ' a noise word, is at least MinSearchWordLength long, is within
                                ' the word limit, and either names the column being built or names
                                ' no column; AndAlso skips the column test once an earlier test
                                ' has failed.
                                If WhereClausePartTerm <> "" And Not IsNoiseWord(SearchExpressionStringArray(k)) And SearchExpressionStringArray(k).Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber AndAlso (_SearchColumnsNameArray.Item(j).ToUpper = ColumnName.ToUpper Or ColumnName = "*") Then
                                    ' The first predicate of a column group gets no joiner; later
                                    ' ones get AND for the all-words types and OR for the any-word
                                    ' types.
                                    If ColumnHasTerms Then
                                        If _TypeOfSearch = enuTypeOfSearch.AllWords Or _TypeOfSearch = enuTypeOfSearch.NotContainAllWords Then
                                            CurrentOperator = enuCurrentOperator.AND
                                        ElseIf _TypeOfSearch = enuTypeOfSearch.AnyWord Or _TypeOfSearch = enuTypeOfSearch.NotContainAnyWord Then
                                            CurrentOperator = enuCurrentOperator.OR
                                        End If
                                    Else
                                        CurrentOperator = enuCurrentOperator.Disabled
                                    End If
                                    NotOperatorExists = False
                                    ' The NotContain types negate every predicate:
                                    ' NotContainAllWords gives " title NOT LIKE '%big%' AND title
                                    ' NOT LIKE '%data%'", so a row must contain none of the words,
                                    ' while NotContainAnyWord joins the same negations with OR.
                                    If _TypeOfSearch = enuTypeOfSearch.NotContainAllWords Or _TypeOfSearch = enuTypeOfSearch.NotContainAnyWord Then
                                        NotOperatorExists = True
                                    End If
                                    iWordsCount = iWordsCount + 1

                                    WhereClausePart &= WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(j), False, CurrentOperator, NotOperatorExists, iWordsCount)

                                    AddSearchTerm(SearchExpressionStringArray(k))
                                    iCount = iCount + 1
                                    ColumnHasTerms = True
                                End If
                            End If
                        Next
                        ' Columns that received no predicate are left out entirely, and
                        ' WhereClauseStart decides whether a joiner is needed before the next
                        ' group.
                        If WhereClausePart.Trim <> "" Then
                            If WhereClauseStart Then
                                If WhatColumns = enuWhatColumns.AnyColumn Then
                                    WhereClause &= " OR "
                                Else
                                    WhereClause &= " AND "
                                End If
                            End If
                            WhereClause &= " ( " & WhereClausePart & " ) "
                            WhereClauseStart = True
                        End If
                    Next
                End If
            Case enuTypeOfSearch.ExactPhrase, enuTypeOfSearch.NotContainPhrase
                ' ExactPhrase always builds a clause; NotContainPhrase builds one only with
                ' Boolean logic, and otherwise nothing is written, so the final empty check
                ' answers according to IfError.
                If _TypeOfSearch = enuTypeOfSearch.ExactPhrase Or _SearchingLogic = enuSearchingLogic.Boolean Then
                    For j = 0 To _SearchColumnsNameArray.Count - 1
                        WhereClausePart = ""
                        ColumnHasTerms = False
                        ' The whole cleaned text is one term, escaped with the quote flag on, so
                        ' the full-text syntaxes keep its spaces. The noise and length tests apply
                        ' to the whole phrase, and no word limit applies.
                        WhereClausePartTerm = GetValidWordString(LocalSearchString, True)
                        If WhereClausePartTerm <> "" And Not IsNoiseWord(LocalSearchString) And LocalSearchString.Length >= _MinSearchWordLength Then
                            If _TypeOfSearch = enuTypeOfSearch.ExactPhrase Then
                                NotOperatorExists = False
                            Else
                                NotOperatorExists = True
                            End If
                            ' QuoteInTerm True makes the full-text syntaxes treat the term as a
                            ' phrase, and the fixed 2 is the OracleText label; NotContainPhrase
                            ' writes a single negated predicate per column.
                            WhereClausePart = WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(j), True, enuCurrentOperator.Disabled, NotOperatorExists, 2)
                            AddSearchTerm(LocalSearchString)
                        End If
                        If WhereClausePart.Trim <> "" Then
                            If WhereClauseStart Then
                                If WhatColumns = enuWhatColumns.AnyColumn Then
                                    WhereClause &= " OR "
                                Else
                                    WhereClause &= " AND "
                                End If
                            End If
                            WhereClause &= " ( " & WhereClausePart & " ) "
                            WhereClauseStart = True
                        End If
                    Next
                    ' iWordsCount is set to 1 after the loop, whatever was built.
                    iWordsCount = 1
                End If
            ' Expression mode reads the text one character at a time. Spaces, brackets and, when
            ' UseSpecialCharacters is on, +, | and - end the current word. A finished word is
            ' either an operator keyword, which changes the pending joiner or the NOT flag, or a
            ' term, which is written for every column it applies to; double quotes collect a
            ' phrase, and a backslash makes the next special character literal.
            Case enuTypeOfSearch.Expression
                SearchExpressionCharArray = LocalSearchString.ToCharArray
                Dim iSearchColumnsCount As Integer = _SearchColumnsNameArray.Count
                ' ReDim with the column count gives Count + 1 slots, one more than the loops use.
                ReDim TermQueryArray(iSearchColumnsCount)
                ReDim SearchArray(iSearchColumnsCount)
                ReDim BracketsArray(iSearchColumnsCount)
                ReDim CurrentOperatorArray(iSearchColumnsCount)
                ReDim GroupStartArray(iSearchColumnsCount)
                ' Clear operators.
                For j = 0 To _SearchColumnsNameArray.Count - 1
                    ' Each column starts with no pending joiner and at the start of a group, so
                    ' its first predicate is written without AND or OR.
                    CurrentOperatorArray(j) = enuCurrentOperator.Disabled
                    GroupStartArray(j) = True
                Next
                ' Search for each character == char.
                For j = 0 To SearchExpressionCharArray.Length - 1
                    'check if the search expression contains the quotes
                    If SearchExpressionCharArray(j) = Chr(34) And _SearchingLogic = enuSearchingLogic.Boolean Then
                        ' Double quotes act as phrase marks only with Boolean logic; otherwise
                        ' they fall through and are treated like any other character. A quote that
                        ' directly follows an escaping backslash is added to the word instead.
                        If Not DoubleBackslash Then
                            ' Expression must be inside quote and without any operators.
                            If Quote Then
                                ' Closing quote character.
                                If CurrentTerm <> "" Then
                                    If _UseColumnsFilter Then
                                        ' A closing quote ends the phrase: the collected text goes
                                        ' through the same column, escape, length, limit and noise
                                        ' tests as a word, but is written with QuoteInTerm True.
                                        GetColumnName(CurrentTerm, ColumnName, j, SearchExpressionCharArray)
                                    Else
                                        ColumnName = "*"
                                    End If
                                    WhereClausePartTerm = GetValidWordString(CurrentTerm, Quote)
                                    If WhereClausePartTerm <> "" And CurrentTerm.Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber And Not IsNoiseWord(CurrentTerm) Then
                                        For k = 0 To _SearchColumnsNameArray.Count - 1
                                            If _SearchColumnsNameArray.Item(k).ToUpper = ColumnName.ToUpper Or ColumnName = "*" Then
                                                iWordsCount = iWordsCount + 1
                                                ' TermQueryArray is emptied after every character,
                                                ' so assigning here has the same effect as
                                                ' appending.
                                                TermQueryArray(k) = WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(k), True, CurrentOperatorArray(k), NotOperatorExists, iWordsCount)
                                                ' After a term, the next joiner defaults to
                                                ' DefaultOperator, so "big data" with the default
                                                ' AND needs both words. This assignment relies on
                                                ' enuDefaultOperator and enuCurrentOperator sharing
                                                ' the values 0 for AND and 1 for OR.
                                                CurrentOperatorArray(k) = _DefaultOperator
                                                GroupStartArray(k) = False
                                            End If
                                        Next
                                        AddSearchTerm(CurrentTerm)
                                        iCount = iCount + 1
                                        ' A NOT applies to one term only and is cleared once a
                                        ' term is accepted.
                                        NotOperatorExists = False
                                    End If
                                End If
                                ' The quote state and the word are cleared even when the phrase
                                ' was empty or rejected.
                                Quote = False
                                CurrentTerm = ""
                            Else
                                ' Opening quote character.
                                Quote = True
                            End If
                        Else
                            ' Quote char is preceded by valid backslash.
                            CurrentTerm &= SearchExpressionCharArray(j)
                            DoubleBackslash = False
                        End If
                    ElseIf Quote Then
                        ' Expression must be inside the quote and without any operators.
                        CurrentTerm &= SearchExpressionCharArray(j)
                    ElseIf SearchExpressionCharArray(j) = " " Then
                        'White space character.

                        ' Trim search expression. Backslash is an escape character. 
                        ' Set boolean operator if necessary.
                        CurrentTerm = CurrentTerm.Trim
                        ' Keywords are compared in upper case on both sides. "big OR data" on
                        ' column title gives " title LIKE '%big%' OR title LIKE '%data%'". AND and
                        ' OR set the joiner for every column, while NOT only sets the flag for the
                        ' next term.
                        If CurrentTerm.ToUpper = _KeywordAND.ToUpper Then
                            CurrentTerm = ""
                            ' Set boolean AND operator if necessary.
                            For k = 0 To _SearchColumnsNameArray.Count - 1
                                CurrentOperatorArray(k) = enuCurrentOperator.AND
                            Next
                        ElseIf CurrentTerm.ToUpper = _KeywordOR.ToUpper Then
                            CurrentTerm = ""
                            ' Set boolean OR operator if necessary.
                            For k = 0 To _SearchColumnsNameArray.Count - 1
                                CurrentOperatorArray(k) = enuCurrentOperator.OR
                            Next
                        ElseIf CurrentTerm.ToUpper = _KeywordNot.ToUpper Then
                            CurrentTerm = ""
                            ' Set boolean NOT operator if necessary.
                            NotOperatorExists = True
                        ElseIf CurrentTerm <> "" Then
                            ' For a plain word, any column prefix is taken off first; the word
                            ' then goes through the same tests as in the other modes and is
                            ' written for each column it applies to.
                            If _UseColumnsFilter Then
                                GetColumnName(CurrentTerm, ColumnName, j, SearchExpressionCharArray)
                            Else
                                ColumnName = "*"
                            End If
                            WhereClausePartTerm = GetValidWordString(CurrentTerm, Quote)
                            If WhereClausePartTerm <> "" And CurrentTerm.Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber And Not IsNoiseWord(CurrentTerm) Then
                                For k = 0 To _SearchColumnsNameArray.Count - 1
                                    If _SearchColumnsNameArray.Item(k).ToUpper = ColumnName.ToUpper Or ColumnName = "*" Then
                                        iWordsCount = iWordsCount + 1
                                        TermQueryArray(k) = WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(k), False, CurrentOperatorArray(k), NotOperatorExists, iWordsCount)
                                        CurrentOperatorArray(k) = _DefaultOperator
                                        GroupStartArray(k) = False
                                    End If
                                Next
                                AddSearchTerm(CurrentTerm)
                                iCount = iCount + 1
                                NotOperatorExists = False
                            End If
                            CurrentTerm = ""
                        Else
                            CurrentTerm = ""
                        End If
                        ' Any backslash escape still pending is dropped at a space, so a backslash
                        ' just before a space escapes nothing.
                        DoubleBackslash = False
                        ' Plus char. AND operator. Pipe char. OR operator.
                    ElseIf SearchExpressionCharArray(j) = "+" Or SearchExpressionCharArray(j) = "|" Then
                        ' An escaped + or | becomes part of the word.
                        If DoubleBackslash Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                            DoubleBackslash = False
                        ElseIf Quote Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                        ElseIf _UseSpecialCharacters Then
                            ' The word before + or | is flushed first. A keyword found there is
                            ' discarded without setting a joiner, because the character itself
                            ' sets AND or OR next; so "big+data" behaves like "big AND data".
                            CurrentTerm = CurrentTerm.Trim
                            If CurrentTerm.ToUpper = _KeywordAND.ToUpper Then
                                CurrentTerm = ""
                            ElseIf CurrentTerm.ToUpper = _KeywordOR.ToUpper Then
                                CurrentTerm = ""
                            ElseIf CurrentTerm.ToUpper = _KeywordNot.ToUpper Then
                                CurrentTerm = ""
                                NotOperatorExists = True
                            ElseIf CurrentTerm <> "" Then
                                If _UseColumnsFilter Then
                                    GetColumnName(CurrentTerm, ColumnName, j, SearchExpressionCharArray)
                                Else
                                    ColumnName = "*"
                                End If
                                WhereClausePartTerm = GetValidWordString(CurrentTerm, Quote)
                                If WhereClausePartTerm <> "" And CurrentTerm.Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber And Not IsNoiseWord(CurrentTerm) Then
                                    For k = 0 To _SearchColumnsNameArray.Count - 1
                                        If _SearchColumnsNameArray.Item(k).ToUpper = ColumnName.ToUpper Or ColumnName = "*" Then
                                            iWordsCount = iWordsCount + 1
                                            TermQueryArray(k) = WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(k), False, CurrentOperatorArray(k), NotOperatorExists, iWordsCount)
                                            GroupStartArray(k) = False
                                            CurrentOperatorArray(k) = _DefaultOperator
                                        End If
                                    Next
                                    AddSearchTerm(CurrentTerm)
                                    iCount = iCount + 1
                                    NotOperatorExists = False
                                End If
                            End If
                            CurrentTerm = ""
                            ' The joiner is set after the flush, so it joins the flushed word to
                            ' the following one.
                            For k = 0 To _SearchColumnsNameArray.Count - 1
                                If SearchExpressionCharArray(j) = "+" Then
                                    CurrentOperatorArray(k) = enuCurrentOperator.AND
                                Else
                                    CurrentOperatorArray(k) = enuCurrentOperator.OR
                                End If
                            Next
                        Else
                            ' With UseSpecialCharacters off, the character stays in the word.
                            CurrentTerm &= SearchExpressionCharArray(j)
                        End If
                        ' Minus char. NOT operator.
                    ElseIf SearchExpressionCharArray(j) = "-" Then
                        If DoubleBackslash Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                            DoubleBackslash = False
                        ElseIf Quote Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                        ElseIf _UseSpecialCharacters = False Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                        Else
                            ' A minus ends the current word like a space and then sets NOT for the
                            ' following term: "big -data" with the default AND gives " title LIKE
                            ' '%big%' AND title NOT LIKE '%data%'". Inside a word it splits the
                            ' word, so "e-mail" yields "e", dropped as too short, followed by a
                            ' negated "mail".
                            CurrentTerm = CurrentTerm.Trim
                            If CurrentTerm.ToUpper = _KeywordAND.ToUpper Then
                                CurrentTerm = ""
                                For k = 0 To _SearchColumnsNameArray.Count - 1
                                    CurrentOperatorArray(k) = enuCurrentOperator.AND
                                Next
                            ElseIf CurrentTerm.ToUpper = _KeywordOR.ToUpper Then
                                CurrentTerm = ""
                                For k = 0 To _SearchColumnsNameArray.Count - 1
                                    CurrentOperatorArray(k) = enuCurrentOperator.OR
                                Next
                            ElseIf CurrentTerm.ToUpper = _KeywordNot.ToUpper Then
                                CurrentTerm = ""
                                NotOperatorExists = True
                            ElseIf CurrentTerm <> "" Then
                                If _UseColumnsFilter Then
                                    GetColumnName(CurrentTerm, ColumnName, j, SearchExpressionCharArray)
                                Else
                                    ColumnName = "*"
                                End If
                                WhereClausePartTerm = GetValidWordString(CurrentTerm, Quote)
                                If WhereClausePartTerm <> "" And CurrentTerm.Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber And Not IsNoiseWord(CurrentTerm) Then
                                    For k = 0 To _SearchColumnsNameArray.Count - 1
                                        If _SearchColumnsNameArray.Item(k).ToUpper = ColumnName.ToUpper Or ColumnName = "*" Then
                                            iWordsCount = iWordsCount + 1
                                            TermQueryArray(k) = WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(k), False, CurrentOperatorArray(k), NotOperatorExists, iWordsCount)
                                            CurrentOperatorArray(k) = _DefaultOperator
                                            GroupStartArray(k) = False
                                        End If
                                    Next
                                    AddSearchTerm(CurrentTerm)
                                    iCount = iCount + 1
                                End If
                            End If
                            CurrentTerm = ""
                            NotOperatorExists = True
                        End If
                        ' Backslash char.
                    ElseIf SearchExpressionCharArray(j) = "\" Then
                        ' The first backslash only arms the escape; a second one adds a literal
                        ' backslash to the word and disarms it.
                        If DoubleBackslash Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                            DoubleBackslash = False
                        Else
                            DoubleBackslash = True
                        End If
                        ' Bracket char. Must be outside of Quote.
                    ElseIf (SearchExpressionCharArray(j) = "(") Or (SearchExpressionCharArray(j) = ")") Then
                        If Quote Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                        ElseIf DoubleBackslash Then
                            CurrentTerm &= SearchExpressionCharArray(j)
                            DoubleBackslash = False
                        Else
                            ' Trim search expression. Backslash is an escape character. 
                            ' Set boolean operator if necessary.
                            CurrentTerm = CurrentTerm.Trim
                            If CurrentTerm.ToUpper = _KeywordAND.ToUpper Then
                                CurrentTerm = ""
                                ' Set boolean AND operator if necessary.
                                For k = 0 To _SearchColumnsNameArray.Count - 1
                                    CurrentOperatorArray(k) = enuCurrentOperator.AND
                                Next
                            ElseIf CurrentTerm.ToUpper = _KeywordOR.ToUpper Then
                                CurrentTerm = ""
                                ' Set boolean OR operator if necessary.
                                For k = 0 To _SearchColumnsNameArray.Count - 1
                                    CurrentOperatorArray(k) = enuCurrentOperator.OR
                                Next
                            ElseIf CurrentTerm.ToUpper = _KeywordNot.ToUpper Then
                                CurrentTerm = ""
                                NotOperatorExists = True
                            ElseIf CurrentTerm <> "" Then
                                If _UseColumnsFilter Then
                                    GetColumnName(CurrentTerm, ColumnName, j, SearchExpressionCharArray)
                                Else
                                    ColumnName = "*"
                                End If
                                WhereClausePartTerm = GetValidWordString(CurrentTerm, Quote)
                                If WhereClausePartTerm <> "" And CurrentTerm.Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber And Not IsNoiseWord(CurrentTerm) Then
                                    For k = 0 To _SearchColumnsNameArray.Count - 1
                                        If _SearchColumnsNameArray.Item(k).ToUpper = ColumnName.ToUpper Or ColumnName = "*" Then
                                            iWordsCount = iWordsCount + 1
                                            TermQueryArray(k) = TermQueryArray(k) & WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(k), False, CurrentOperatorArray(k), NotOperatorExists, iWordsCount)
                                            GroupStartArray(k) = False
                                            CurrentOperatorArray(k) = _DefaultOperator
                                        End If
                                    Next
                                    AddSearchTerm(CurrentTerm)
                                    iCount = iCount + 1
                                    NotOperatorExists = False
                                End If
                            End If
                            CurrentTerm = ""
                            ' After the word is flushed, an opening bracket raises the depth,
                            ' writes the pending joiner and any NOT, then " (", and starts a new
                            ' group with no joiner. "big NOT (red OR blue)" therefore gives "
                            ' title LIKE '%big%' AND NOT ( title LIKE '%red%' OR title LIKE
                            ' '%blue%' )". A closing bracket with no open bracket is ignored.
                            For k = 0 To _SearchColumnsNameArray.Count - 1
                                If SearchExpressionCharArray(j) = "(" Then
                                    BracketsArray(k) = BracketsArray(k) + 1
                                    If CurrentOperatorArray(k) = enuCurrentOperator.AND Then
                                        TermQueryArray(k) = TermQueryArray(k) & " AND"
                                    ElseIf CurrentOperatorArray(k) = enuCurrentOperator.OR Then
                                        TermQueryArray(k) = TermQueryArray(k) & " OR"
                                    End If
                                    ' Set NOT operator before opening bracket 
                                    If NotOperatorExists Then TermQueryArray(k) = TermQueryArray(k) & " NOT"
                                    TermQueryArray(k) = TermQueryArray(k) & " ("
                                    GroupStartArray(k) = True
                                    CurrentOperatorArray(k) = enuCurrentOperator.Disabled
                                ElseIf BracketsArray(k) > 0 Then
                                    BracketsArray(k) = BracketsArray(k) - 1
                                    If GroupStartArray(k) Then
                                        ' The open bracket is already in SearchArray: take it back from there
                                        TermQueryArray(k) = SearchArray(k).TrimEnd()
                                        SearchArray(k) = ""
                                        TermQueryArray(k) = TermQueryArray(k).TrimEnd("(").TrimEnd()
                                        If TermQueryArray(k).EndsWith(" NOT") Then
                                            TermQueryArray(k) = TermQueryArray(k).Substring(0, TermQueryArray(k).Length - 4)
                                        End If
                                        If TermQueryArray(k).EndsWith(" AND") Then
                                            TermQueryArray(k) = TermQueryArray(k).Substring(0, TermQueryArray(k).Length - 4)
                                        ElseIf TermQueryArray(k).EndsWith(" OR") Then
                                            TermQueryArray(k) = TermQueryArray(k).Substring(0, TermQueryArray(k).Length - 3)
                                        End If
                                    Else
                                        TermQueryArray(k) = TermQueryArray(k) & " )"
                                    End If
                                    ' Where a group was taken back at the start of the clause or of its own group, no term has come yet
                                    GroupStartArray(k) = TermQueryArray(k) = "" OrElse TermQueryArray(k).EndsWith("(")
                                    ' After a group closes, the next joiner is DefaultOperator,
                                    ' unless the close left the parser at the very start of the
                                    ' clause or of an enclosing group, where no joiner may be
                                    ' written.
                                    If GroupStartArray(k) Then CurrentOperatorArray(k) = enuCurrentOperator.Disabled Else CurrentOperatorArray(k) = _DefaultOperator
                                End If
                            Next
                            ' NOT is cleared here, so it applies at most to the group it opened,
                            ' and a NOT just before ")" is dropped.
                            NotOperatorExists = False
                        End If
                        ' Trunckated (:) char.
                        ' Backslash is used to escape that char. (\:)
                        ' Must be outside of Quote.
                    ElseIf SearchExpressionCharArray(j) = ":" Then
                        ' A colon is kept in the word for GetColumnName to split on. An escaped
                        ' colon gets its backslash put back in front of it, so GetColumnName
                        ' leaves "a\:b" whole and GetValidWordString then drops the backslash,
                        ' searching for "a:b".
                        CurrentTerm &= SearchExpressionCharArray(j)
                        If DoubleBackslash Then
                            CurrentTerm = CurrentTerm.Insert(CurrentTerm.Length - 1, "\")
                            DoubleBackslash = False
                        End If
                    ElseIf j = SearchExpressionCharArray.Length - 1 Then
                        ' Word String (Last string char).
                        CurrentTerm &= SearchExpressionCharArray(j).ToString
                        ' The last character completes the final word, which is processed here
                        ' because no separator follows it; since the text was trimmed, this
                        ' character is never a space.
                        CurrentTerm = CurrentTerm.Trim
                        If CurrentTerm.ToUpper = _KeywordAND.ToUpper Then
                            CurrentTerm = ""
                            ' Set boolean AND operator if necessary.
                            For k = 0 To _SearchColumnsNameArray.Count - 1
                                CurrentOperatorArray(k) = enuCurrentOperator.AND
                            Next
                        ElseIf CurrentTerm.ToUpper = _KeywordOR.ToUpper Then
                            CurrentTerm = ""
                            ' Set boolean OR operator if necessary.
                            For k = 0 To _SearchColumnsNameArray.Count - 1
                                CurrentOperatorArray(k) = enuCurrentOperator.OR
                            Next
                        ElseIf CurrentTerm.ToUpper = _KeywordNot.ToUpper Then
                            CurrentTerm = ""
                            NotOperatorExists = True
                        ElseIf CurrentTerm <> "" Then
                            If _UseColumnsFilter Then
                                GetColumnName(CurrentTerm, ColumnName, j, SearchExpressionCharArray)
                            Else
                                ColumnName = "*"
                            End If
                            WhereClausePartTerm = GetValidWordString(CurrentTerm, Quote)
                            If WhereClausePartTerm <> "" And CurrentTerm.Length >= _MinSearchWordLength And iCount < _MaxSearchWordsNumber And Not IsNoiseWord(CurrentTerm) Then
                                For k = 0 To _SearchColumnsNameArray.Count - 1
                                    If _SearchColumnsNameArray.Item(k).ToUpper = ColumnName.ToUpper Or ColumnName = "*" Then
                                        iWordsCount = iWordsCount + 1
                                        TermQueryArray(k) = TermQueryArray(k) & WriteSearchTerm(WhereClausePartTerm, _SearchColumnsNameArray.Item(k), False, CurrentOperatorArray(k), NotOperatorExists, iWordsCount)
                                        CurrentOperatorArray(k) = _DefaultOperator
                                    End If
                                Next
                                AddSearchTerm(CurrentTerm)
                                iCount = iCount + 1
                            End If
                        End If
                        ' Regular char.
                    Else
                        CurrentTerm &= SearchExpressionCharArray(j).ToString
                    End If
                    ' After each character, whatever it produced for a column is moved into that
                    ' column's SearchArray, which leaves TermQueryArray empty for the next
                    ' character.
                    For k = 0 To _SearchColumnsNameArray.Count - 1
                        If TermQueryArray(k) <> "" Then
                            SearchArray(k) = SearchArray(k) & TermQueryArray(k)
                            TermQueryArray(k) = ""
                        End If
                    Next
                Next
                For k = 0 To _SearchColumnsNameArray.Count - 1
                    ' Close the brackets left open
                    While BracketsArray(k) > 0
                        ' Brackets still open at the end are closed, so "big (red OR blue" is
                        ' completed with " )".
                        SearchArray(k) = SearchArray(k) & " )"
                        BracketsArray(k) = BracketsArray(k) - 1
                    End While
                    ' Columns are joined as in the other modes, with OR for AnyColumn and AND
                    ' otherwise, and a column that got no text is skipped.
                    If SearchArray(k) <> "" Then
                        If WhereClauseStart Then
                            If WhatColumns = enuWhatColumns.AnyColumn Then
                                WhereClause &= " OR"
                            Else
                                WhereClause &= " AND"
                            End If
                        End If
                        WhereClause &= " ( " & SearchArray(k) & " ) "
                        WhereClauseStart = True
                    End If
                Next
        End Select
        ' A clause with no recorded search term is treated as empty even if text was written. For
        ' example, the MySQL full-text form with every word filtered out, " MATCH(title) AGAINST
        ' ('' IN BOOLEAN MODE)", gets the IfError response with message 103 instead of being
        ' returned.
        If WhereClause = "" Or _SearchTermsArray.Count < 1 Then
            If _IfError = enuIfError.EmptyString Then
                Return ""
            ElseIf _IfError = enuIfError.TwoIsOne Then
                Return " 2 = 1 "
            ElseIf _IfError = enuIfError.ThrowException Then
                Throw New Exception(_ErrorMessage_103)
            Else
                _strLastMessage = _ErrorMessage_103
            End If
        End If
        Return WhereClause
    End Function

    ''' <summary>
    ''' Uses the current Text of this TextBox as the search expression.
    ''' </summary>
    Public Function getWhereClause() As String
        Return getWhereClause(Me.Text)
    End Function
#End Region

    ' Constructor
    Public Sub New()
        ' Add validation key to assembly for licensing.
        LicenseManager.Validate(GetType(WebSearchControl))
        ' The default noise words (English words, the digits, "$" and single letters) are loaded
        ' into this instance's collection once; NoiseWords, AddNoiseWord and the remove methods
        ' change only this collection.
        _NoiseWordsCollection.AddRange(_DefaultNoiseWords)
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Fixed value compared with the EncodeText result for the short name in the first license test
    ''' of getWhereClause.
    ''' </summary>
    Private _WebSiteHashValue As String = "pAALyFC+Y1jQ1g/7BoGNxQ=="
#End Region


#Region "Crypt Code"

    ' Encrypt string Text with key CryptKey.
    Private Function EncodeText(ByVal Text As String, ByVal CryptKey As String) As String
        ' Kreiranje MD5 niza bajtova od key
        Dim MD5 As System.Security.Cryptography.MD5CryptoServiceProvider = _
           New System.Security.Cryptography.MD5CryptoServiceProvider
        ' The key string is hashed with MD5, giving 16 bytes, which TripleDES accepts as a
        ' two-part key; the same key string therefore always produces the same key.
        Dim md5Key() As Byte = _
           MD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CryptKey))
        MD5 = Nothing

        ' Encrypt
        Dim Tdes As System.Security.Cryptography.TripleDESCryptoServiceProvider = _
           New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Tdes.Key = md5Key
        ' ECB mode ignores any IV, and together with the provider's default padding this makes the
        ' output depend only on the text and the key, which the equality tests in getWhereClause
        ' rely on.
        Tdes.Mode = System.Security.Cryptography.CipherMode.ECB
        ' Encoding.ASCII turns every non-ASCII character into "?" before encryption, so two names
        ' that differ only in such characters encode alike.
        Dim byteText() As Byte = _
           System.Text.Encoding.ASCII.GetBytes(Text)
        ' The ciphertext is returned as Base64, which is the form LicenseCode must hold.
        Dim encodedText As String = _
           Convert.ToBase64String(Tdes.CreateEncryptor(). _
             TransformFinalBlock(byteText, 0, byteText.Length))
        Tdes = Nothing

        ' Tekst koji je enkriptovan
        Return encodedText
    End Function

#End Region


#Region "Enumerations"
    ''' <summary>
    ''' Within WriteSearchTerm only the full-text syntaxes read this. It also controls character
    ''' stripping in GetValidWordCharacters and whether double quotes form phrases in Expression
    ''' mode.
    ''' </summary>
    Public Enum enuSearchingLogic
        [Boolean]
        Sounds
        FormsOf
        About
    End Enum

    ''' <summary>
    ''' getWhereClause sorts these into three paths: the four word types split on spaces,
    ''' ExactPhrase and NotContainPhrase use the whole text, and Expression runs the character
    ''' parser.
    ''' </summary>
    Public Enum enuTypeOfSearch
        ExactPhrase
        AllWords
        AnyWord
        Expression
        NotContainPhrase
        NotContainAnyWord
        NotContainAllWords
    End Enum

    ''' <summary>
    ''' Read only for the LIKE-based syntaxes. ExactRecord adds no wildcard, so the column must
    ''' equal the term apart from any wildcards the user typed.
    ''' </summary>
    Public Enum enuWhereToSearch
        BeginningOfRecord
        EndOfRecord
        MiddleOfRecord
        ExactRecord
    End Enum

    ''' <summary>
    ''' The joiner written before the next predicate; Disabled writes none.
    ''' </summary>
    Private Enum enuCurrentOperator
        [AND]
        [OR]
        Disabled
    End Enum

    Public Enum enuWhatColumns
        AnyColumn
        AllColumns
    End Enum

    ''' <summary>
    ''' AND and OR here have the same numeric values as in enuCurrentOperator, which getWhereClause
    ''' relies on when it assigns DefaultOperator to the parser's joiner, so their order must stay
    ''' the same in both enumerations.
    ''' </summary>
    Public Enum enuDefaultOperator
        [AND]
        [OR]
    End Enum

    ''' <summary>
    ''' None removes the multiple-wildcard meaning from both characters, and the combined value lets
    ''' either character act as the wildcard.
    ''' </summary>
    Public Enum enuMultipleWildCard
        None
        Asterisk
        Percent
        AsteriskOrPercent
    End Enum

    ''' <summary>
    ''' Same scheme as the multiple-wildcard choice, applied to the single-character wildcard.
    ''' </summary>
    Public Enum enuSingleWildCard
        None
        Question
        Underscore
        QuestionOrUnderscore
    End Enum

    ''' <summary>
    ''' Five of these use LIKE patterns and get % or * padding from WhereToSearch;
    ''' MySQLFullTextSearch, MSSQLFullTextSearch and OracleText write full-text predicates instead.
    ''' </summary>
    Public Enum enuSQLSyntax
        ANSIStandardSQL
        MSAccessSQL
        MySQLFullTextSearch
        MySQLWithLikeKeyword
        MSSQLFullTextSearch
        MSSQLWithLikeKeyword
        OracleText
        OracleWithLikeKeyword
    End Enum

    ''' <summary>
    ''' TwoIsOne, the default, returns " 2 = 1 "; EmptyString returns ""; ThrowException throws an
    ''' Exception carrying the matching message.
    ''' </summary>
    Public Enum enuIfError
        TwoIsOne
        EmptyString
        ThrowException
    End Enum
#End Region

End Class
