#Region "Directives and other stuff"
Option Explicit On
Imports System.Web.UI
Imports System.ComponentModel


#End Region

''' <summary>
''' A TextBox web control that turns the search text typed into it into the body of an SQL WHERE
''' clause. getWhereClause is the entry point: it runs a license check, resets the recorded terms,
''' then picks a parsing branch by TypeOfSearch and builds one predicate group per search column,
''' joined by WhatColumns. Each token passes through EscapeString and EscapeChar for the chosen
''' SQLSyntax, then createQueryFromTerms for its predicate text. Accepted terms are kept in
''' alSearchTermsArray for the getSearchTerms methods. The returned text never contains the WHERE
''' keyword itself, so callers append it to their own query.
''' </summary>
<ToolboxData("<{0}:WebSearchControl runat=server></{0}:WebSearchControl>"), _
DescriptionAttribute("DradeVex Search Control"), _
ComClass(WebSearchControl.ClassID, WebSearchControl.InterfaceID, WebSearchControl.EventsID), _
ValidationProperty("Text")> _
Public Class WebSearchControl
    Inherits System.Web.UI.WebControls.TextBox
#Region "GUID Constants"
    ''' <summary>
    ''' Referenced by the ComClass attribute on the class to fix the class, interface and events
    ''' identifiers it exposes to COM; changing any of them changes those identities.
    ''' </summary>
    Public Const ClassID As String = "69DE79A6-1912-4151-B56D-62D8E25F1D41"
    Public Const InterfaceID As String = "73E6B93C-FBF0-420d-8144-B92C1D52D43B"
    Public Const EventsID As String = "F86506D4-97E1-4559-B2BD-C8DB6B5D605B"
#End Region

#Region "enumerations"

    ''' <summary>
    ''' Chooses the branch in getWhereClause. AllWords, AnyWord, NotContainAllWords and
    ''' NotContainAnyWord split the text on spaces. ExactPhrase treats the whole text as one term.
    ''' NotContainPhrase does so only under Boolean SearchingLogic; otherwise it matches no branch,
    ''' so the result falls to the IfError handling. Expression runs the character parser that
    ''' understands keywords, quotes, brackets and special characters.
    ''' </summary>
    Public Enum enuTypeOfSearch
        ExactPhrase = 0
        AllWords = 1
        AnyWord = 2
        Expression = 3
        NotContainPhrase = 4
        NotContainAnyWord = 5
        NotContainAllWords = 6
    End Enum

    ''' <summary>
    ''' In Expression mode, this is the operator put before a term when the user typed none between
    ''' it and the previous term, and after a group that already holds a term. Example with AND: the
    ''' input cat dog yields the cat predicate, then AND, then the dog predicate.
    ''' </summary>
    Public Enum enuDefaultOperator
        [AND] = 0
        [OR] = 1
    End Enum

    ''' <summary>
    ''' The operator createQueryFromTerms writes in front of a predicate. Disabled writes nothing.
    ''' It is used for the first predicate of a column's group or of a bracketed group, so no group
    ''' starts with a leading AND or OR.
    ''' </summary>
    Private Enum enuCurrentOperator
        [AND] = 0
        [OR] = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' How the per-column groups are joined. AnyColumn puts OR between them, so a row matches when
    ''' any column matches. AllColumns puts AND, so every listed column must match.
    ''' </summary>
    Public Enum enuWhatColumns
        AnyColumn = 0
        AllColumns = 1
    End Enum


    ''' <summary>
    ''' Which input characters EscapeChar treats as the multiple-character wildcard. An enabled
    ''' character becomes the target syntax's wildcard; a disabled one is escaped, bracketed or left
    ''' as a plain character so it is matched literally.
    ''' </summary>
    Public Enum enuMultipleWildCard
        None = 0
        Asterisk = 1
        Percent = 2
        AsteriskOrPercent = 3
    End Enum


    ''' <summary>
    ''' Same as the multiple wildcard setting, but for the single-character wildcard characters ?
    ''' and _.
    ''' </summary>
    Public Enum enuSingleWildCard
        None = 0
        Question = 1
        Underscore = 2
        QuestionOrUnderscore = 3
    End Enum

    ''' <summary>
    ''' How EscapeString pads a LIKE pattern: BeginningOfRecord adds a leading wildcard, EndOfRecord
    ''' a trailing one, MiddleOfRecord both, and ExactRecord none. Only the LIKE-based syntaxes and
    ''' MS Access are padded; full-text syntaxes ignore this setting.
    ''' </summary>
    Public Enum enuWhereToSearch
        BeginningOfRecord = 0
        EndOfRecord = 1
        MiddleOfRecord = 2
        ExactRecord = 3
    End Enum

    ''' <summary>
    ''' Selects both the character escaping table in EscapeChar and the predicate form in
    ''' createQueryFromTerms. ANSIStandardSQL, MSAccessSQL and the three WithLikeKeyword values use
    ''' a LIKE comparison. MSSQLFullTextSearch and OracleText use CONTAINS. MySQLFullTextSearch uses
    ''' MATCH ... AGAINST or SOUNDS LIKE.
    ''' </summary>
    Public Enum enuSQLSyntax
        ANSIStandardSQL = 0
        MSAccessSQL = 1
        MySQLFullTextSearch = 2
        MySQLWithLikeKeyword = 3
        MSSQLFullTextSearch = 4
        MSSQLWithLikeKeyword = 5
        OracleText = 6
        OracleWithLikeKeyword = 7
    End Enum
    ''' <summary>
    ''' What getWhereClause returns when the text is empty, no search column is set, or no usable
    ''' term survives. TwoIsOne returns a predicate that no row satisfies, EmptyString returns an
    ''' empty string, and ThrowException throws an Exception carrying the matching message text.
    ''' </summary>
    Public Enum enuIfError
        TwoIsOne = 0
        EmptyString = 1
        ThrowException = 2
    End Enum

    ''' <summary>
    ''' Picks the matching form for full-text syntaxes in createQueryFromTerms: plain CONTAINS or
    ''' boolean MATCH, inflectional forms, query expansion or ABOUT, or sound-alike matching. The
    ''' LIKE syntaxes ignore it. It also changes escaping: for non-Boolean logic the full-text
    ''' escapers keep only letters, digits and quotes, and in Expression mode double quotes group
    ''' phrases only under Boolean.
    ''' </summary>
    Public Enum enuSearchingLogic
        [Boolean] = 0
        Sounds = 1
        FormsOf = 2
        About = 3
    End Enum

#End Region

