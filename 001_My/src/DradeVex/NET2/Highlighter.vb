Option Explicit On
Option Strict On

Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Text
Imports System.ComponentModel

Namespace DradeVex.NET2

''' <summary>
''' Chooses how getMarkedText wraps a match. Simple builds an inline-styled SPAN with optional u, i
''' and b tags. CssClass builds a span with a class attribute. Advanced puts the word's own
''' HTMLBefore and HTMLAfter around the match.
''' </summary>
Public Enum enuMode
    Simple = 0
    CssClass = 1
    Advanced = 2
End Enum

''' <summary>
''' Holds one word to mark plus the settings for every mode. getMarkedText reads only the settings
''' that belong to the word's HighlightMode, so for example CssClass has no effect on a Simple word.
''' </summary>
Public Class HighlightWord
    Private sHTMLBefore As String = ""
    Private sHTMLAfter As String = ""
    Private sWord As String = ""
    Private mMode As enuMode = enuMode.Simple
    Private strBackgroundColor As String = ""
    Private strFontName As String = ""
    Private strFontSize As String = ""
    Private strFontColor As String = ""
    Private bUnderline As Boolean = False
    ''' <summary>
    ''' Italic and Bold start as True. A Simple-mode word with nothing else set is therefore
    ''' rendered as &lt;i&gt;&lt;b&gt;word&lt;/b&gt;&lt;/i&gt; inside a SPAN whose style attribute
    ''' is empty.
    ''' </summary>
    Private bItalic As Boolean = True
    Private bBold As Boolean = True
    Private strCssClass As String = ""

    ''' <summary>
    ''' Defaults to Simple. The Boolean-style AddHighlightWord and getMarkedText overloads never set
    ''' it, so they rely on this default.
    ''' </summary>
    Public Property HighlightMode() As enuMode

        Get

            Return mMode

        End Get

        Set(ByVal value As enuMode)

            mMode = value

        End Set

    End Property

    Public Property BackgroundColor() As String

        Get

            Return strBackgroundColor

        End Get

        Set(ByVal value As String)

            strBackgroundColor = value

        End Set

    End Property

    Public Property FontName() As String

        Get

            Return strFontName

        End Get

        Set(ByVal value As String)

            strFontName = value

        End Set

    End Property

    Public Property FontSize() As String

        Get

            Return strFontSize

        End Get

        Set(ByVal value As String)

            strFontSize = value

        End Set

    End Property

    Public Property FontColor() As String

        Get

            Return strFontColor

        End Get

        Set(ByVal value As String)

            strFontColor = value

        End Set

    End Property

    Public Property Underline() As Boolean

        Get

            Return bUnderline

        End Get

        Set(ByVal value As Boolean)

            bUnderline = value

        End Set

    End Property

    Public Property Italic() As Boolean

        Get

            Return bItalic

        End Get

        Set(ByVal value As Boolean)

            bItalic = value

        End Set

    End Property

    Public Property Bold() As Boolean

        Get

            Return bBold

        End Get

        Set(ByVal value As Boolean)

            bBold = value

        End Set

    End Property

    Public Property CssClass() As String

        Get

            Return strCssClass

        End Get

        Set(ByVal value As String)

            strCssClass = value

        End Set

    End Property

    ''' <summary>
    ''' In Advanced mode getMarkedText appends HTMLBefore and HTMLAfter as given, with the encoded
    ''' match between them.
    ''' </summary>
    Public Property HTMLBefore() As String

        Get

            Return sHTMLBefore

        End Get

        Set(ByVal Value As String)

            sHTMLBefore = Value

        End Set

    End Property

    Public Property HTMLAfter() As String

        Get

            Return sHTMLAfter

        End Get

        Set(ByVal Value As String)

            sHTMLAfter = Value

        End Set

    End Property

    ''' <summary>
    ''' Matched as a case-insensitive substring anywhere in the text, not as a whole word. An empty
    ''' Word is skipped by getMarkedText.
    ''' </summary>
    Public Property Word() As String

        Get

            Return sWord

        End Get

        Set(ByVal Value As String)

            sWord = Value

        End Set

    End Property