#Region "Private Consts and Variables"

    ''' <summary>
    ''' Built-in noise words, loaded into colNoiseWords by the constructor. Besides common English
    ''' words the list holds the ten digits, every single letter and the dollar sign, so these
    ''' single characters are dropped by IsNoiseWord even when MinSearchWordLength is lowered to 1.
    ''' Entries are lowercase because IsNoiseWord lowercases the word it looks up.
    ''' </summary>
    Private strStopWords() As String = _
        New String() {"about", "1", "after", "2", "all", "also", "3", _
                      "an", "4", "and", "5", "another", "6", "any", "7", _
                      "are", "8", "as", "9", "at", "0", "be", "$", "because", _
                      "been", "before", "being", "between", "both", "but", _
                      "by", "came", "can", "come", "could", "did", "do", _
                      "each", "for", "from", "get", "got", "has", "had", _
                      "he", "have", "her", "here", "him", "himself", "his", _
                      "how", "if", "in", "into", "is", "it", "like", "make", _
                      "many", "me", "might", "more", "most", "much", "must", _
                      "my", "never", "now", "of", "on", "only", "or", "other", _
                      "our", "out", "over", "said", "same", "see", _
                      "should", "since", "some", "still", "such", "take", "than", _
                      "that", "the", "their", "them", "then", "there", "these", _
                      "they", "this", "those", "through", "to", "too", "under", _
                      "up", "very", "was", "way", "we", "well", "were", "what", _
                      "where", "which", "while", "who", "with", "would", "you", "your", _
                      "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", _
                      "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z"}

    ''' <summary>
    ''' Value set through LicenseCode; getWhereClause compares it with the encrypted request host
    ''' and the encrypted local address.
    ''' </summary>
    Private strLicenseCode As String = ""
    ''' <summary>
    ''' Operator keywords for Expression mode. The parser compares tokens with them after
    ''' uppercasing both sides, and the property setters store them uppercased.
    ''' </summary>
    Private strKeywordAND As String = "AND"
    Private strKeywordOR As String = "OR"
    Private strKeywordNOT As String = "NOT"
    ''' <summary>
    ''' Read only by the Expression parser. When true, an unescaped + sets AND, - marks the next
    ''' term as NOT, and | sets OR; when false they are ordinary term characters.
    ''' </summary>
    Private blnUseSpecialCharacters As Boolean = True
    ''' <summary>
    ''' The default routes getWhereClause to the word-splitting branch, with AND between words.
    ''' </summary>
    Private enuTypeOfSearchVariable As enuTypeOfSearch = enuTypeOfSearch.AllWords
    ''' <summary>
    ''' Search column names in lowercase. getWhereClause reads this list and writes its names into
    ''' the SQL, and its lowercase form makes duplicate checks case-insensitive.
    ''' </summary>
    Private arrSearchColumns As New ArrayList()
    ''' <summary>
    ''' The same column names in their original case, kept at the same positions as
    ''' arrSearchColumns. Every add, remove and clear touches both lists, so an index means the same
    ''' column in each.
    ''' </summary>
    Private arrSearchColumnsExact As New ArrayList()
    ''' <summary>
    ''' ANSI by default, so terms become LIKE patterns with % and _ wildcards and backslash escapes.
    ''' </summary>
    Private enuSQLSyntaxVariable As enuSQLSyntax = enuSQLSyntax.ANSIStandardSQL
    Private enuWhereToSearchVariable As enuWhereToSearch = enuWhereToSearch.MiddleOfRecord
    Private enuDefaultOperatorVariable As enuDefaultOperator = enuDefaultOperator.AND
    Private blnUseWildCards As Boolean = True
    Private enuWhatColumnsVariable As enuWhatColumns = enuWhatColumns.AnyColumn
    Private enuSearchingLogicVariable As enuSearchingLogic = enuSearchingLogic.Boolean
    ''' <summary>
    ''' Asterisk and Question by default, so a typed * or ? acts as a wildcard while a literal % or
    ''' _ is escaped.
    ''' </summary>
    Private enuMultipleWildCardVariable As enuMultipleWildCard = enuMultipleWildCard.Asterisk
    Private enuSingleWildCardVariable As enuSingleWildCard = enuSingleWildCard.Question
    ''' <summary>
    ''' Noise words checked by IsNoiseWord; filled from strStopWords in the constructor and
    ''' replaceable through NoiseWords.
    ''' </summary>
    Private colNoiseWords As Collections.Specialized.StringCollection = _
        New Collections.Specialized.StringCollection()

    ''' <summary>
    ''' Compared with the length of the raw term before escaping. With 3, ox is dropped and cat is
    ''' kept. In phrase mode the whole trimmed text, spaces included, is measured.
    ''' </summary>
    Private intMinSearchWordLength As Integer = 3
    Private blnUseColumnsFilter As Boolean = True
    Private blnUseBackslash As Boolean = False 'default = false
    Private enuIfErrorVariable As enuIfError = enuIfError.TwoIsOne
    ''' <summary>
    ''' Cap on accepted terms. The MySQL full-text branch stops when its count equals this value and
    ''' returns early on 0. The other branches accept a term only while their count is below it. The
    ''' word-splitting branch counts per column; the Expression parser counts over the whole text.
    ''' </summary>
    Private intMaxSearchWordsNumber As Integer = 10
    ''' <summary>
    ''' Lowercased, de-duplicated terms accepted by the last getWhereClause call. It is cleared
    ''' after the license check of each call and read by the getSearchTerms methods. getWhereClause
    ''' also treats an empty list as failure.
    ''' </summary>
    Private alSearchTermsArray As ArrayList = New ArrayList()


    'Search Internal 
    Private i As Integer = 0
    Private j As Integer = 0
    ''' <summary>
    ''' Look-ahead position used by the word-splitting branches to find a later token that begins
    ''' with a colon.
    ''' </summary>
    Private intNextTermIndex As Integer = 0

    ''' <summary>
    ''' Local server address read from the LOCAL_ADDR server variable; its encryption is compared
    ''' with the license code.
    ''' </summary>
    Private strHttpHost As String
    ''' <summary>
    ''' Host name from the request URL. It is lowercased before encryption and replaced with
    ''' strIPAddress when the request cannot be read.
    ''' </summary>
    Private strServerAdrress As String
    ''' <summary>
    ''' Fallback host name, and the value whose encryption is compared with strDemoKey.
    ''' </summary>
    Private strIPAddress As String = "localhost"


    'Constants
    Private Const strDefaultLicenseCode As String = "YOUR_DEFAULT_LICENSE_CODE"
    ''' <summary>
    ''' Compared with the encryption of strIPAddress; a match lets getWhereClause continue whatever
    ''' the host is.
    ''' </summary>
    Private strDemoKey As String = "YOUR_DEMO_KEY"
    ''' <summary>
    ''' Key string that Encrypt hashes into the TripleDES key for every license comparison.
    ''' </summary>
    Private strAdditionalEncryptionKey As String = "YOUR_ENCRYPTION_KEY"

    'Messages
    Private strMSGSearchTermEmpty As String = "Search Control Error Message 101: Search string is empty."
    ''' <summary>
    ''' Message texts used as exception messages or stored in strLastMessage. Each carries its own
    ''' number, so callers can tell the failures apart.
    ''' </summary>
    Private strMSGNoColumnsToSearch As String = "Search Control Error Message 102: There is no columns to search."
    Private strMSGWhereClauseIsEmpty As String = "Search Control Error Message 103: Where clause is empty."
    Private strMSGDangerousCharactersDetected As String = "Search Control Error Message 104: Search string contains denied characters."
    Private strMSGNoLicense As String = "Search Control Error Message 105: There is no valid license."
    Private strMSGOK As String = "Search Control Message 200: OK"
    ''' <summary>
    ''' Returned through LastMessage; getWhereClause sets it when the license check fails.
    ''' </summary>
    Private strLastMessage As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The license check runs before anything else, then the built-in stop words are copied into
    ''' the noise word collection so IsNoiseWord has them from the start.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' LicenseManager.Validate throws when no valid license is granted for this type, so
        ' construction stops before the noise words are loaded.
        LicenseManager.Validate(GetType(WebSearchControl))
        colNoiseWords.AddRange(strStopWords)
    End Sub
#End Region

#Region "Public Properties"

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("If true, special characters +, - and | are used in queries like keywords AND, NOT and OR."), CategoryAttribute("Search Options")> _
    Public Property UseSpecialCharacters() As Boolean
        Get
            Return blnUseSpecialCharacters
        End Get
        Set(ByVal Value As Boolean)
            blnUseSpecialCharacters = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Used in non-english sites, to specify what word is used for AND operator."), CategoryAttribute("Search Options")> _
    Public Property KeywordAND() As String
        Get
            Return strKeywordAND
        End Get
        Set(ByVal Value As String)
            strKeywordAND = Value.ToUpper()
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Used in non-english sites, to specify what word is used for OR operator."), CategoryAttribute("Search Options")> _
    Public Property KeywordOR() As String
        Get
            Return strKeywordOR
        End Get
        Set(ByVal Value As String)
            strKeywordOR = Value.ToUpper()
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Used in non-english sites, to specify what word is used for NOT operator."), CategoryAttribute("Search Options")> _
    Public Property KeywordNOT() As String
        Get
            Return strKeywordNOT
        End Get
        Set(ByVal Value As String)
            strKeywordNOT = Value.ToUpper
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("License code for control registration"), CategoryAttribute("Search Options")> _
    Public Property LicenseCode() As String
        Get
            Return strLicenseCode
        End Get
        Set(ByVal Value As String)
            strLicenseCode = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("It specifies type of Search. There are four possible values: phrase, all words, any word and boolean search expression"), CategoryAttribute("Search Options")> _
    Public Property TypeOfSearch() As enuTypeOfSearch
        Get
            Return enuTypeOfSearchVariable
        End Get
        Set(ByVal Value As enuTypeOfSearch)
            enuTypeOfSearchVariable = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter rebuilds a comma-and-space list from the lowercase names, so setting Title,Body
    ''' reads back as title, body. The setter replaces the whole column set. Both accessors loop
    ''' with the class-level counter i.
    ''' </summary>
    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Table columns names separated by comma. Although search results can display many table columns, Control will search listed columns only."), CategoryAttribute("Search Options")> _
    Public Property SearchColumns() As String
        Get
            Dim strSearchColumns As String = ""
            If arrSearchColumns.Count > 0 Then
                For i = 0 To arrSearchColumns.Count - 1
                    If i > 0 Then
                        strSearchColumns = strSearchColumns & ", "
                    End If
                    strSearchColumns = strSearchColumns & CStr(arrSearchColumns.Item(i))
                Next
                Return strSearchColumns
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' success when parsing comma delimited string
            Dim splitColumns As String = Value
            Dim ColumnsArray As String()
            ' Splits on commas only. Each piece is trimmed, so spaces around commas are dropped
            ' but spaces inside a name remain.
            ColumnsArray = splitColumns.Split(","c)
            ' Clearing both lists first makes assignment replace the column set rather than extend
            ' it, and keeps the two lists aligned.
            arrSearchColumns.Clear()
            arrSearchColumnsExact.Clear()
            For i = 0 To ColumnsArray.Length - 1
                ' The lowercase copy is used for matching and SQL; the trimmed original goes to
                ' the exact-case list at the same index.
                arrSearchColumns.Add(Trim(ColumnsArray(i).ToLower))
                arrSearchColumnsExact.Add(Trim(ColumnsArray(i)))
            Next
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Represents searching technology, could be standard ANSII SQL or specific syntax used on MS SQL, Oracle, MySQL or MS Access databases."), CategoryAttribute("Search Options")> _
    Public Property SQLSyntax() As enuSQLSyntax
        Get
            Return enuSQLSyntaxVariable
        End Get
        Set(ByVal Value As enuSQLSyntax)
            enuSQLSyntaxVariable = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Used in standard ANSI SQL search. It specifies where in table record will search for terms: term exact as table record, search term only on the beginning, end or anywhere (default value) in the record."), CategoryAttribute("Search Options")> _
    Public Property WhereToSearch() As enuWhereToSearch
        Get
            Return enuWhereToSearchVariable
        End Get
        Set(ByVal Value As enuWhereToSearch)
            enuWhereToSearchVariable = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("It represents default boolean operator (could be ""AND"" or ""OR"") if operator is missing."), CategoryAttribute("Search Options")> _
    Public Property DefaultOperator() As enuDefaultOperator
        Get
            Return enuDefaultOperatorVariable
        End Get
        Set(ByVal Value As enuDefaultOperator)
            enuDefaultOperatorVariable = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting true restores the default pair, Asterisk and Question, and discards any custom
    ''' wildcard choice. Setting false turns both off, so EscapeChar treats *, ?, % and _ as literal
    ''' characters.
    ''' </summary>
    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("If set to true, you can use multiple or single wild cards to replace zero or more characters in search terms."), CategoryAttribute("Search Options")> _
    Public Property UseWildCards() As Boolean
        Get
            Return blnUseWildCards
        End Get
        Set(ByVal Value As Boolean)
            blnUseWildCards = Value
            If blnUseWildCards Then
                enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk
                enuSingleWildCardVariable = enuSingleWildCard.Question
            Else
                enuMultipleWildCardVariable = enuMultipleWildCard.None
                enuSingleWildCardVariable = enuSingleWildCard.None
            End If

        End Set
    End Property

    ''' <summary>
    ''' Keeps UseWildCards consistent with the two wildcard settings: it becomes false only when
    ''' both the single and the multiple setting are None, and true otherwise.
    ''' </summary>
    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Specifies using of single wild card."), CategoryAttribute("Search Options")> _
    Public Property SingleWildCard() As enuSingleWildCard
        Get
            Return enuSingleWildCardVariable
        End Get
        Set(ByVal Value As enuSingleWildCard)
            enuSingleWildCardVariable = Value
            If enuSingleWildCardVariable = enuSingleWildCard.None And enuMultipleWildCardVariable = enuMultipleWildCard.None Then
                blnUseWildCards = False
            Else
                blnUseWildCards = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirror of SingleWildCard: the flag is recomputed from both settings after the change.
    ''' </summary>
    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Specifies using of multiple wild card."), CategoryAttribute("Search Options")> _
Public Property MultipleWildCard() As enuMultipleWildCard
        Get
            Return enuMultipleWildCardVariable
        End Get
        Set(ByVal Value As enuMultipleWildCard)
            enuMultipleWildCardVariable = Value
            If enuSingleWildCardVariable = enuSingleWildCard.None And enuMultipleWildCardVariable = enuMultipleWildCard.None Then
                blnUseWildCards = False
            Else
                blnUseWildCards = True
            End If
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Represents which searching logic (boolean, sounds etc.) will be used."), CategoryAttribute("Search Options")> _
    Public Property SearchingLogic() As enuSearchingLogic
        Get
            Return enuSearchingLogicVariable
        End Get
        Set(ByVal Value As enuSearchingLogic)
            enuSearchingLogicVariable = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Represents a boolean operator used if there is more than one table columns to search. If operator is Any, than it returns row if search term is in any of search columns."), CategoryAttribute("Search Options")> _
Public Property WhatColumns() As enuWhatColumns
        Get
            Return enuWhatColumnsVariable
        End Get
        Set(ByVal Value As enuWhatColumns)
            enuWhatColumnsVariable = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the live collection, so edits through it change matching at once. Matching looks
    ''' up the lowercased word, so an entry added here with capitals is never found, unlike one
    ''' added through AddNoiseWord.
    ''' </summary>
    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Specifies common words, ingored in search."), CategoryAttribute("Search Options"), EditorAttribute("System.Windows.Forms.Design.StringCollectionEditor, System.Design", "System.Drawing.Design.UITypeEditor, System.Drawing"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property NoiseWords() As Collections.Specialized.StringCollection
        Get
            Return colNoiseWords
        End Get
        Set(ByVal Value As Collections.Specialized.StringCollection)
            colNoiseWords = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Specifies minimum word length. Search terms shorter than this value will be ignored in search. It is usually used for single characters, numbers etc."), CategoryAttribute("Search Options")> _
    Public Property MinSearchWordLength() As Integer
        Get
            Return intMinSearchWordLength
        End Get
        Set(ByVal Value As Integer)
            intMinSearchWordLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Enables the column filter syntax. Writing name:term, or a name followed by a token that
    ''' starts with a colon, limits the following terms to that column; other columns get no
    ''' predicate for those terms.
    ''' </summary>
    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("If True, users are enabled to use double dot to search for a term in specific column only."), CategoryAttribute("Search Options")> _
    Public Property UseColumnsFilter() As Boolean
        Get
            Return blnUseColumnsFilter
        End Get
        Set(ByVal Value As Boolean)
            blnUseColumnsFilter = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Used as escape sequence if use want to search for bool operators characters, like +,- and |"), CategoryAttribute("Search Options")> _
    Public Property UseBackslash() As Boolean
        Get
            Return blnUseBackslash
        End Get
        Set(ByVal Value As Boolean)
            blnUseBackslash = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Specifies what to do if control does not filter results (e.g. there is zero search terms). In that case, control could return nothing, all records, or simply make an exception."), CategoryAttribute("Search Options")> _
Public Property IfError() As enuIfError
        Get
            Return enuIfErrorVariable
        End Get
        Set(ByVal Value As enuIfError)
            enuIfErrorVariable = Value
        End Set
    End Property

    <BindableAttribute(True), BrowsableAttribute(False), DescriptionAttribute("Gets message about last action."), CategoryAttribute("Search Options")> _