End Class

''' <summary>
''' A server control, also exposed through COM by the three GUID constants below. ToolboxData
''' supplies the tag markup a designer inserts for it.
''' </summary>
<ComClass(Highlighter.ClassID, Highlighter.Interfaceid, Highlighter.eventsid), ToolboxData("<{0}:Highlighter runat=server></{0}:Highlighter>"), System.Web.AspNetHostingPermission(System.Security.Permissions.SecurityAction.Demand)> Public Class Highlighter : Inherits System.Web.UI.Control

    Public Const ClassID As String = "A02A59CA-DED0-4187-B619-0180C75F1A42"
    Public Const Interfaceid As String = "5D073B2A-2667-42b3-9E27-9B1402C2898E"
    Public Const eventsid As String = "6285D29B-8A6A-4cba-847F-9A023E4C77F8"

    ''' <summary>
    ''' getMarkedText compares this to the encrypted host name and to the encrypted server address.
    ''' </summary>
    Dim strLicenseCode As String = ""

    Dim bTranslateToHTML As Boolean = True

    ''' <summary>
    ''' Stays Nothing until the first AddHighlightWord call. It grows by one element per call, and
    ''' RemoveAllHighlightWords sets it back to Nothing. getMarkedText tries the words in this array
    ''' order.
    ''' </summary>
    Dim hwWords() As HighlightWord

    ''' <summary>
    ''' These loop counters are fields, so every loop in the class shares them. The string-array
    ''' getMarkedText overloads finish their own loop before calling the main overload, which then
    ''' reuses iNum from zero.
    ''' </summary>
    Dim iNum As Integer = 0
    Dim iNum2 As Integer = 0

    ''' <summary>
    ''' Used as the host when no request is available, and as the input of the first licence
    ''' comparison. It is read through CStr at each use.
    ''' </summary>
    Dim pSites As Object = "localhost"
    Dim tK1 As Object = "ereerwqwfdmsoeefeeewf"

    ''' <summary>
    ''' getMarkedText compares this to Encrypt2 of pSites under tK1. A match lets marking go ahead
    ''' without checking strLicenseCode.
    ''' </summary>
    Dim sDefaultWord As String = "5sNg1AQ4tq/tZQcXFmhlbw=="

    ''' <summary>
    ''' Holds the result of getFirstWordPosition. getMarkedText also resets it to -1.
    ''' </summary>
    Dim iPos As Integer = -1

    Public Property LicenseCode() As String
        Get
            Return strLicenseCode
        End Get
        Set(ByVal Value As String)
            strLicenseCode = ""
        End Set
    End Property

    <Description("If true, highlighted words will be encoded to HTML")> _
    Public Property TranslateToHTML() As Boolean

        Get

            Return bTranslateToHTML

        End Get

        Set(ByVal Value As Boolean)

            bTranslateToHTML = Value

        End Set

    End Property

    <Description("Collection of words which will be highlighted when getMarkedText function is called")> _
    Public Property HighlightWords() As HighlightWord()

        Get

            Return hwWords

        End Get

        Set(ByVal Value() As HighlightWord)

            hwWords = Value

        End Set

    End Property

    ''' <summary>
    ''' ReDim Preserve hwWords(hwWords.Length) raises the upper bound to the old length, so 2
    ''' elements become 3 and the new word goes into the last index. A Nothing array first becomes a
    ''' one-element array.
    ''' </summary>
    Public Sub AddHighlightWord(ByVal Word As String, ByVal HTMLBefore As String, ByVal HTMLAfter As String)

        If hwWords Is Nothing Then
            ReDim hwWords(0)
        Else
            ReDim Preserve hwWords(hwWords.Length)
        End If

        Dim hwWord As New HighlightWord()

        hwWord.Word = Word
        hwWord.HTMLBefore = HTMLBefore
        hwWord.HTMLAfter = HTMLAfter
        hwWord.HighlightMode = enuMode.Advanced

        hwWords(hwWords.Length - 1) = hwWord

    End Sub

    ''' <summary>
    ''' Stores the given object itself, with whatever mode and settings it already carries. Changes
    ''' made to that object after adding it still affect later marking.
    ''' </summary>
    Public Sub AddHighlightWord(ByVal Word As HighlightWord)

        If hwWords Is Nothing Then
            ReDim hwWords(0)
        Else
            ReDim Preserve hwWords(hwWords.Length)
        End If

        ' Goes through the HighlightWords property, which returns the same hwWords array just
        ' resized.
        hwWords(HighlightWords.Length - 1) = Word

    End Sub

    Public Sub AddHighlightWord(ByVal Word As String, ByVal CssClass As String)

        If hwWords Is Nothing Then
            ReDim hwWords(0)
        Else
            ReDim Preserve hwWords(hwWords.Length)
        End If

        Dim hwWord As New HighlightWord()

        hwWord.Word = Word
        hwWord.CssClass = CssClass
        hwWord.HighlightMode = enuMode.CssClass

        hwWords(hwWords.Length - 1) = hwWord

    End Sub

    ''' <summary>
    ''' Each flag string is converted with Convert.ToBoolean, which accepts "True" or "False" in any
    ''' case. Any other text throws FormatException before the word is added.
    ''' </summary>
    Public Sub ASPAddHighlightWord(ByVal Word As String, ByVal Bold As String, ByVal Italic As String, ByVal Underline As String, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As String, ByVal BackgroundColor As String)

        AddHighlightWord(Word, Convert.ToBoolean(Bold), Convert.ToBoolean(Italic), Convert.ToBoolean(Underline), FontName, FontSize, FontColor, BackgroundColor)

    End Sub

    ''' <summary>
    ''' Leaves HighlightMode at its Simple default, so the Boolean and font arguments decide the
    ''' generated SPAN.
    ''' </summary>
    Public Sub AddHighlightWord(ByVal Word As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As String, ByVal BackgroundColor As String)

        If hwWords Is Nothing Then
            ReDim hwWords(0)
        Else
            ReDim Preserve hwWords(hwWords.Length)
        End If

        Dim hwWord As New HighlightWord()

        hwWord.Word = Word
        hwWord.Bold = Bold
        hwWord.Italic = Italic
        hwWord.Underline = Underline
        hwWord.FontColor = FontColor
        hwWord.FontName = FontName
        hwWord.FontSize = FontSize
        hwWord.BackgroundColor = BackgroundColor

        hwWords(hwWords.Length - 1) = hwWord

    End Sub

    ''' <summary>
    ''' Rebuilds the array from every entry whose Word differs from the argument, so duplicates of
    ''' that word all go in one call. If nothing is left, NewWords stays Nothing and hwWords becomes
    ''' Nothing, as after RemoveAllHighlightWords. Returns True whatever was removed.
    ''' </summary>
    Public Function RemoveHighlightWord(ByVal Word As String) As Boolean

        Dim NewWords() As HighlightWord

        ' With no words stored there is nothing to remove, and the result is still True.
        If hwWords Is Nothing Then Return True

        For iNum = 0 To hwWords.Length - 1
            If Not hwWords(iNum).Word = Word Then
                If NewWords Is Nothing Then
                    ReDim NewWords(0)
                Else
                    ReDim Preserve NewWords(NewWords.Length)
                End If
                NewWords(NewWords.Length - 1) = hwWords(iNum)
            End If
        Next

        hwWords = NewWords

        Return True

    End Function

    Public Function RemoveAllHighlightWords() As Boolean

        hwWords = Nothing

        Return True

    End Function

    Public Function ASPGetMarkedText(ByVal Text As String) As String

        Return getMarkedText(Text)

    End Function

    'emptyVersion
    Public Function getMarkedText(ByVal Text As String) As String

        ' Uses the stored words. With none stored, the main overload returns Text unchanged once
        ' the licence check passes.
        Return getMarkedText(Text, hwWords)

    End Function
    'ASP
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As String, ByVal HTMLBefore As String, ByVal HTMLAfter As String) As String


        ' Sizing by Length - 1 gives a zero-length array for an empty word list, and the main
        ' overload then returns an empty string. A Nothing list throws at .Length.
        Dim newHLwords(HighLightWords.Length - 1) As HighlightWord

        For iNum = 0 To HighLightWords.Length - 1

            newHLwords(iNum) = New HighlightWord()

            newHLwords(iNum).HTMLAfter = HTMLAfter
            newHLwords(iNum).HTMLBefore = HTMLBefore
            newHLwords(iNum).HighlightMode = enuMode.Advanced
            newHLwords(iNum).Word = HighLightWords(iNum)
        Next

        ' Every word shares the same HTMLBefore and HTMLAfter in Advanced mode.
        Return getMarkedText(Text, newHLwords)

    End Function
    'asp
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As String, ByVal CssClass As String) As String

        Dim newHLwords(HighLightWords.Length - 1) As HighlightWord

        For iNum = 0 To HighLightWords.Length - 1

            newHLwords(iNum) = New HighlightWord()

            newHLwords(iNum).Word = HighLightWords(iNum)
            newHLwords(iNum).CssClass = CssClass
            newHLwords(iNum).HighlightMode = enuMode.CssClass
        Next

        ' Every word gets the same class in CssClass mode.
        Return getMarkedText(Text, newHLwords)

    End Function

    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As String, ByVal BackgroundColor As String) As String

        ' Leaves each word in Simple mode, with the same style flags and font values for all of
        ' them.
        Dim newHlwords(HighLightWords.Length - 1) As HighlightWord

        For iNum = 0 To HighLightWords.Length - 1

            newHlwords(iNum) = New HighlightWord()

            newHlwords(iNum).Word = HighLightWords(iNum)
            newHlwords(iNum).Bold = Bold
            newHlwords(iNum).Italic = Italic
            newHlwords(iNum).Underline = Underline
            newHlwords(iNum).FontName = FontName
            newHlwords(iNum).FontSize = FontSize
            newHlwords(iNum).FontColor = FontColor
            newHlwords(iNum).BackgroundColor = BackgroundColor
        Next

        Return getMarkedText(Text, newHlwords)

    End Function

    ''' <summary>
    ''' Walks the text one character at a time, adding each to a buffer. After every character it
    ''' checks the buffer, case-insensitively, for each word in order. On a match, the text before
    ''' the match is encoded and appended, the matched slice is wrapped according to the word's
    ''' mode, and the buffer is cleared. Example with words rain and ROAD and text "Rain on the
    ''' road": the buffer "Rain" matches at 0 and is wrapped. The buffer then grows to " on the
    ''' road", where ROAD is found at index 8, so " on the " is emitted plain and "road" is wrapped.
    ''' </summary>
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As HighlightWord) As String

        Dim strHost As String
        Dim strHostIP As String

        ' Outside a web request HttpContext.Current is Nothing, so reading Request throws. The
        ' catch falls back to pSites as the host, and strHostIP keeps its default of Nothing.
        Try
            strHost = HttpContext.Current.Request.Url.Host
            strHostIP = HttpContext.Current.Request.ServerVariables("LOCAL_ADDR")
        Catch e As Exception
            strHost = CStr(pSites)
        End Try

        ' Encrypt2 works on the exact bytes, so lowercasing makes the host-name comparison ignore
        ' case.
        strHost = strHost.ToLower()

        ' Three comparisons are tried in order, and the first match lets marking continue. First
        ' is the built-in pSites against sDefaultWord, which ignores the request and LicenseCode.
        ' Next are the host name and then the server address, each against strLicenseCode. If none
        ' matches, an empty string is returned. A Nothing address reaches Encrypt2 only when the
        ' first two fail, and there it throws ArgumentNullException.
        If Encrypt2(CStr(pSites), CStr(tK1)) = sDefaultWord Then
        ElseIf Encrypt2(strHost, CStr(tK1)) = strLicenseCode Then
        ElseIf Encrypt2(strHostIP, CStr(tK1)) = strLicenseCode Then
        Else
            Return ""
        End If

        ' The position result is cleared on every marking call.
        iPos = -1

        If HighLightWords Is Nothing Then Return (Text)

        ' Whitespace-only text is returned as it is, without encoding. A Nothing Text throws at
        ' Trim.
        If Text.Trim() = "" Then Return (Text)

        ' Both earlier returns guarantee non-empty Text and a non-Nothing array, so only an empty
        ' word array reaches the Else branch.
        If Text.Length > 0 And HighLightWords.Length > 0 Then

            Dim intCurrentMatchIndex As Integer

            Dim sMarkedText As New StringBuilder()

            Dim sMatch As String = ""
            Dim sTemp As String = ""

            Dim carr As Char() = Text.ToCharArray()

            Dim sWord As String = ""

            intCurrentMatchIndex = 0

            For iNum = 0 To carr.Length - 1
                ' The buffer holds everything since the end of the last match. A word is therefore
                ' found as soon as its last character is read, and the match that ends earliest
                ' wins. With words rain and rainbow, "rain" matches first, so "rainbow" never can.
                sWord += (carr(iNum))

                For iNum2 = 0 To HighLightWords.Length - 1

                    ' An empty word would be found at index 0 after every character, so it is
                    ' skipped.
                    If HighLightWords(iNum2).Word.Length > 0 Then

                        ' Only the comparison uses upper case. The slices are cut from the
                        ' original buffer, so the text keeps its own case in the output, for
                        ' example "Rain" stays "Rain".
                        intCurrentMatchIndex = sWord.ToUpper().IndexOf(HighLightWords(iNum2).Word.ToUpper())

                        If (intCurrentMatchIndex > -1) Then

                            ' Index 0 means the match starts the buffer, so no leading text is
                            ' emitted.
                            If (intCurrentMatchIndex > 0) Then

                                sTemp = sWord.Substring(0, intCurrentMatchIndex)

                                Try
                                    ' With no current HttpContext the call throws and is caught,
                                    ' and the text is appended unencoded.
                                    sTemp = HttpContext.Current.Server.HtmlEncode(sTemp)
                                Catch ex As Exception
                                    'Do Nothing
                                End Try

                                sMarkedText.Append(sTemp)

                                sTemp = ""

                            End If

                            ' The slice has the word's length and starts at the match index within
                            ' the buffer.
                            sMatch = sWord.Substring(intCurrentMatchIndex, HighLightWords(iNum2).Word.Length)

                            Try
                                sMatch = HttpContext.Current.Server.HtmlEncode(sMatch)
                            Catch ex As Exception
                                'Do Nothing
                            End Try

                            If HighLightWords(iNum2).HighlightMode = enuMode.Advanced Then

                                sMarkedText.Append(HighLightWords(iNum2).HTMLBefore + sMatch + HighLightWords(iNum2).HTMLAfter)

                            ElseIf HighLightWords(iNum2).HighlightMode = enuMode.CssClass Then

                                ' The class value is inserted inside single quotes as given.
                                sMarkedText.Append("<span class='" + HighLightWords(iNum2).CssClass + "'>" + sMatch + "</span>")

                            ElseIf HighLightWords(iNum2).HighlightMode = enuMode.Simple Then

                                ' Style entries are added only when non-empty, always in the order
                                ' background, color, font-family, font-size. With none set, the
                                ' output is style="".
                                sMarkedText.Append("<SPAN style=""")
                                If Not HighLightWords(iNum2).BackgroundColor = "" Then
                                    sMarkedText.Append("BACKGROUND-COLOR: " + HighLightWords(iNum2).BackgroundColor + ";")
                                End If
                                If Not HighLightWords(iNum2).FontColor = "" Then
                                    sMarkedText.Append("color:" + HighLightWords(iNum2).FontColor + ";")
                                End If
                                If Not HighLightWords(iNum2).FontName = "" Then
                                    sMarkedText.Append("font-family:" + HighLightWords(iNum2).FontName + ";")
                                End If
                                If Not HighLightWords(iNum2).FontSize = "" Then
                                    sMarkedText.Append("font-size:" + HighLightWords(iNum2).FontSize + ";")
                                End If
                                sMarkedText.Append(""">")

                                ' Opens u, i, b in that order and closes them in reverse so the
                                ' tags nest. All three set gives <u><i><b>rain</b></i></u>.
                                If HighLightWords(iNum2).Underline Then
                                    sMarkedText.Append("<u>")
                                End If

                                If HighLightWords(iNum2).Italic Then
                                    sMarkedText.Append("<i>")
                                End If

                                If HighLightWords(iNum2).Bold Then
                                    sMarkedText.Append("<b>")
                                End If

                                sMarkedText.Append(sMatch)

                                If HighLightWords(iNum2).Bold Then
                                    sMarkedText.Append("</b>")
                                End If

                                If HighLightWords(iNum2).Italic Then
                                    sMarkedText.Append("</i>")
                                End If

                                If HighLightWords(iNum2).Underline Then
                                    sMarkedText.Append("</u>")
                                End If

                                sMarkedText.Append("</span>")
                            End If

                            sMatch = ""
                            ' Clearing the buffer keeps the matched characters from being emitted
                            ' again or matched a second time.
                            sWord = ""

                            ' Stops checking the remaining words for this character. When two
                            ' words end on the same character, the one earlier in the array wins.
                            Exit For
                        End If
                    End If
                Next
            Next
            ' Whatever follows the last match is still in the buffer, and is encoded and appended
            ' here.
            Try
                sWord = HttpContext.Current.Server.HtmlEncode(sWord)
            Catch ex As Exception
                'Do Nothing
            End Try
            sMarkedText.Append(sWord)

            Return (sMarkedText.ToString())

        Else

            ' Reached only for an empty word array, which yields an empty string rather than the
            ' original text.
            Return ("")

        End If

    End Function 'metoda highlight

    ''' <summary>
    ''' Returns the smallest index at which any stored word occurs, comparing in upper case, or -1
    ''' if none occurs. For "Red DUST road" with road and Dust, ROAD is at 9 and DUST at 4, so the
    ''' result is 4.
    ''' </summary>
    Public Function getFirstWordPosition(ByVal Text As String) As Integer

        Text = Text.ToUpper()

        iPos = -1

        Dim MatchIndex As Integer = -1
        Dim sWord As String = ""

        If HighlightWords Is Nothing Then Return iPos

        For iNum = 0 To HighlightWords.Length - 1

            sWord = HighlightWords(iNum).Word.ToUpper()

            ' A word inside a longer word counts: RED is found at 0 in "REDDER SKY".
            MatchIndex = Text.IndexOf(sWord)

            If MatchIndex > -1 Then
                ' Takes the first hit, then any smaller index.
                If iPos > MatchIndex Or iPos = -1 Then
                    iPos = MatchIndex
                End If
            End If

        Next

        Return iPos

    End Function

    ''' <summary>
    ''' Encrypts the ASCII bytes of plainText with TripleDES and returns Base64. The cipher key is
    ''' the MD5 hash of strKey. A Nothing plainText throws ArgumentNullException inside GetBytes.
    ''' </summary>
    Private Function Encrypt2(ByVal plainText As String, ByVal strKey As String) As String

        Dim roTripleDES As New TripleDESCryptoServiceProvider
        Dim roHashMD5 As New MD5CryptoServiceProvider

        ' MD5 yields 16 bytes, which TripleDES accepts as a two-part key.
        Dim DESKey() As Byte = roHashMD5.ComputeHash(Encoding.ASCII.GetBytes(strKey))

        roHashMD5 = Nothing

        roTripleDES.Key = DESKey
        ' ECB uses no IV, so equal inputs always give equal output, and the three comparisons in
        ' getMarkedText depend on that.
        roTripleDES.Mode = CipherMode.ECB

        Dim DESIV() As Byte = Encoding.ASCII.GetBytes(plainText)

        Dim encrText As String = System.Convert.ToBase64String(roTripleDES.CreateEncryptor.TransformFinalBlock(DESIV, 0, DESIV.Length))

        roTripleDES = Nothing

        Return encrText

    End Function

End Class

End Namespace