Public ReadOnly Property LastMessage() As String
        Get
            Return strLastMessage
        End Get
    End Property

    <BindableAttribute(True), BrowsableAttribute(True), DescriptionAttribute("Maximum number of search words, counted from the beginning. All words after this number are ignored in search results."), CategoryAttribute("Search Options")> _
    Public Property MaxSearchWordsNumber() As Integer
        Get
            Return intMaxSearchWordsNumber
        End Get
        Set(ByVal Value As Integer)
            ' Values below -1 are stored as -1; 0 and above are kept as given.
            If Value < -1 Then
                Value = -1
            End If
            intMaxSearchWordsNumber = Value
        End Set
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' The duplicate test uses the lowercase name, so Title and title count as the same column, and
    ''' the second add returns False without changing either list.
    ''' </summary>
    <DescriptionAttribute("Adds new search column to collection")> _
    Public Function AddSearchColumn(ByVal ColumnName As String) As Boolean
        Dim varIndex As Integer
        varIndex = arrSearchColumns.IndexOf(ColumnName.ToLower)
        If varIndex >= 0 Then
            'Already exist
            Return False
        Else
            arrSearchColumns.Add(ColumnName.ToLower)
            arrSearchColumnsExact.Add(ColumnName)
            Return True
        End If
    End Function


    ''' <summary>
    ''' Finds the column case-insensitively and removes the same index from both lists to keep them
    ''' aligned. Returns False when the name is not present.
    ''' </summary>
    Public Function RemoveSearchColumn(ByVal ColumnName As String) As Boolean
        Dim varIndex As Integer
        varIndex = arrSearchColumns.IndexOf(ColumnName.ToLower)
        If varIndex >= 0 Then
            arrSearchColumns.RemoveAt(varIndex)
            arrSearchColumnsExact.RemoveAt(varIndex)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes by position from both lists. An index at or beyond Count returns False without
    ''' touching them.
    ''' </summary>
    Public Function RemoveSearchColumn(ByVal Index As Integer) As Boolean
        If Index < arrSearchColumns.Count Then
            arrSearchColumns.RemoveAt(Index)
            arrSearchColumnsExact.RemoveAt(Index)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True unconditionally. After this, getWhereClause hits the no-columns case handled by
    ''' IfError.
    ''' </summary>
    Public Function RemoveAllSearchColumns() As Boolean
        arrSearchColumns.Clear()
        arrSearchColumnsExact.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Stores the word lowercased so IsNoiseWord can find it. There is no duplicate check: adding a
    ''' word twice stores two entries, and RemoveNoiseWord then removes only the first.
    ''' </summary>
    Public Function AddNoiseWord(ByVal NoiseWord As String) As Boolean
        colNoiseWords.Add(NoiseWord.ToLower)
        Return True
    End Function


    ''' <summary>
    ''' Looks up the lowercased word and removes its first occurrence. Returns False when the word
    ''' is not present.
    ''' </summary>
    Public Function RemoveNoiseWord(ByVal NoiseWord As String) As Boolean
        Dim varIndex As Integer
        varIndex = colNoiseWords.IndexOf(NoiseWord.ToLower)
        If varIndex >= 0 Then
            colNoiseWords.RemoveAt(varIndex)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function RemoveNoiseWord(ByVal Index As Integer) As Boolean
        If Index < colNoiseWords.Count Then
            colNoiseWords.RemoveAt(Index)
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Leaves the collection empty, so no token is dropped as noise; the length and count limits
    ''' still apply.
    ''' </summary>
    Public Function RemoveAllNoiseWords() As Boolean
        colNoiseWords.Clear()
        Return True
    End Function


    ''' <summary>
    ''' Looks up the lowercased word, so The and the both match the stored the. A Nothing
    ''' collection, which the NoiseWords setter accepts, counts as having no noise words.
    ''' </summary>
    Public Function IsNoiseWord(ByVal Word As String) As Boolean
        If colNoiseWords Is Nothing Then
            Return False
        End If
        Dim varIndex As Integer = colNoiseWords.IndexOf(Word.ToLower)
        If varIndex >= 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Records a term, lowercased, for the getSearchTerms methods. A term already recorded returns
    ''' False and is not added again, so a term used in several columns appears once.
    ''' </summary>
    Private Function AddSearchTerm(ByVal Term As String) As Boolean
        Dim varIndex As Integer
        varIndex = alSearchTermsArray.IndexOf(Term.ToLower)
        If varIndex >= 0 Then
            'Already exist
            Return False
        Else
            alSearchTermsArray.Add(Term.ToLower)
            Return True
        End If
    End Function

    Private Function ClearSearchTerms() As Boolean
        alSearchTermsArray.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Returns the field itself rather than a copy, so the caller sees later changes, and the next
    ''' getWhereClause call clears it.
    ''' </summary>
    Public Function getSearchTermsArray() As ArrayList
        Return alSearchTermsArray
    End Function

    ''' <summary>
    ''' Copies the terms into a new array. With no terms the upper bound is -1, which gives an empty
    ''' array. Loops with the class-level counter i.
    ''' </summary>
    Public Function getSearchTerms() As String()
        Dim sa(alSearchTermsArray.Count - 1) As String
        For i = 0 To alSearchTermsArray.Count - 1
            sa(i) = CStr(alSearchTermsArray(i))
        Next
        Return sa
    End Function

    ''' <summary>
    ''' Joins the terms with carriage returns, and the final Trim removes the trailing one: cat and
    ''' dog give cat, CR, dog.
    ''' </summary>
    Public Function getSearchTermsString() As String
        Dim ss As String = ""
        For i = 0 To alSearchTermsArray.Count - 1
            ss = ss & (alSearchTermsArray(i) & Chr(13))
        Next
        ss = ss.Trim()
        Return ss
    End Function

    ''' <summary>
    ''' Maps one input character to its text in the target syntax. AfterBackSlash is true when the
    ''' character followed an unescaped backslash, and it forces a literal reading. isMultKey is
    ''' true for a quoted phrase and only matters for MS SQL full-text. A character with no rule
    ''' falls through to the end and is returned unchanged.
    ''' </summary>
    Private Function EscapeChar(ByVal theChar As Char, ByVal isMultKey As Boolean, ByVal AfterBackSlash As Boolean) As String
        ' ANSI LIKE rules with the default Asterisk and Question settings: c*t? becomes c%t_. A
        ' typed 50% becomes 50\% and a_b becomes a\_b, because % and _ are not enabled as
        ' wildcards. A backslash is doubled so it cannot start an escape in the pattern.
        If enuSQLSyntaxVariable = enuSQLSyntax.ANSIStandardSQL Then
            If CStr(theChar) = "*" Then
                If AfterBackSlash Then
                    Return "*"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf CStr(theChar) = "?" Then
                If AfterBackSlash Then
                    Return "?"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "\%"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "\_"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf CStr(theChar) = "'" Then
                ' Doubling the single quote keeps it inside the quoted literal that
                ' createQueryFromTerms wraps around the term. The same rule appears in every
                ' syntax.
                Return "''"
            ElseIf CStr(theChar) = "\" Then
                Return "\\"
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MSAccessSQL Then
            If CStr(theChar) = "*" Then
                If AfterBackSlash Then
                    Return "[*]"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "*"
                    Else
                        Return "[*]"
                    End If
                End If

            ElseIf CStr(theChar) = "[" Then
                Return "[[]"
            ElseIf CStr(theChar) = "#" Then
                Return "[#]"
            ElseIf CStr(theChar) = "?" Then
                If AfterBackSlash Then
                    Return "[?]"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "?"
                    Else
                        Return "[?]"
                    End If
                End If
            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "%"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "*"
                    Else
                        Return "%"
                    End If
                End If
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "_"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "?"
                    Else
                        Return "_"
                    End If
                End If
            ElseIf CStr(theChar) = "," Then
                Return "[,]"
            ElseIf CStr(theChar) = "." Then
                Return "[.]"
            ElseIf CStr(theChar) = "'" Then
                Return "''"
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MSSQLFullTextSearch Then
            If enuSearchingLogicVariable <> enuSearchingLogic.Boolean Then
                If CStr(theChar) = "'" Or _
                   Char.IsLetterOrDigit(theChar) Then
                Else
                    Return ""
                End If
            End If

            If CStr(theChar) = "*" Then
                If isMultKey Then
                    Return "*"
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = "[" Then
                If isMultKey Then
                    Return "["
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = "]" Then
                If isMultKey Then
                    Return "]"
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = "(" Then
                If isMultKey Then
                    Return "("
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = ")" Then
                If isMultKey Then
                    Return ")"
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = " " Then
                If isMultKey Then
                    Return " "
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = "!" Then
                If isMultKey Then
                    Return "!"
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = "'" Then
                Return "''"
            ElseIf CStr(theChar) = "," Then
                If isMultKey Then
                    Return ","
                Else
                    Return ""
                End If
            ElseIf CStr(theChar) = "^" Then
                Return "^"
            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "%"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "*"
                    Else
                        Return "%"
                    End If
                End If
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "_"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "?"
                    Else
                        Return "_"
                    End If
                End If
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MSSQLWithLikeKeyword Then
            If CStr(theChar) = "*" Then
                If AfterBackSlash Then
                    Return "*"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If

            ElseIf CStr(theChar) = "[" Then
                Return "[[]"
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "[_]"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "[_]"
                    End If
                End If
            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "[%]"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "[%]"
                    End If
                End If
            ElseIf CStr(theChar) = "'" Then
                Return "''"
            ElseIf CStr(theChar) = "?" Then
                If AfterBackSlash Then
                    Return "?"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MySQLFullTextSearch Then
            If enuSearchingLogicVariable = enuSearchingLogic.Sounds Or _
               enuSearchingLogicVariable = enuSearchingLogic.About Then
                If CStr(theChar) = "'" Or _
                    Char.IsLetterOrDigit(theChar) Then
                Else
                    Return ""
                End If
            End If

            If CStr(theChar) = "*" Then
                If AfterBackSlash Then
                    Return "*"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf CStr(theChar) = "?" Then
                If AfterBackSlash Then
                    Return "?"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If

            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "\%"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "\_"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf CStr(theChar) = "\" Then
                Return "\\"
            ElseIf CStr(theChar) = "'" Then
                Return "''"
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MySQLWithLikeKeyword Then
            If CStr(theChar) = "*" Then
                If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                   enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                    If AfterBackSlash Then
                        Return "*"
                    Else
                        Return "%"
                    End If
                Else
                    Return "*"
                End If
            ElseIf CStr(theChar) = "\" Then
                ' MySQL unescapes backslashes once in the string literal and again in the LIKE
                ' pattern, so four backslashes in the query leave one literal backslash to match.
                Return "\\\\"
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "\_"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If
            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "\%"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf CStr(theChar) = "?" Then
                If AfterBackSlash Then
                    Return "?"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf CStr(theChar) = "'" Then
                Return "''"
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.OracleText Then
            If enuSearchingLogicVariable <> enuSearchingLogic.Boolean Then
                If CStr(theChar) = "'" Or _
                   Char.IsLetterOrDigit(theChar) Then
                Else
                    Return ""
                End If
            End If

            If enuSearchingLogicVariable = enuSearchingLogic.Boolean Then
                If CStr(theChar) = "*" Then
                    If AfterBackSlash Then
                        Return " "
                    Else
                        If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                           enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                            Return "%"
                        Else
                            Return " "
                        End If
                    End If
                ElseIf CStr(theChar) = "%" Then
                    If AfterBackSlash Then
                        Return " "
                    Else
                        If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                           enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                            Return "%"
                        Else
                            Return " "
                        End If
                    End If
                ElseIf CStr(theChar) = "?" Then
                    If AfterBackSlash Then
                        Return "?"
                    Else
                        If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                           enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                            Return "_"
                        Else
                            Return "?"
                        End If
                    End If
                ElseIf CStr(theChar) = "_" Then
                    If AfterBackSlash Then
                        Return " "
                    Else
                        If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                           enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                            Return "_"
                        Else
                            Return " "
                        End If
                    End If

                ElseIf CStr(theChar) = "*" Then
                    Return " "
                ElseIf CStr(theChar) = "[" Then
                    Return " "
                ElseIf CStr(theChar) = "]" Then
                    Return " "
                ElseIf CStr(theChar) = "(" Then
                    Return " "
                ElseIf CStr(theChar) = ")" Then
                    Return " "
                ElseIf CStr(theChar) = "+" Then
                    Return " "
                ElseIf CStr(theChar) = "-" Then
                    Return " "
                ElseIf CStr(theChar) = "|" Then
                    Return " "
                ElseIf CStr(theChar) = "\" Then
                    Return " "
                ElseIf CStr(theChar) = "{" Then
                    Return " "
                ElseIf CStr(theChar) = "}" Then
                    Return " "
                ElseIf CStr(theChar) = "_" Then
                    Return " "
                ElseIf CStr(theChar) = "%" Then
                    Return " "
                ElseIf CStr(theChar) = "'" Then
                    Return "''"
                ElseIf CStr(theChar) = "," Then
                    Return " "
                ElseIf CStr(theChar) = ">" Then
                    Return " "
                ElseIf CStr(theChar) = "~" Then
                    Return " "
                End If
            Else
                If CStr(theChar) = "*" Then
                    Return ""
                ElseIf CStr(theChar) = "[" Then
                    Return ""
                ElseIf CStr(theChar) = "]" Then
                    Return ""
                ElseIf CStr(theChar) = "(" Then
                    Return ""
                ElseIf CStr(theChar) = ")" Then
                    Return ""
                ElseIf CStr(theChar) = "+" Then
                    Return ""
                ElseIf CStr(theChar) = "-" Then
                    Return ""
                ElseIf CStr(theChar) = "|" Then
                    Return ""
                ElseIf CStr(theChar) = "\" Then
                    Return ""
                ElseIf CStr(theChar) = "{" Then
                    Return ""
                ElseIf CStr(theChar) = "}" Then
                    Return ""
                ElseIf CStr(theChar) = "_" Then
                    Return ""
                ElseIf CStr(theChar) = "%" Then
                    Return ""
                ElseIf CStr(theChar) = "'" Then
                    Return "''"
                ElseIf CStr(theChar) = "," Then
                    Return ""
                ElseIf CStr(theChar) = ">" Then
                    Return ""
                ElseIf CStr(theChar) = "~" Then
                    Return ""
                End If
            End If


        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.OracleWithLikeKeyword Then
            If CStr(theChar) = "*" Then
                If AfterBackSlash Then
                    Return "*"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Asterisk Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "*"
                    End If
                End If
            ElseIf CStr(theChar) = "\" Then
                Return "\\"
            ElseIf CStr(theChar) = "_" Then
                If AfterBackSlash Then
                    Return "\_"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Underscore Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "\_"
                    End If
                End If

            ElseIf CStr(theChar) = "%" Then
                If AfterBackSlash Then
                    Return "\%"
                Else
                    If enuMultipleWildCardVariable = enuMultipleWildCard.Percent Or _
                       enuMultipleWildCardVariable = enuMultipleWildCard.AsteriskOrPercent Then
                        Return "%"
                    Else
                        Return "\%"
                    End If
                End If
            ElseIf CStr(theChar) = "?" Then
                If AfterBackSlash Then
                    Return "?"
                Else
                    If enuSingleWildCardVariable = enuSingleWildCard.Question Or _
                       enuSingleWildCardVariable = enuSingleWildCard.QuestionOrUnderscore Then
                        Return "_"
                    Else
                        Return "?"
                    End If
                End If
            ElseIf CStr(theChar) = "'" Then
                Return "''"
            End If
        End If
        ' Any character without a rule for the current syntax, such as a letter or digit, is
        ' returned as it is.
        Return CStr(theChar)
    End Function

    ''' <summary>
    ''' Escapes a whole token through EscapeChar and then pads it for LIKE syntaxes. MultipleKey is
    ''' passed on as isMultKey. Returns an empty string when every character was dropped, and the
    ''' callers use that to skip the token.
    ''' </summary>
    Private Function EscapeString(ByVal Expression As String, ByVal MultipleKey As Boolean) As String
        Dim i As Integer
        Dim blnAfterBackSlash As Boolean
        Dim strQuery As String

        Dim chars() As Char = Expression.ToCharArray()

        i = 0
        blnAfterBackSlash = False
        For i = 0 To chars.Length - 1 Step 1
            ' An unescaped backslash emits nothing and marks the next character as escaped; a
            ' second backslash in a row is itself passed on as an escaped character. Example in
            ' ANSI: a\*b gives a*b with the * kept literal, and MiddleOfRecord padding then gives
            ' %a*b%.
            If CStr(chars(i)) = "\" And Not blnAfterBackSlash Then
                blnAfterBackSlash = True
            Else
                strQuery = strQuery & EscapeChar(chars(i), MultipleKey, blnAfterBackSlash)
                blnAfterBackSlash = False
            End If
        Next
        ' strQuery starts as Nothing, and VB compares Nothing as equal to an empty string. So an
        ' empty token, or one whose characters were all dropped, ends here with no padding added.
        If (strQuery = "") Then
            Return ""
        End If
        ' Each end is checked first so an existing wildcard is not doubled. With MiddleOfRecord,
        ' c* becomes c% and then %c%, while cat becomes %cat%. BeginningOfRecord only prepends,
        ' EndOfRecord only appends, and ExactRecord leaves the pattern as typed.
        If enuSQLSyntaxVariable = enuSQLSyntax.ANSIStandardSQL Or _
           enuSQLSyntaxVariable = enuSQLSyntax.MySQLWithLikeKeyword Or _
           enuSQLSyntaxVariable = enuSQLSyntax.MSSQLWithLikeKeyword Or _
           enuSQLSyntaxVariable = enuSQLSyntax.OracleWithLikeKeyword Then
            If enuWhereToSearchVariable = enuWhereToSearch.BeginningOfRecord Then
                If Not (strQuery.StartsWith("%")) Then
                    strQuery = "%" & strQuery
                End If
            ElseIf enuWhereToSearchVariable = enuWhereToSearch.EndOfRecord Then
                If Not (strQuery.EndsWith("%")) Then
                    strQuery = strQuery & "%"
                End If
            ElseIf enuWhereToSearchVariable = enuWhereToSearch.MiddleOfRecord Then
                If Not (strQuery.StartsWith("%")) Then
                    strQuery = "%" & strQuery
                End If
                If Not (strQuery.EndsWith("%")) Then
                    strQuery = strQuery & "%"
                End If
            End If
        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MSAccessSQL Then
            If enuWhereToSearchVariable = enuWhereToSearch.BeginningOfRecord Then
                If Not (strQuery.StartsWith("*")) Then
                    strQuery = "*" & strQuery
                End If
            ElseIf enuWhereToSearchVariable = enuWhereToSearch.EndOfRecord Then
                If Not (strQuery.EndsWith("*")) Then
                    strQuery = strQuery & "*"
                End If
            ElseIf enuWhereToSearchVariable = enuWhereToSearch.MiddleOfRecord Then
                If Not (strQuery.StartsWith("*")) Then
                    strQuery = "*" & strQuery
                End If
                If Not (strQuery.EndsWith("*")) Then
                    strQuery = strQuery & "*"
                End If
            End If
        End If
        Return strQuery
    End Function

    ''' <summary>
    ''' Builds one predicate for one term in one column: an optional leading AND or OR, an optional
    ''' NOT, then the syntax-specific match on the already escaped term. MultipleKey wraps the term
    ''' in double quotes for the full-text forms. TermNumber is written only into the Oracle Text
    ''' CONTAINS calls. The result begins with a space, so callers can concatenate predicates
    ''' directly.
    ''' </summary>
    Private Function createQueryFromTerms(ByVal Term As String, ByVal Column As String, ByVal MultipleKey As Boolean, ByVal [Operator] As enuCurrentOperator, ByVal blnIsNOTCondition As Boolean, Optional ByVal TermNumber As Integer = 0) As String

        Dim strColumnNameInQuery As String = ConvertedColumnName(Column)
        Dim strQuery As String
        ' The operator is written first, so NOT lands between it and the match: with AND and NOT
        ' set, the LIKE form reads AND title NOT LIKE '%cat%'.
        If [Operator] = enuCurrentOperator.AND Then
            strQuery = strQuery & " AND"
        ElseIf [Operator] = enuCurrentOperator.OR Then
            strQuery = strQuery & " OR"
        End If
        ' LIKE form: the term %cat% in column title gives title LIKE '%cat%'. The term must
        ' already have its single quotes doubled by EscapeChar.
        If enuSQLSyntaxVariable = enuSQLSyntax.ANSIStandardSQL Or _
           enuSQLSyntaxVariable = enuSQLSyntax.MSAccessSQL Or _
           enuSQLSyntaxVariable = enuSQLSyntax.MSSQLWithLikeKeyword Or _
           enuSQLSyntaxVariable = enuSQLSyntax.MySQLWithLikeKeyword Or _
           enuSQLSyntaxVariable = enuSQLSyntax.OracleWithLikeKeyword Then
            strQuery = strQuery & " " & strColumnNameInQuery
            If blnIsNOTCondition Then
                strQuery = strQuery & " NOT"
            End If
            strQuery = strQuery & " LIKE '"
            strQuery = strQuery & Term
            strQuery = strQuery & "'"
        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MSSQLFullTextSearch Then
            If blnIsNOTCondition Then
                strQuery = strQuery & " NOT"
            End If
            If enuSearchingLogicVariable = enuSearchingLogic.Boolean Then
                strQuery = strQuery & " CONTAINS(" & strColumnNameInQuery & ", '"
                ' A quoted phrase gets double quotes inside the single-quoted argument, as in
                ' CONTAINS(title, '"red car"').
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & Term
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "')"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.About Or _
                   enuSearchingLogicVariable = enuSearchingLogic.FormsOf Then
                strQuery = strQuery & " CONTAINS(" & strColumnNameInQuery & ", 'FORMSOF(INFLECTIONAL, "
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & Term
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & ")')"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.Sounds Then
                strQuery = strQuery & " SOUNDEX(" & "'" & Term & "') = SOUNDEX(" & strColumnNameInQuery & ")"
            End If
        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.MySQLFullTextSearch Then
            If blnIsNOTCondition Then
                strQuery = strQuery & " NOT"
            End If
            If enuSearchingLogicVariable = enuSearchingLogic.Boolean Or _
               enuSearchingLogicVariable = enuSearchingLogic.FormsOf Then
                strQuery = strQuery & " MATCH (" & strColumnNameInQuery & ") AGAINST ('"
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & Term
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "' IN BOOLEAN MODE)"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.About Then
                strQuery = strQuery & " MATCH (" & strColumnNameInQuery & ") AGAINST ('"
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & Term
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "' WITH QUERY EXPANSION)"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.Sounds Then
                strQuery = strQuery & " " & strColumnNameInQuery & " SOUNDS LIKE '" & Term & "'"
            End If
        ElseIf enuSQLSyntaxVariable = enuSQLSyntax.OracleText Then
            strQuery = strQuery & "("
            If blnIsNOTCondition Then
                strQuery = strQuery & " NOT"
            End If
            If enuSearchingLogicVariable = enuSearchingLogic.Boolean Then
                strQuery = strQuery & " CONTAINS(" & strColumnNameInQuery & ", '"
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "{" & Term & "}"
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "', " & TermNumber & ") > 0"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.FormsOf Then
                strQuery = strQuery & " CONTAINS(" & strColumnNameInQuery & ", '$"
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "{" & Term & "}"
                If MultipleKey Then
                    strQuery = strQuery & """"
                End If
                strQuery = strQuery & "', " & TermNumber & ") > 0"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.About Then
                strQuery = strQuery & " CONTAINS(" & strColumnNameInQuery & ", ABOUT('{" & Term & "}'), " & TermNumber & ") > 0"
            ElseIf enuSearchingLogicVariable = enuSearchingLogic.Sounds Then
                strQuery = strQuery & " CONTAINS(" & strColumnNameInQuery & ", '!{" & Term & "}', " & TermNumber & ") > 0"
            End If
            strQuery = strQuery & ")"
        End If
        Return strQuery

    End Function


    ''' <summary>
    ''' The single place where a column name is turned into its SQL text. It returns the name
    ''' unchanged, so names reach the query lowercased, as stored from SearchColumns.
    ''' </summary>
    Private Function ConvertedColumnName(ByVal ColumnName As String) As String
        Return ColumnName
    End Function

    ''' <summary>
    ''' Splits a column filter off a token in Expression mode. Term and Column are updated in place.
    ''' Column keeps its previous value when the token names no column, so a filter stays in force
    ''' for later tokens. i is the parser position, used to look past the token in theChars.
    ''' </summary>
    Private Sub GetColumnFilter(ByRef Term As String, ByRef Column As String, ByVal i As Integer, ByRef theChars() As Char)
        Dim j As Integer = 0
        If blnUseColumnsFilter Then
            ' name:term form: the text before the colon becomes the column and the rest becomes
            ' the term, so title:cat gives column title and term cat. A backslash right before the
            ' colon, restored by the parser for \:, leaves the token whole.
            If Term.IndexOf(":") > 0 Then
                j = Term.IndexOf(":")
                If Term.Substring(j - 1, 1) <> "\" Then
                    Column = Term.Substring(0, j)
                    Term = Term.Substring(j + 1, Term.Length - j - 1)
                    Column = Column.Trim()
                    Term = Term.Trim()
                End If
            ElseIf Term.IndexOf(":") = 0 Then
                ' Trim leading :
                Term = Term.TrimStart(":"c)
            Else
                ' No colon in the token: spaces after the current position are skipped, and if the
                ' next character is a colon, the whole token becomes the column name and no term
                ' is left, as in title :cat. The colon itself is read as part of the next token.
                Do While i < theChars.Length - 1
                    i = i + 1
                    If theChars(i) <> " " Then
                        If theChars(i) = ":" Then
                            Column = Term
                            Term = ""
                            Exit Do
                        End If
                        Exit Do
                    End If
                Loop
            End If
            ' An empty column name means all columns.
            If Column = "" Then
                Column = "*"
            End If
        End If
    End Sub




#End Region

#Region "Get Where Clause"

    ''' <summary>
    ''' Returns the WHERE-clause text for SearchExpression under the current settings, an IfError
    ''' result, or a message string when the license check fails. Order matters: the license check
    ''' runs first, then the recorded terms are cleared, then empty input and missing columns are
    ''' handled, and only then is a branch chosen by TypeOfSearch.
    ''' </summary>
    Public Function getWhereClause(ByVal SearchExpression As String) As String
        Try
            ' Reading the current request can fail, for example outside a request. The host then
            ' falls back to strIPAddress, and strHttpHost keeps whatever it held before.
            strHttpHost = System.Web.HttpContext.Current.Request.ServerVariables("LOCAL_ADDR") ' gets Server IP Address
            strServerAdrress = System.Web.HttpContext.Current.Request.Url.Host ' gets server full address
        Catch exc As Exception
            strServerAdrress = strIPAddress
        End Try

        Try
            'Validate license in case user erased control from page using HTML Source
            If strServerAdrress Is Nothing And strHttpHost Is Nothing Then
                'HttpContext.Current may be null - impossible to determine server IP Address. Return invalid license message
                strLastMessage = strMSGNoLicense
                Return strLastMessage
            End If
            strServerAdrress = strServerAdrress.ToLower() ' convert to same case
            ' Passes when any one of three matches holds: the encrypted fallback host equals the
            ' demo key, or the encrypted request host or the encrypted local address equals
            ' LicenseCode. AndAlso stops at the first match, so later values are not encrypted
            ' once one succeeds.
            If (Encrypt(strIPAddress, strAdditionalEncryptionKey) <> strDemoKey) AndAlso _
            (Encrypt(strServerAdrress, strAdditionalEncryptionKey) <> strLicenseCode) AndAlso _
            (Encrypt(strHttpHost, strAdditionalEncryptionKey) <> strLicenseCode) Then
                'Only encrypted strings are compared
                ' if neither demo key nor license code matches then return license error
                strLastMessage = strMSGNoLicense
                Return strLastMessage
            End If
        Catch exc As Exception
            ' Any exception raised during the check makes the method return the exception's
            ' message text in place of a clause.
            Return exc.Message()
        End Try


        'Clear search terms
        ClearSearchTerms()
        ' strWhere is the trimmed copy used for the empty test, the MySQL full-text branch, the
        ' phrase branch and the Expression parser. The per-column word-splitting branch splits the
        ' untrimmed SearchExpression instead.
        Dim strWhere As String = SearchExpression
        ' Trim new lines
        strWhere = strWhere.Replace(Chr(13) & Chr(10), " ")

        strWhere = strWhere.Trim()
        ' Empty input after trimming returns at once for each defined IfError value, before
        ' columns or terms are looked at.
        If strWhere = "" Then
            If enuIfErrorVariable = enuIfError.EmptyString Then
                Return ""
            ElseIf enuIfErrorVariable = enuIfError.TwoIsOne Then
                Return " 2 = 1 "
            ElseIf enuIfErrorVariable = enuIfError.ThrowException Then
                Throw New Exception(strMSGSearchTermEmpty)
            Else
                strLastMessage = strMSGSearchTermEmpty
            End If
        End If

        ' No search columns gets the same handling as empty input, with its own message.
        If arrSearchColumns.Count < 1 Then
            If enuIfErrorVariable = enuIfError.EmptyString Then
                Return ""
            ElseIf enuIfErrorVariable = enuIfError.TwoIsOne Then
                Return " 2 = 1 "
            ElseIf enuIfErrorVariable = enuIfError.ThrowException Then
                Throw New Exception(strMSGNoColumnsToSearch)
            Else
                strLastMessage = strMSGNoColumnsToSearch
            End If
        End If

        '#######  All Words #######


        Dim arrSearchTerms() As String = SearchExpression.Split(New [Char]() {" "c})
        Dim strTemp As String = ""
        ' * means the following terms apply to every column. A column filter replaces it, and the
        ' new value stays for later tokens.
        Dim strColumn As String = "*"
        Dim strWholeQuery As String = ""
        Dim intColumnSeparatorIndex As Integer = 0
        Dim strTemp2 As String = ""
        Dim strTerm As String = ""
        Dim blnHasElements As Boolean = False
        Dim blnColumnsUsed As Boolean = False
        Dim strLongTerm As String = ""
        Dim enuCurrentOperatorVariable As enuCurrentOperator = enuCurrentOperator.Disabled
        Dim blnIsNOTCondition As Boolean = False
        Dim blnInQuotes As Boolean = False
        Dim blnEscapeChar As Boolean = False
        Dim intSearchWordsCount As Integer = 0
        Dim intTermNumber As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer = 0


        '##### ALL WORDS and ANY WORD #####
        If enuTypeOfSearchVariable = enuTypeOfSearch.AllWords Or _
       enuTypeOfSearchVariable = enuTypeOfSearch.AnyWord Or _
       enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAllWords Or _
       enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAnyWord Then
            ' MySQL full-text text with no colon builds a single MATCH over all columns at once,
            ' instead of one group per column. A colon sends the text to the per-column branch, so
            ' column filters still work.
            If enuSQLSyntaxVariable = enuSQLSyntax.MySQLFullTextSearch And Not strWhere.IndexOf(":") <> -1 Then
                ' A cap of 0 admits no term, so the method returns a single space at once.
                If intMaxSearchWordsNumber = 0 Then
                    Return " "
                Else
                    strWholeQuery = ""
                    arrSearchTerms = strWhere.Split(New [Char]() {" "c}) 'split by spaces
                    ' strSearchQuery can be NOT ... only in case of MySQL Full Text Boolean Mode
                    If enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAllWords Or _
                       enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAnyWord Then
                        ' The NOT variants negate the whole MATCH, so rows holding the terms are
                        ' excluded.
                        strWholeQuery = strWholeQuery & " NOT"
                    End If
                    strWholeQuery = strWholeQuery & " MATCH("
                    ' All search columns go into one comma-separated MATCH list, as in
                    ' MATCH(title, body).
                    For j = 0 To arrSearchColumns.Count - 1
                        If j <> 0 Then
                            strWholeQuery = strWholeQuery & ", "
                        End If
                        strWholeQuery = strWholeQuery & ConvertedColumnName(CStr(arrSearchColumns(j)))
                    Next
                    strWholeQuery = strWholeQuery & ") AGAINST ('"
                    strTemp2 = ""
                    For j = 0 To arrSearchTerms.Length - 1
                        If blnUseColumnsFilter Then
                            If arrSearchTerms(k).IndexOf(":") > 0 Then
                                intColumnSeparatorIndex = arrSearchTerms(k).IndexOf(":")
                                If (arrSearchTerms(k).Substring(intColumnSeparatorIndex - 1, 1) <> "\") Then
                                    strColumn = arrSearchTerms(k).Substring(0, intColumnSeparatorIndex)
                                    arrSearchTerms(k) = arrSearchTerms(k).Substring(intColumnSeparatorIndex + 1, arrSearchTerms(k).Length - intColumnSeparatorIndex - 1)
                                    strColumn = strColumn.Trim()
                                    arrSearchTerms(k) = arrSearchTerms(k).Trim()
                                End If
                            ElseIf arrSearchTerms(k).IndexOf(":") = 0 Then
                                ' Trim leading :
                                arrSearchTerms(k) = arrSearchTerms(k).TrimStart(":"c)
                            Else
                                intNextTermIndex = k
                                Do While intNextTermIndex < arrSearchTerms.Length - 1
                                    intNextTermIndex = intNextTermIndex + 1
                                    If arrSearchTerms(intNextTermIndex) <> "" Then
                                        If arrSearchTerms(intNextTermIndex).Substring(0, 1) = ":" Then
                                            strColumn = CStr(arrSearchTerms(k)).ToString()
                                            arrSearchTerms(k) = ""
                                            Exit Do
                                        End If
                                    End If
                                Loop
                            End If
                            If strColumn = "" Then
                                strColumn = "*"
                            End If
                        End If
                        ' The raw word must reach MinSearchWordLength. EscapeString adds no
                        ' padding for this syntax, so the word goes in exactly as escaped.
                        If arrSearchTerms(j).Length >= intMinSearchWordLength Then
                            strTerm = EscapeString(arrSearchTerms(j), False)
                            If strTerm <> "" Then
                                ' Stops once the count equals the cap: with a cap of 2, the third
                                ' usable word ends the loop. A cap of -1 is never reached.
                                If intSearchWordsCount = intMaxSearchWordsNumber Then Exit For
                                If strTemp2 <> "" Then
                                    strTemp2 = strTemp2 & ", "
                                End If
                                If enuTypeOfSearchVariable = enuTypeOfSearch.AllWords Or _
                                enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAllWords Then
                                    ' The AllWords variants mark each term with +, so cat dog
                                    ' gives AGAINST ('+cat, +dog' IN BOOLEAN MODE).
                                    strTemp2 = strTemp2 & "+"
                                End If ' A term without + is optional: a row with any of them matches
                                ' The raw word is recorded, lowercased and de-duplicated, by
                                ' AddSearchTerm.
                                AddSearchTerm(arrSearchTerms(j))
                                intSearchWordsCount = intSearchWordsCount + 1
                                'Adds term
                                strTemp2 = strTemp2 & strTerm
                                intTermNumber = intTermNumber + 1
                            End If
                        End If
                    Next ' Adds terms to query
                    strTemp2 = strTemp2 & "' IN BOOLEAN MODE)"
                    strWholeQuery = strWholeQuery & strTemp2
                End If
            Else
                'Search all columns of record
                ' Starts with MS Access, MS SQL, MS SQL LIKE etc.

                For j = 0 To arrSearchColumns.Count - 1
                    ' Each column is processed separately and builds its own group of predicates
                    ' in strTemp2.
                    strTemp2 = ""
                    ' Re-split for every column, because the column filter parsing below
                    ' overwrites entries by stripping a prefix or blanking a column name, and each
                    ' column must start from the original tokens.
                    arrSearchTerms = SearchExpression.Split(New [Char]() {" "c}) 'split to raw terms
                    ' The filter is reset per column, so a filter met while processing one column
                    ' does not carry into the next column's pass.
                    strColumn = "*"
                    blnHasElements = False
                    ' The cap is counted per column, so with a cap of 2 each column gets at most
                    ' two predicates.
                    intSearchWordsCount = 0

                    'Column names with space will be wrong too, but it is the faster way to simplify it now
                    For k = 0 To arrSearchTerms.Length - 1
                        ' Splitting on single spaces leaves empty entries wherever spaces repeat;
                        ' they are trimmed and skipped.
                        arrSearchTerms(k) = arrSearchTerms(k).Trim()
                        'Could be emptystring
                        If arrSearchTerms(k) <> "" Then
                            If blnUseColumnsFilter Then
                                ' name:term form: the column part is taken and the entry keeps
                                ' only the term, while a backslash before the colon leaves the
                                ' entry whole. Example: title:cat sets the filter to title and the
                                ' entry to cat.
                                If arrSearchTerms(k).IndexOf(":") > 0 Then
                                    intColumnSeparatorIndex = arrSearchTerms(k).IndexOf(":")
                                    If (arrSearchTerms(k).Substring(intColumnSeparatorIndex - 1, 1) <> "\") Then
                                        strColumn = arrSearchTerms(k).Substring(0, intColumnSeparatorIndex)
                                        arrSearchTerms(k) = arrSearchTerms(k).Substring(intColumnSeparatorIndex + 1, arrSearchTerms(k).Length - intColumnSeparatorIndex - 1)
                                        strColumn = strColumn.Trim()
                                        arrSearchTerms(k) = arrSearchTerms(k).Trim()
                                    End If
                                ElseIf arrSearchTerms(k).IndexOf(":") = 0 Then
                                    ' Trim leading :
                                    arrSearchTerms(k) = arrSearchTerms(k).TrimStart(":"c)
                                Else
                                    ' A token without a colon scans every later entry. If one of
                                    ' them begins with a colon, this token becomes the column name
                                    ' and its entry is blanked, as in title :cat.
                                    intNextTermIndex = k
                                    Do While intNextTermIndex < arrSearchTerms.Length - 1
                                        intNextTermIndex = intNextTermIndex + 1
                                        If arrSearchTerms(intNextTermIndex) <> "" Then
                                            If arrSearchTerms(intNextTermIndex).Substring(0, 1) = ":" Then
                                                strColumn = CStr(arrSearchTerms(k)).ToString()
                                                arrSearchTerms(k) = ""
                                                Exit Do
                                            End If
                                        End If
                                    Loop
                                End If
                                If strColumn = "" Then
                                    strColumn = "*"
                                End If
                            End If

                            ' blnInQuotes is never set in this branch, so tokens are escaped as
                            ' single words, not as phrases.
                            strTerm = EscapeString(arrSearchTerms(k), blnInQuotes)

                            'Adds terms:
                            '1. Is not empty query part 
                            '2. Is not noise word
                            '3. Is longer than min length
                            '4. Intnumber of words
                            '5. Column name is in arrSearchTerms(k) or strColumn is "*"

                            If Not strTerm = "" And Not IsNoiseWord(arrSearchTerms(k)) And arrSearchTerms(k).Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber AndAlso (CStr(arrSearchColumns(j)).ToUpper() = strColumn.ToUpper() Or strColumn = "*") Then
                                ' The first predicate in a column's group gets no operator. Later
                                ' ones get AND for the AllWords variants and OR for the AnyWord
                                ' variants.
                                If blnHasElements Then
                                    If enuTypeOfSearchVariable = enuTypeOfSearch.AllWords Or _
                                           enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAllWords Then
                                        enuCurrentOperatorVariable = enuCurrentOperator.And
                                    ElseIf enuTypeOfSearchVariable = enuTypeOfSearch.AnyWord Or _
                                            enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAnyWord Then
                                        enuCurrentOperatorVariable = enuCurrentOperator.Or
                                    End If
                                Else
                                    enuCurrentOperatorVariable = enuCurrentOperator.Disabled
                                End If
                                blnIsNOTCondition = False
                                ' The NOT variants negate each predicate, so NotContainAllWords
                                ' yields title NOT LIKE '%a%' AND title NOT LIKE '%b%'.
                                If enuTypeOfSearchVariable = enuTypeOfSearch.NotContainAllWords Or TypeOfSearch = enuTypeOfSearch.NotContainAnyWord Then
                                    blnIsNOTCondition = True
                                End If
                                ' A running number across all columns, passed on for the Oracle
                                ' Text CONTAINS calls.
                                intTermNumber = intTermNumber + 1
                                strTemp2 = strTemp2 & createQueryFromTerms(strTerm, CStr(arrSearchColumns(j)), False, enuCurrentOperatorVariable, blnIsNOTCondition, intTermNumber)
                                AddSearchTerm(arrSearchTerms(k))
                                intSearchWordsCount = intSearchWordsCount + 1
                                blnHasElements = True
                            End If
                        End If
                    Next 'k - terms


                    'Adds column 
                    '1. Is not empty query part (column in SearchColumns does not contains 0 or more terms)
                    If Not strTemp2.Trim() = "" Then
                        ' Groups after the first are joined by OR for AnyColumn and by AND for
                        ' AllColumns. Example with ANSI, AllWords, columns title and body, and
                        ' text cat dog: ( title LIKE '%cat%' AND title LIKE '%dog%' ) OR ( body
                        ' LIKE '%cat%' AND body LIKE '%dog%' ).
                        If blnColumnsUsed Then
                            If enuWhatColumnsVariable = enuWhatColumns.AnyColumn Then
                                strWholeQuery = strWholeQuery & " OR "
                            Else
                                strWholeQuery = strWholeQuery & " AND "
                            End If
                        End If
                        strWholeQuery = strWholeQuery & " ( " & strTemp2 & " ) "
                        blnColumnsUsed = True
                    End If
                Next 'j
            End If

            '###### PHRASE #####
        ElseIf enuTypeOfSearchVariable = enuTypeOfSearch.ExactPhrase Or (enuTypeOfSearchVariable = enuTypeOfSearch.NotContainPhrase And enuSearchingLogicVariable = enuSearchingLogic.Boolean) Then

            'Disables operator between words in phrase
            For j = 0 To arrSearchColumns.Count - 1
                ' Phrase branch: the whole trimmed text is one term per column, so each column
                ' gets at most one predicate.
                strTemp2 = ""
                blnHasElements = False
                ' Escaped with blnInQuotes still False, since the Expression parser has not run.
                strTerm = EscapeString(strWhere, blnInQuotes)
                'Adds terms:
                '1. Is not empty query part
                '2. Is not noise word
                '3. Notably in phrase term length must be more than 1, counting spaces

                If Not strTerm = "" And Not IsNoiseWord(strWhere) And strWhere.Length >= intMinSearchWordLength Then
                    ' ExactPhrase requires the phrase. NotContainPhrase, which reaches here only
                    ' with Boolean logic, negates it.
                    If enuTypeOfSearchVariable = enuTypeOfSearch.ExactPhrase Then
                        blnIsNOTCondition = False
                    Else
                        blnIsNOTCondition = True
                    End If
                    ' MultipleKey True makes the full-text forms quote the phrase. The operator is
                    ' disabled because each column holds a single predicate, and 2 is the fixed
                    ' Oracle Text CONTAINS number for every column.
                    strTemp2 = createQueryFromTerms(strTerm, CStr(arrSearchColumns(j)), True, enuCurrentOperator.Disabled, blnIsNOTCondition, 2) ': Operator disabled (only one term)
                    ' The whole phrase is recorded as one term.
                    AddSearchTerm(strWhere)
                End If

                'Adds column 
                '1. Is not empty query part (column in SearchColumns does not contains 0 or more terms)
                If Not strTemp2.Trim() = "" Then
                    If blnColumnsUsed Then
                        If enuWhatColumnsVariable = enuWhatColumns.AnyColumn Then
                            strWholeQuery = strWholeQuery & " OR "
                        Else
                            strWholeQuery = strWholeQuery & " AND "
                        End If
                    End If
                    strWholeQuery = strWholeQuery & " ( " & strTemp2 & " ) "
                    blnColumnsUsed = True
                End If
            Next
            intTermNumber = 1

            '######## Expression ######
        ElseIf enuTypeOfSearchVariable = enuTypeOfSearch.Expression Then
            'Search term could be:
            'search_term
            'search_term1 AND search_term2
            '"search_term1 AND search_term2" AND search_term3


            Dim chars() As Char = strWhere.ToCharArray()
            ' The per-column state arrays are declared with upper bound Count, one slot more than
            ' there are columns; only indexes below Count are used.
            Dim intColumnsCount As Integer = arrSearchColumns.Count
            ' strSearchTermsQueries(k) holds what the current character produced for column k.
            ' After each character it is appended to strTempQuery(k), the column's accumulated
            ' query, and then cleared.
            Dim strTempQuery(intColumnsCount), strSearchTermsQueries(intColumnsCount) As String

            'For brackets parsing
            Dim intBracketsStack(intColumnsCount) As Integer

            ' The operator to write before the next predicate or group in each column. Keywords
            ' and special characters set it; it is reset to DefaultOperator after a term and to
            ' Disabled after an opening bracket.
            Dim enuSearchTermsQueriesOperators(intColumnsCount) As enuCurrentOperator

            ' blnSearchTermsQueriesStart is True only for the first term after an open bracket
            Dim blnSearchTermsQueriesStart(intColumnsCount) As Boolean


            ' Every column starts with no pending operator and at the start of a group, so its
            ' first predicate has no leading AND or OR.
            For j = 0 To arrSearchColumns.Count - 1
                enuSearchTermsQueriesOperators(j) = enuCurrentOperator.Disabled
                blnSearchTermsQueriesStart(j) = True
            Next

            ' A single pass over the characters. A token is collected in strLongTerm and flushed
            ' when a space, special character, bracket, closing quote or the last character ends
            ' it.
            For j = 0 To chars.Length - 1
                'Check quote
                If CStr(chars(j)) = """" And enuSearchingLogicVariable = enuSearchingLogic.Boolean Then
                    ' A double quote opens or closes a phrase only under Boolean logic. With other
                    ' logics it falls through to the ordinary character branch and is kept in the
                    ' token.
                    If Not blnEscapeChar Then
                        If blnInQuotes Then
                            'Closing quote: add the whole quoted phrase as one term
                            If Not strLongTerm = "" Then
                                'Get Column name
                                If blnUseColumnsFilter Then
                                    ' The column filter runs on the collected text, so title:"red
                                    ' car" gives column title and phrase red car, because the
                                    ' prefix was still in the token when the quote opened.
                                    GetColumnFilter(strLongTerm, strColumn, j, chars)
                                Else
                                    strColumn = "*"
                                End If
                                ' blnInQuotes is still True here, so the phrase is escaped as a
                                ' multi-word key and its spaces survive in MS SQL full-text.
                                strTerm = EscapeString(strLongTerm, blnInQuotes)
                                If Not strTerm = "" And strLongTerm.Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber And Not (IsNoiseWord(strLongTerm)) Then
                                    For k = 0 To arrSearchColumns.Count - 1
                                        If CStr(arrSearchColumns(k)).ToUpper() = strColumn.ToUpper() Or strColumn = "*" Then
                                            intTermNumber = intTermNumber + 1
                                            ' Phrase predicates are built with MultipleKey True,
                                            ' so the full-text forms wrap them in double quotes.
                                            strSearchTermsQueries(k) = createQueryFromTerms(strTerm, CStr(arrSearchColumns(k)), True, enuSearchTermsQueriesOperators(k), _
                                                     blnIsNOTCondition, intTermNumber)
                                            'only first term of "Term_I AND Term_2" could have operator
                                            enuSearchTermsQueriesOperators(k) = enuDefaultOperatorVariable
                                            blnSearchTermsQueriesStart(k) = False
                                        End If
                                    Next 'k
                                    AddSearchTerm(strLongTerm)
                                    intSearchWordsCount = intSearchWordsCount + 1
                                    blnIsNOTCondition = False
                                End If
                            End If
                            'Getting prepared for next quote
                            blnInQuotes = False
                            ' Cleared whether or not the phrase was accepted, so a rejected phrase
                            ' does not leak into the next token.
                            strLongTerm = ""
                        Else
                            ' Opening quote: the characters that follow are collected verbatim,
                            ' spaces and special characters included, until the closing quote.
                            blnInQuotes = True
                        End If
                    Else
                        'Escaped quote character
                        strLongTerm = strLongTerm & chars(j)
                        ' An escaped quote is kept as a literal character in the token and neither
                        ' opens nor closes a phrase.
                        blnEscapeChar = False
                    End If
                ElseIf blnInQuotes Then
                    strLongTerm = strLongTerm & chars(j)
                ElseIf CStr(chars(j)) = " " Then
                    ' A space ends the token. A keyword sets the pending operator for every
                    ' column, or the NOT flag for the next term, and emits nothing. Any other
                    ' token becomes a predicate in each column its filter allows.
                    strLongTerm = strLongTerm.Trim()
                    If strLongTerm.ToUpper() = strKeywordAND.ToUpper() Then
                        'Is AND
                        strLongTerm = ""
                        For k = 0 To arrSearchColumns.Count - 1
                            enuSearchTermsQueriesOperators(k) = enuCurrentOperator.And
                        Next
                    ElseIf strLongTerm.ToUpper() = strKeywordOR.ToUpper() Then
                        'Is OR
                        strLongTerm = ""
                        For k = 0 To arrSearchColumns.Count - 1
                            enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Or
                        Next
                    ElseIf strLongTerm.ToUpper() = strKeywordNOT.ToUpper() Then
                        'Is Not
                        strLongTerm = ""
                        ' NOT applies to the next accepted term only; it is reset once that term
                        ' is added.
                        blnIsNOTCondition = True
                    ElseIf Not strLongTerm = "" Then
                        If blnUseColumnsFilter Then
                            'Get Column name
                            GetColumnFilter(strLongTerm, strColumn, j, chars)
                        Else
                            strColumn = "*"
                        End If
                        ' Outside quotes blnInQuotes is False, so the token is escaped as a single
                        ' word.
                        strTerm = EscapeString(strLongTerm, blnInQuotes)
                        'Adds terms:
                        '1. Is not empty query part 
                        '2. Is not noise word()
                        '3. Is longer than min length
                        '4. Column name is in arrSearchColumns(k) or strColumn is "*"
                        If Not strTerm = "" And strLongTerm.Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber And Not (IsNoiseWord(strLongTerm)) Then
                            For k = 0 To arrSearchColumns.Count - 1
                                If CStr(arrSearchColumns(k)).ToUpper() = strColumn.ToUpper() Or strColumn = "*" Then
                                    intTermNumber = intTermNumber + 1
                                    ' Assignment rather than append is enough here, because the
                                    ' fragment is emptied after every character.
                                    strSearchTermsQueries(k) = createQueryFromTerms(strTerm, CStr(arrSearchColumns(k)), _
                                                            False, _
                                                            enuSearchTermsQueriesOperators(k), _
                                                            blnIsNOTCondition, _
                                                             intTermNumber)
                                    'only first term of "Term_I AND Term_2" could have operator
                                    enuSearchTermsQueriesOperators(k) = enuDefaultOperatorVariable
                                    ' The next term in this column is no longer the first of its
                                    ' group; the closing-bracket logic relies on this flag.
                                    blnSearchTermsQueriesStart(k) = False
                                End If
                            Next 'k
                            AddSearchTerm(strLongTerm)
                            intSearchWordsCount = intSearchWordsCount + 1
                            blnIsNOTCondition = False
                        End If
                        strLongTerm = ""
                    Else
                        strLongTerm = ""
                    End If
                    ' A space also cancels a pending backslash escape.
                    blnEscapeChar = False
                ElseIf CStr(chars(j)) = "+" Then
                    If blnEscapeChar Then
                        strLongTerm = strLongTerm & chars(j)
                        blnEscapeChar = False
                    ElseIf blnInQuotes Then
                        strLongTerm = strLongTerm & chars(j)
                    ElseIf blnUseSpecialCharacters Then
                        'Symbol for AND in MS SQL, MySQL
                        For k = 0 To arrSearchColumns.Count - 1
                            ' + sets AND for every column before the pending token is flushed, so
                            ' that token is also written with AND in front of it. AND and OR
                            ' keywords before + are discarded, while NOT still sets the flag.
                            enuSearchTermsQueriesOperators(k) = enuCurrentOperator.And
                        Next
                        strLongTerm = strLongTerm.Trim()
                        If strLongTerm.ToUpper() = strKeywordAND.ToUpper() Then
                            'AND means nothing there
                            strLongTerm = ""
                        ElseIf strLongTerm.ToUpper() = strKeywordOR.ToUpper() Then
                            'Is OR
                            strLongTerm = ""
                        ElseIf strLongTerm.ToUpper() = strKeywordNOT.ToUpper() Then
                            'Is Not
                            strLongTerm = ""
                            blnIsNOTCondition = True
                        ElseIf Not strLongTerm = "" Then
                            If blnUseColumnsFilter Then
                                GetColumnFilter(strLongTerm, strColumn, j, chars)
                            Else
                                strColumn = "*"
                            End If
                            strTerm = EscapeString(strLongTerm, blnInQuotes)
                            'Adds terms:
                            '1. Is not empty query part 
                            '2. Is not noise word
                            '3. Is longer than min length
                            '4. Column name is in arrSearchColumns(k) or strColumn is "*"
                            If Not strTerm = "" And strLongTerm.Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber And Not (IsNoiseWord(strLongTerm)) Then
                                For k = 0 To arrSearchColumns.Count - 1
                                    If CStr(arrSearchColumns(k)).ToUpper() = strColumn.ToUpper Or strColumn = "*" Then
                                        intTermNumber = intTermNumber + 1
                                        strSearchTermsQueries(k) = createQueryFromTerms(strTerm, CStr(arrSearchColumns(k)), False, enuSearchTermsQueriesOperators(k), blnIsNOTCondition, intTermNumber)
                                        blnSearchTermsQueriesStart(k) = False
                                        enuSearchTermsQueriesOperators(k) = enuDefaultOperatorVariable
                                    End If
                                Next
                                AddSearchTerm(strLongTerm)
                                intSearchWordsCount = intSearchWordsCount + 1
                                blnIsNOTCondition = False
                            End If
                        End If
                    Else
                        ' With special characters off, + is an ordinary term character.
                        strLongTerm = strLongTerm & chars(j)
                    End If
                ElseIf CStr(chars(j)) = "-" Then
                    If blnEscapeChar Then
                        strLongTerm = strLongTerm & chars(j)
                        blnEscapeChar = False
                    ElseIf blnInQuotes Then
                        strLongTerm = strLongTerm & chars(j)
                    ElseIf Not blnUseSpecialCharacters Then
                        strLongTerm = strLongTerm & chars(j)
                    Else
                        ' - flushes the pending token with the current operator, then marks the
                        ' next term as NOT. Example with DefaultOperator AND: cat -dog gives the
                        ' cat predicate followed by AND title NOT LIKE '%dog%'.
                        strLongTerm = strLongTerm.Trim()
                        If strLongTerm.ToUpper() = strKeywordAND.ToUpper() Then
                            'Is AND
                            strLongTerm = ""
                            For k = 0 To arrSearchColumns.Count - 1
                                enuSearchTermsQueriesOperators(k) = enuCurrentOperator.And
                            Next
                        ElseIf strLongTerm.ToUpper() = strKeywordOR.ToUpper() Then
                            'Is OR
                            strLongTerm = ""
                            For k = 0 To arrSearchColumns.Count - 1
                                enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Or
                            Next
                        ElseIf strLongTerm.ToUpper() = strKeywordNOT.ToUpper() Then
                            'Is Not
                            strLongTerm = ""
                            blnIsNOTCondition = True
                        ElseIf Not strLongTerm = "" Then
                            If blnUseColumnsFilter Then
                                GetColumnFilter(strLongTerm, strColumn, j, chars)
                            Else
                                strColumn = "*"
                            End If
                            strTerm = EscapeString(strLongTerm, blnInQuotes)
                            'Adds terms:
                            '1. Is not empty query part 
                            '2. Is not noise word
                            '3. Is longer than min length
                            '4. Column name is in arrSearchColumns(k) or strColumn is "*"
                            If Not strTerm = "" And strLongTerm.Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber And Not (IsNoiseWord(strLongTerm)) Then
                                For k = 0 To arrSearchColumns.Count - 1
                                    'Checking for column name
                                    If CStr(arrSearchColumns(k)).ToUpper() = strColumn.ToUpper() Or strColumn = "*" Then
                                        intTermNumber = intTermNumber + 1
                                        strSearchTermsQueries(k) = createQueryFromTerms(strTerm, CStr(arrSearchColumns(k)), _
                                                                False, _
                                                                enuSearchTermsQueriesOperators(k), _
                                                                blnIsNOTCondition, _
                                                                intTermNumber)
                                        enuSearchTermsQueriesOperators(k) = enuDefaultOperatorVariable
                                        blnSearchTermsQueriesStart(k) = False
                                    End If
                                Next
                                AddSearchTerm(strLongTerm)
                                intSearchWordsCount = intSearchWordsCount + 1
                            End If
                        End If
                        ' Set after the flush, so the NOT belongs to the term that follows the
                        ' minus sign rather than the one before it.
                        blnIsNOTCondition = True
                    End If
                ElseIf CStr(chars(j)) = "|" Then
                    If blnEscapeChar Then
                        strLongTerm = strLongTerm & chars(j)
                        blnEscapeChar = False
                    ElseIf blnUseSpecialCharacters And Not blnInQuotes Then
                        ' | sets OR for every column and trims the pending token without flushing
                        ' it. With spaces around it, as in cat | dog, the result is the cat
                        ' predicate, then OR, then the dog predicate.
                        For k = 0 To arrSearchColumns.Count - 1
                            enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Or
                        Next
                        strLongTerm = strLongTerm.Trim()
                    Else
                        ' When escaped, inside quotes, or with special characters off, | is an
                        ' ordinary character.
                        strLongTerm = strLongTerm & chars(j)
                    End If
                ElseIf CStr(chars(j)) = "\" Then
                    If blnEscapeChar Then
                        strLongTerm = strLongTerm & chars(j)
                        blnEscapeChar = False
                    Else
                        ' A single backslash only arms the escape for the next character; two in a
                        ' row put one literal backslash into the token.
                        blnEscapeChar = True
                    End If
                ElseIf CStr(chars(j)) = "(" Or CStr(chars(j)) = ")" Then
                    If blnInQuotes Then
                        strLongTerm = strLongTerm & chars(j)
                    ElseIf blnEscapeChar Then
                        strLongTerm = strLongTerm & chars(j)
                        blnEscapeChar = False
                    Else
                        ' A bracket outside quotes first flushes the pending token as a space
                        ' would, appending to this character's fragment, and then opens or closes
                        ' a group in each column.
                        strLongTerm = strLongTerm.Trim()
                        If strLongTerm.ToUpper() = strKeywordAND.ToUpper() Then
                            'Is And
                            strLongTerm = ""
                            For k = 0 To arrSearchColumns.Count - 1
                                enuSearchTermsQueriesOperators(k) = enuCurrentOperator.And
                            Next
                        ElseIf strLongTerm.ToUpper() = strKeywordOR.ToUpper() Then
                            'Is OR
                            strLongTerm = ""
                            For k = 0 To arrSearchColumns.Count - 1
                                enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Or
                            Next
                        ElseIf strLongTerm.ToUpper() = strKeywordNOT.ToUpper() Then
                            'Is Not
                            strLongTerm = ""
                            blnIsNOTCondition = True
                        ElseIf Not strLongTerm = "" Then
                            If blnUseColumnsFilter Then
                                GetColumnFilter(strLongTerm, strColumn, j, chars)
                            Else
                                strColumn = "*"
                            End If
                            strTerm = EscapeString(strLongTerm, blnInQuotes)
                            'Adds terms:
                            '1. Is not empty query part 
                            '2. Is not noise word
                            '3. Is longer than min length
                            '4. Column name is in arrSearchColumns(k) or strColumn is "*"
                            If Not strTerm = "" And strLongTerm.Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber And Not (IsNoiseWord(strLongTerm)) Then
                                For k = 0 To arrSearchColumns.Count - 1
                                    'Checking for column name
                                    If CStr(arrSearchColumns(k)).ToUpper() = strColumn.ToUpper Or strColumn = "*" Then
                                        intTermNumber = intTermNumber + 1
                                        strSearchTermsQueries(k) = strSearchTermsQueries(k) & createQueryFromTerms(strTerm, CStr(arrSearchColumns(k)), _
                                                                False, _
                                                                enuSearchTermsQueriesOperators(k), _
                                                                blnIsNOTCondition, _
                                                                intTermNumber)
                                        blnSearchTermsQueriesStart(k) = False
                                    End If
                                Next
                                AddSearchTerm(strLongTerm)
                                intSearchWordsCount = intSearchWordsCount + 1
                                strLongTerm = ""
                            End If
                        End If

                        For k = 0 To arrSearchColumns.Count - 1
                            If CStr(chars(j)) = "(" Then
                                ' Opening bracket: the depth rises, the pending operator and any
                                ' NOT go before the bracket, and the group starts with no
                                ' operator, so its first term has none.
                                intBracketsStack(k) = intBracketsStack(k) + 1
                                If enuSearchTermsQueriesOperators(k) = enuCurrentOperator.And Then
                                    strSearchTermsQueries(k) = strSearchTermsQueries(k) & " AND"
                                ElseIf enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Or Then
                                    strSearchTermsQueries(k) = strSearchTermsQueries(k) & " OR"
                                End If
                                If blnIsNOTCondition Then
                                    strSearchTermsQueries(k) = strSearchTermsQueries(k) & " NOT"
                                End If
                                strSearchTermsQueries(k) = strSearchTermsQueries(k) & " ("
                                blnSearchTermsQueriesStart(k) = True
                                enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Disabled
                            ElseIf intBracketsStack(k) > 0 Then
                                ' Reached only while a group is open in this column; a closing
                                ' bracket at depth 0 is ignored.
                                intBracketsStack(k) = intBracketsStack(k) - 1
                                'Are we in first searched term in query part? If first term, remove parts of query like OR, NOT
                                If blnSearchTermsQueriesStart(k) Then
                                    ' The open bracket is already in strTempQuery: take it back from there
                                    strSearchTermsQueries(k) = strTempQuery(k).TrimEnd()
                                    ' To remove an empty group, the column's accumulated query is
                                    ' moved into the fragment and the accumulated text is cleared;
                                    ' the trimmed fragment is appended back after this character.
                                    ' Example: cat () gives title LIKE '%cat%' AND (, which is cut
                                    ' back to title LIKE '%cat%'.
                                    strTempQuery(k) = ""
                                    strSearchTermsQueries(k) = strSearchTermsQueries(k).TrimEnd("("c).TrimEnd()
                                    ' NOT is removed before the operator because the opening
                                    ' bracket wrote the operator first and NOT after it.
                                    If strSearchTermsQueries(k).EndsWith(" NOT") Then
                                        strSearchTermsQueries(k) = strSearchTermsQueries(k).Substring(0, strSearchTermsQueries(k).Length - 4)
                                    End If
                                    If strSearchTermsQueries(k).EndsWith(" AND") Then
                                        strSearchTermsQueries(k) = strSearchTermsQueries(k).Substring(0, strSearchTermsQueries(k).Length - 4)
                                    ElseIf strSearchTermsQueries(k).EndsWith(" OR") Then
                                        strSearchTermsQueries(k) = strSearchTermsQueries(k).Substring(0, strSearchTermsQueries(k).Length - 3)
                                    End If
                                Else
                                    ' A group that received a term is closed normally.
                                    strSearchTermsQueries(k) = strSearchTermsQueries(k) & " )"
                                End If
                                'Where a group was taken back at the start of the query or of its own group, no term has come yet
                                blnSearchTermsQueriesStart(k) = strSearchTermsQueries(k) = "" OrElse strSearchTermsQueries(k).EndsWith("(")
                                ' After a real or removed group, a following term needs
                                ' DefaultOperator, unless the query or its enclosing group is
                                ' still empty.
                                If blnSearchTermsQueriesStart(k) Then enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Disabled Else enuSearchTermsQueriesOperators(k) = enuDefaultOperatorVariable
                            End If
                        Next
                        ' A NOT before a bracket applies to that group only.
                        blnIsNOTCondition = False

                    End If
                ElseIf CStr(chars(j)) = ":" Then
                    ' The colon stays in the token so GetColumnFilter can find it.
                    strLongTerm = strLongTerm & chars(j)
                    If blnEscapeChar Then
                        ' An escaped colon gets its backslash back in front of it. GetColumnFilter
                        ' then leaves the token whole, and EscapeString later emits the colon as a
                        ' literal character without the backslash.
                        strLongTerm = strLongTerm.Insert(strLongTerm.Length - 1, "\")
                        blnEscapeChar = False
                    End If
                ElseIf j = chars.Length - 1 Then
                    ' The last character ends the final token only when it is an ordinary
                    ' character; a final quote, bracket or special character is handled by its own
                    ' branch instead. A trailing keyword sets state but emits nothing.
                    strLongTerm = strLongTerm & chars(j).ToString()
                    strLongTerm = strLongTerm.Trim()
                    'Is And
                    If strLongTerm.ToUpper() = strKeywordAND.ToUpper() Then
                        strLongTerm = ""
                        For k = 0 To arrSearchColumns.Count - 1
                            enuSearchTermsQueriesOperators(k) = enuCurrentOperator.And
                        Next
                        'Is OR
                    ElseIf strLongTerm.ToUpper() = strKeywordOR.ToUpper() Then
                        strLongTerm = ""
                        For k = 0 To arrSearchColumns.Count - 1
                            enuSearchTermsQueriesOperators(k) = enuCurrentOperator.Or
                        Next
                    ElseIf strLongTerm.ToUpper() = strKeywordNOT.ToUpper() Then
                        strLongTerm = ""
                        blnIsNOTCondition = True
                    ElseIf Not strLongTerm = "" Then
                        If blnUseColumnsFilter Then
                            'Get Column name
                            GetColumnFilter(strLongTerm, strColumn, j, chars)
                        Else
                            strColumn = "*"
                        End If
                        strTerm = EscapeString(strLongTerm, blnInQuotes)
                        If Not strTerm = "" And strLongTerm.Length >= intMinSearchWordLength And intSearchWordsCount < intMaxSearchWordsNumber And Not (IsNoiseWord(strLongTerm)) Then
                            'Adds terms:
                            '1. Is not empty query part 
                            '2. Is not noise word
                            '3. Is longer than min length
                            '4. Column name is in arrSearchColumns(k) or strColumn is "*"

                            For k = 0 To arrSearchColumns.Count - 1
                                If CStr(arrSearchColumns(k)).ToUpper() = strColumn.ToUpper Or strColumn = "*" Then
                                    intTermNumber = intTermNumber + 1
                                    strSearchTermsQueries(k) = strSearchTermsQueries(k) & createQueryFromTerms(strTerm, CStr(arrSearchColumns(k)), False, _
                                                            enuSearchTermsQueriesOperators(k), _
                                                            blnIsNOTCondition, _
                                                             intTermNumber)
                                    ' Same as above
                                    enuSearchTermsQueriesOperators(k) = enuDefaultOperatorVariable
                                End If
                            Next
                            AddSearchTerm(strLongTerm)
                            intSearchWordsCount = intSearchWordsCount + 1
                        End If

                    End If
                Else
                    'Its usual char 
                    strLongTerm = strLongTerm & chars(j).ToString()
                End If

                ' Fragments produced by this character are moved onto each column's accumulated
                ' query. The closing-bracket logic depends on this step to put back the text it
                ' took.
                For k = 0 To arrSearchColumns.Count - 1
                    If Not strSearchTermsQueries(k) = "" Then
                        strTempQuery(k) = strTempQuery(k) & strSearchTermsQueries(k)
                        strSearchTermsQueries(k) = ""
                    End If
                Next
            Next 'of chars parsing 

            'Getting all search terms query parts together!
            For k = 0 To arrSearchColumns.Count - 1
                'Close the brackets left open
                While intBracketsStack(k) > 0
                    ' Groups left open are closed, so (cat dog ends with a ) added.
                    strTempQuery(k) = strTempQuery(k) & " )"
                    intBracketsStack(k) = intBracketsStack(k) - 1
                End While
                ' Columns whose query stayed empty are left out; the rest are parenthesised and
                ' joined by WhatColumns.
                If Not strTempQuery(k) = "" Then
                    If blnColumnsUsed Then
                        If enuWhatColumnsVariable = enuWhatColumns.AnyColumn Then
                            strWholeQuery = strWholeQuery & " OR"
                        Else
                            strWholeQuery = strWholeQuery & " AND"
                        End If
                    End If
                    strWholeQuery = strWholeQuery & " ( " & strTempQuery(k) & " ) "
                    blnColumnsUsed = True
                End If
            Next

        End If

        'Return msg message
        If strWholeQuery = "" Or alSearchTermsArray.Count < 1 Then
            ' Also reached when text was built but no term was accepted. In the MySQL full-text
            ' branch the query text is never empty, so there the term count decides.
            If enuIfErrorVariable = enuIfError.EmptyString Then
                Return ""
            ElseIf enuIfErrorVariable = enuIfError.TwoIsOne Then
                Return " 2 = 1 "
            ElseIf enuIfErrorVariable = enuIfError.ThrowException Then
                Throw New Exception(strMSGWhereClauseIsEmpty)
            Else
                strLastMessage = strMSGWhereClauseIsEmpty
            End If
        End If


        Return strWholeQuery

    End Function

    ''' <summary>
    ''' Uses the control's current Text, which is what the user typed into the box.
    ''' </summary>
    Public Function getWhereClause() As String
        Return getWhereClause(Me.Text)
    End Function

#End Region

#Region "Encryption"

    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        ' Get the string into a character array
        Dim CharArray As Char() = stringToConvert.ToCharArray
        Dim theBytes As Byte() = New [Byte](-1) {}
        ReDim theBytes(CInt(CharArray.[GetLength](1)))
        Dim i As Integer = 0
        For i = 0 To i < theBytes.Length
            theBytes(i) = Convert.ToByte(CharArray(i))
        Next i

        Return theBytes
    End Function

    ''' <summary>
    ''' Encrypts the ASCII bytes of originalString with TripleDES in CBC mode and returns the
    ''' ciphertext as Base64. The key is the MD5 hash of encryptionKey's ASCII bytes. The license
    ''' check compares these Base64 strings.
    ''' </summary>
    Private Function Encrypt(ByVal originalString As String, ByVal encryptionKey As String) As String

        Dim md5CryptoService As New Security.Cryptography.MD5CryptoServiceProvider
        ' Any key string is reduced to a 16-byte MD5 digest, a length TripleDES accepts as a key.
        Dim theKey As Byte() = md5CryptoService.ComputeHash(System.Text.Encoding.ASCII.GetBytes(encryptionKey))
        md5CryptoService = Nothing

        Dim tripleDesService As New Security.Cryptography.TripleDESCryptoServiceProvider
        tripleDesService.Key = theKey
        tripleDesService.Mode = Security.Cryptography.CipherMode.CBC

        Dim inputData As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(originalString)
        ' TransformFinalBlock encrypts the whole input, with padding, in one call; Base64 turns
        ' the bytes into text that can be compared as a string.
        Dim encryptedData As String = Convert.ToBase64String(tripleDesService.CreateEncryptor().TransformFinalBlock(inputData, 0, inputData.Length))
        tripleDesService = Nothing

        Return encryptedData
    End Function

    ''' <summary>
    ''' Uses the same key derivation and mode in the decrypting direction: Base64 decode, TripleDES
    ''' decrypt, then ASCII decode.
    ''' </summary>
    Private Function Decrypt(ByVal encryptedString As String, ByVal encryptionKey As String) As String
        Dim md5CryptoService As New Security.Cryptography.MD5CryptoServiceProvider
        Dim theKey As Byte() = md5CryptoService.ComputeHash(System.Text.Encoding.ASCII.GetBytes(encryptionKey))
        md5CryptoService = Nothing

        Dim tripleDesService As New Security.Cryptography.TripleDESCryptoServiceProvider
        tripleDesService.Key = theKey
        tripleDesService.Mode = Security.Cryptography.CipherMode.CBC

        Dim inputData As Byte() = Convert.FromBase64String(encryptedString)
        Dim originalData As String = System.Text.ASCIIEncoding.ASCII.GetString(tripleDesService.CreateDecryptor().TransformFinalBlock(inputData, 0, inputData.Length))
        tripleDesService = Nothing

        Return originalData
    End Function

#End Region

End Class
