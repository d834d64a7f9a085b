Imports System.Text
Imports System.ComponentModel
Imports System.Web


''' <summary>
''' Highlights configured words inside plain text by returning HTML in which each match is wrapped
''' in markup and all other text is HTML-encoded. HighlightWord holds one word and how to mark it,
''' and its HighlightMode (this enum) selects raw HTML before and after the word, a CSS class span,
''' or an inline-styled span. Highlighter keeps a growable array of these words, filled through the
''' AddHighlightWord overloads or assigned directly. getMarkedText scans the text against that array
''' or a temporary one, but only after a license comparison passes.
''' </summary>
Public Enum enuMode
    Simple
    CssClass
    Advanced
End Enum
''' <summary>
''' Holds one word to highlight plus the settings for every mode; which settings are read depends
''' only on HighlightMode when getMarkedText renders a match.
''' </summary>
Public Class HighlightWord
    Private _word As String = ""
    Private _HTMLBefore As String = ""
    Private _HTMLAfter As String = ""
    ''' <summary>
    ''' Simple is the default, so a word built without setting a mode is rendered as an
    ''' inline-styled span.
    ''' </summary>
    Private _Mode As enuMode = enuMode.Simple
    Private _BackgroundColor As String = ""
    Private _FontName As String = ""
    Private _FontSize As String = ""
    Private _Fontcolor As String = ""
    Private _Underline As Boolean = False
    ''' <summary>
    ''' Italic and Bold both default to True, so Simple-mode words come out italic and bold unless
    ''' the caller clears them.
    ''' </summary>
    Private _Italic As Boolean = True
    Private _Bold As Boolean = True
    Private _CssClass As String = ""

    Public Property HighlightMode() As enuMode
        Get
            Return _Mode
        End Get
        Set(ByVal Value As enuMode)
            _Mode = Value
        End Set
    End Property
    Public Property BackgroundColor() As String

        Get
            Return _BackgroundColor
        End Get
        Set(ByVal Value As String)
            _BackgroundColor = Value
        End Set

    End Property
    Public Property FontName() As String
        Get
            Return _FontName
        End Get
        Set(ByVal Value As String)
            _FontName = Value
        End Set
    End Property
    Public Property FontSize() As String
        Get
            Return _FontSize
        End Get
        Set(ByVal Value As String)
            _FontSize = Value
        End Set
    End Property

    Public Property FontColor() As String
        Get
            Return _Fontcolor
        End Get
        Set(ByVal Value As String)
            _Fontcolor = Value
        End Set
    End Property

    Public Property Underline() As Boolean
        Get
            Return _Underline
        End Get
        Set(ByVal Value As Boolean)
            _Underline = Value
        End Set
    End Property

    Public Property Italic() As Boolean
        Get
            Return _Italic
        End Get
        Set(ByVal Value As Boolean)
            _Italic = Value
        End Set
    End Property

    Public Property Bold() As Boolean

        Get
            Return _Bold
        End Get
        Set(ByVal Value As Boolean)
            _Bold = Value
        End Set
    End Property

    Public Property CssClass() As String
        Get
            Return _CssClass
        End Get
        Set(ByVal Value As String)
            _CssClass = Value
        End Set
    End Property

    Public Property HTMLBefore() As String
        Get
            Return _HTMLBefore
        End Get
        Set(ByVal Value As String)
            _HTMLBefore = Value
        End Set
    End Property
    Public Property HTMLAfter() As String
        Get
            Return _HTMLAfter
        End Get
        Set(ByVal Value As String)
            _HTMLAfter = Value
        End Set
    End Property

    Public Property Word() As String
        Get
            Return _Word
        End Get
        Set(ByVal Value As String)
            _Word = Value
        End Set
    End Property
End Class

''' <summary>
''' Component that owns the highlight list, renders marked text and finds the earliest match
''' position, with COM registration through the ComClass attribute.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:Highlighter runat=server></{0}:Highlighter>")> _
<ComClass("96880899-F25D-4d2e-8CBA-C81B3F64677E", "D2736F37-5BF1-4f74-B893-C58FE2447B0A", "799AC1E5-6082-4e46-877C-F6DE9834FFD1")> _
Public Class Highlighter
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' These three constants repeat the identifiers given to the ComClass attribute above.
    ''' </summary>
    Public Const ClassID As String = "96880899-F25D-4d2e-8CBA-C81B3F64677E"
    Public Const Interfaceid As String = "D2736F37-5BF1-4f74-B893-C58FE2447B0A"
    Public Const eventsid As String = "799AC1E5-6082-4e46-877C-F6DE9834FFD1"

#Region " Component Designer generated code "
    ''' <summary>
    ''' Adding the component to the container lets the container dispose it together with its other
    ''' components.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub



    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    ''' <summary>
    ''' Disposes the designer container only on an explicit dispose, then lets the base Component
    ''' finish.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region


    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub


    Private _LicenseCode As String = ""
    Private _TranslateToHTML As Boolean = True
    ''' <summary>
    ''' Stays Nothing until the first add; each add grows it by exactly one slot, and duplicate
    ''' words are kept.
    ''' </summary>
    Private _HighlightWords() As HighlightWord
    ''' <summary>
    ''' These counters are instance fields reused as loop variables by several methods, so two calls
    ''' running at once on one instance would share them.
    ''' </summary>
    Dim x As Integer = 0
    Dim y As Integer = 0
    Dim _Server As Object = "localhost"
    Dim _SecretKey As Object = "YOUR_SECRET_KEY"
    Dim _EncryptedLicense As String = "YOUR_ENCRYPTED_LICENSE"
    ''' <summary>
    ''' Reset to -1 by getMarkedText and getFirstWordPosition; it holds the earliest match index
    ''' found by getFirstWordPosition.
    ''' </summary>
    Dim vFirstWordPosition As Integer = -1

    Public Property LicenseCode() As String
        Get
            Return _LicenseCode
        End Get
        Set(ByVal Value As String)
            _LicenseCode = ""
        End Set
    End Property

<Description("If true, highlighted words will be encoded to HTML")> _
Public Property TranslateToHTML() As Boolean
        Get
            Return _TranslateToHTML
        End Get
        Set(ByVal Value As Boolean)
            _TranslateToHTML = Value
        End Set
    End Property

    <Description("Collection of words which will be highlighted when getMarkedText function is called")> _
    Public Property HighlightWords() As HighlightWord()
        Get
            Return _HighlightWords
        End Get
        Set(ByVal Value As HighlightWord())
            _HighlightWords = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds an Advanced-mode word whose match is placed between the given raw HTML strings.
    ''' </summary>
    Public Function AddHighlightWord(ByVal Word As String, ByVal HTMLBefore As String, ByVal HTMLAfter As String) As Boolean

        If _HighlightWords Is Nothing Then
            ReDim _HighlightWords(0)
        Else
            ' Growing by one keeps existing entries: a length of 2 becomes upper bound 2, length
            ' 3, and the new entry goes into index 2.
            ReDim Preserve _HighlightWords(_HighlightWords.Length)
        End If
        Dim hw As New HighlightWord
        hw.Word = Word
        hw.HTMLBefore = HTMLBefore
        hw.HTMLAfter = HTMLAfter
        hw.HighlightMode = enuMode.Advanced
        _HighlightWords(_HighlightWords.Length - 1) = hw

        Return True

    End Function
    Public Function AddHighlightWord(ByVal Word As HighlightWord)
        If _HighlightWords Is Nothing Then
            ReDim _HighlightWords(0)
        Else
            ReDim Preserve _HighlightWords(_HighlightWords.Length)
        End If
        _HighlightWords(HighlightWords.Length - 1) = Word

    End Function
    ''' <summary>
    ''' Adds a CssClass-mode word, which renders as a span carrying the given class.
    ''' </summary>
    Public Function AddHighlightWord(ByVal Word As String, ByVal CssClass As String)
        If _HighlightWords Is Nothing Then
            ReDim _HighlightWords(0)
        Else
            ReDim Preserve _HighlightWords(_HighlightWords.Length)
        End If

        Dim hw As New HighlightWord
        hw.Word = Word
        hw.CssClass = CssClass
        hw.HighlightMode = enuMode.CssClass
        _HighlightWords(_HighlightWords.Length - 1) = hw

    End Function
    ''' <summary>
    ''' Accepts the flags as text; Convert.ToBoolean takes "True" or "False" in any case, and other
    ''' text makes it throw a FormatException.
    ''' </summary>
    Public Sub ASPAddHighlightWord(ByVal Word As String, ByVal Bold As String, ByVal Italic As String, ByVal Underline As String, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As String, ByVal BackgroundColor As String)
        Me.AddHighlightWord(Word, Convert.ToBoolean(Bold), Convert.ToBoolean(Italic), Convert.ToBoolean(Underline), FontName, FontSize, FontColor, BackgroundColor)
    End Sub
    ''' <summary>
    ''' Adds a word without setting a mode, so it stays Simple and uses the style values given here.
    ''' </summary>
    Public Function AddHighlightWord(ByVal Word As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As String, ByVal BackgroundColor As String)
        If _HighlightWords Is Nothing Then
            ReDim _HighlightWords(0)
        Else
            ReDim Preserve _HighlightWords(_HighlightWords.Length)
        End If
        Dim hw As New HighlightWord
        hw.Word = Word
        hw.Bold = Bold
        hw.Italic = Italic
        hw.Underline = Underline
        hw.FontColor = FontColor
        hw.FontName = FontName
        hw.FontSize = FontSize
        hw.BackgroundColor = BackgroundColor
        _HighlightWords(_HighlightWords.Length - 1) = hw
    End Function

    ''' <summary>
    ''' Rebuilds the list from every entry whose Word differs exactly (case-sensitive) from the
    ''' argument, so all duplicates are removed together.
    ''' </summary>
    Public Function RemoveHighlightWord(ByVal Word As String) As Boolean

        Dim SelectedList As HighlightWord()
        If _HighlightWords Is Nothing Then Return True

        For x = 0 To _HighlightWords.Length - 1
            If _HighlightWords(x).Word <> Word Then
                If SelectedList Is Nothing Then
                    ReDim SelectedList(0)
                Else
                    ReDim Preserve SelectedList(SelectedList.Length)
                End If
                SelectedList(SelectedList.Length - 1) = _HighlightWords(x)
            End If
        Next

        ' If every entry matched, SelectedList was never allocated and the list becomes Nothing,
        ' which is the same state as after RemoveAllHighlightWords.
        _HighlightWords = SelectedList
        Return True

    End Function
    Public Function RemoveAllHighlightWords() As Boolean

        _HighlightWords = Nothing
        Return True

    End Function
    ''' <summary>
    ''' Single-argument wrapper that uses the stored list.
    ''' </summary>
    Public Function ASPGetMarkedText(ByVal Text As String) As String
        Return getMarkedText(Text)
    End Function
    ''' <summary>
    ''' Renders with the component's own list; a Nothing list returns the text unchanged once the
    ''' license check passes.
    ''' </summary>
    Public Function getMarkedText(ByVal Text As String) As String

        Return getMarkedText(Text, _HighlightWords)

    End Function
    ''' <summary>
    ''' Builds a temporary Advanced-mode list sharing one HTML pair, leaving the stored list
    ''' untouched; an empty word array gives a zero-length list.
    ''' </summary>
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As String, ByVal HTMLBefore As String, ByVal HTMLAfter As String) As String
        Dim tmpList(HighLightWords.Length - 1) As HighlightWord
        For x = 0 To HighLightWords.Length - 1
            tmpList(x) = New HighlightWord
            tmpList(x).HTMLAfter = HTMLAfter
            tmpList(x).HTMLBefore = HTMLBefore
            tmpList(x).HighlightMode = enuMode.Advanced
            tmpList(x).Word = HighLightWords(x)
        Next
        Return getMarkedText(Text, tmpList)
    End Function
    ''' <summary>
    ''' Same as above but every word shares one CSS class.
    ''' </summary>
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As String, ByVal CssClass As String) As String
        Dim tmpList(HighLightWords.Length - 1) As HighlightWord
        For x = 0 To HighLightWords.Length - 1
            tmpList(x) = New HighlightWord
            tmpList(x).Word = HighLightWords(x)
            tmpList(x).CssClass = CssClass
            tmpList(x).HighlightMode = enuMode.CssClass
        Next

        Return getMarkedText(Text, tmpList)
    End Function
    ''' <summary>
    ''' The temporary entries keep the default Simple mode, so the style arguments given here are
    ''' what get rendered.
    ''' </summary>
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As String, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As String, ByVal BackgroundColor As String) As String
        Dim tmpList(HighLightWords.Length - 1) As HighlightWord
        For x = 0 To HighLightWords.Length - 1
            tmpList(x) = New HighlightWord
            tmpList(x).Word = HighLightWords(x)
            tmpList(x).Bold = Bold
            tmpList(x).Italic = Italic
            tmpList(x).Underline = Underline
            tmpList(x).FontName = FontName
            tmpList(x).FontSize = FontSize
            tmpList(x).FontColor = FontColor
            tmpList(x).BackgroundColor = BackgroundColor
        Next
        Return getMarkedText(Text, tmpList)

    End Function

    ''' <summary>
    ''' Core renderer; every other getMarkedText overload ends here.
    ''' </summary>
    Public Function getMarkedText(ByVal Text As String, ByVal HighLightWords() As HighlightWord) As String

        Dim Host, LocalAddress As String
        'Check authenticity
        Try
            ' Outside a web request this access throws, and the catch falls back to _Server as the
            ' host, leaving LocalAddress unset.
            Host = System.Web.HttpContext.Current.Request.Url.Host
            LocalAddress = System.Web.HttpContext.Current.Request.ServerVariables("LOCAL_ADDR")
        Catch ex As Exception
            Host = _Server
        End Try
        Host = Host.ToLower
        ' Output is produced only if one comparison holds: the encrypted _Server equals
        ' _EncryptedLicense, or the encrypted lowercase host or local address equals LicenseCode.
        ' Because Encrypt gives the same output for the same input and key, equal strings mean a
        ' match.
        If Encrypt(_Server, _SecretKey) <> _EncryptedLicense AndAlso Encrypt(Host, _SecretKey) <> _LicenseCode AndAlso Encrypt(LocalAddress, _SecretKey) <> _LicenseCode Then
            Return ""
        End If
        vFirstWordPosition = -1
        ' A Nothing list skips highlighting and returns the text as given, without encoding.
        If HighLightWords Is Nothing Then
            Return Text
        End If
        ' Blank or whitespace-only text is also returned without encoding.
        If Text.Trim = "" Then Return Text
        ' Text is non-blank here, so this fails only for an empty word list, which yields an empty
        ' string.
        If Text.Length > 0 And HighLightWords.Length > 0 Then
            Dim tmpEncodedout As String = ""
            Dim CurrWord As String = ""
            Dim CrtPos As Integer = 0
            Dim ReturnHTMl As New StringBuilder
            Dim TextChars() As Char = Text.ToCharArray
            ' Characters are added to CurrWord one at a time and every word is tested after each
            ' addition, so a match is found on the character that completes it. Matching is by
            ' substring, not whole word, and a word with an empty Word never matches.
            For x = 0 To TextChars.Length - 1
                CurrWord &= TextChars(x)
                For y = 0 To HighLightWords.Length - 1
                    If HighLightWords(y).Word.Length > 0 Then
                        ' Both sides are upper-cased, so matching ignores case while the output
                        ' keeps the original casing of the text.
                        CrtPos = CurrWord.ToUpper.IndexOf(HighLightWords(y).Word.ToUpper)
                        If CrtPos > -1 Then


                            ' Text before the match is flushed encoded. For "a cat" with word
                            ' "cat", the match completes at the fifth character with CrtPos 2, so
                            ' "a " is emitted first and then the wrapped "cat".
                            If CrtPos > 0 Then
                                tmpEncodedout = HttpUtility.HtmlEncode(CurrWord.Substring(0, CrtPos))
                                ReturnHTMl.Append(tmpEncodedout)
                                tmpEncodedout = ""
                            End If
                            ' When several words complete on the same character, the first in list
                            ' order wins: with "at" listed before "cat", "a cat" renders as "a c"
                            ' followed by the wrapped "at".
                            tmpEncodedout = HttpUtility.HtmlEncode(CurrWord.Substring(CrtPos, HighLightWords(y).Word.Length))
                            ' Only the matched text is encoded; HTMLBefore, HTMLAfter and CssClass
                            ' are inserted exactly as stored.
                            If HighLightWords(y).HighlightMode = enuMode.Advanced Then
                                ReturnHTMl.Append(HighLightWords(y).HTMLBefore & tmpEncodedout & HighLightWords(y).HTMLAfter)
                            ElseIf HighLightWords(y).HighlightMode = enuMode.CssClass Then
                                ReturnHTMl.Append("<span class='" & HighLightWords(y).CssClass & "'>" & tmpEncodedout & "</span>")
                            ElseIf HighLightWords(y).HighlightMode = enuMode.Simple Then
                                ' Only the non-empty style values are written into the style
                                ' attribute, each ending with a semicolon.
                                ReturnHTMl.Append("<SPAN style=""")
                                If HighLightWords(y).BackgroundColor <> "" Then ReturnHTMl.Append("BACKGROUND-COLOR: " & HighLightWords(y).BackgroundColor & ";")
                                If HighLightWords(y).FontColor <> "" Then ReturnHTMl.Append("color:" & HighLightWords(y).FontColor & ";")
                                If HighLightWords(y).FontName <> "" Then ReturnHTMl.Append("font-family:" & HighLightWords(y).FontName & ";")
                                If HighLightWords(y).FontSize <> "" Then ReturnHTMl.Append("font-size:" & HighLightWords(y).FontSize & ";")
                                ReturnHTMl.Append(""">")
                                ' The tags open as u, i, b and close as b, i, u, so they always
                                ' nest properly around the encoded match.
                                If HighLightWords(y).Underline Then ReturnHTMl.Append("<u>")
                                If HighLightWords(y).Italic Then ReturnHTMl.Append("<i>")
                                If HighLightWords(y).Bold Then ReturnHTMl.Append("<b>")
                                ReturnHTMl.Append(tmpEncodedout)
                                If HighLightWords(y).Bold Then ReturnHTMl.Append("</b>")
                                If HighLightWords(y).Italic Then ReturnHTMl.Append("</i>")
                                If HighLightWords(y).Underline Then ReturnHTMl.Append("</u>")
                                ReturnHTMl.Append("</span>")
                            End If
                            tmpEncodedout = ""
                            ' Clearing CurrWord starts matching afresh after the match, so
                            ' characters already emitted cannot be part of a later match.
                            CurrWord = ""
                            Exit For
                        End If
                    End If
                Next

            Next

            ' Whatever is left after the last match is encoded and appended, so trailing text is
            ' never lost.
            Try
                CurrWord = HttpUtility.HtmlEncode(CurrWord)
            Catch ex As Exception
            End Try
            ReturnHTMl.Append(CurrWord)
            Return ReturnHTMl.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the smallest index at which any stored word occurs, ignoring case, or -1 when none
    ''' occurs or the list is Nothing. It reads the stored list and performs no license check.
    ''' </summary>
    Public Function getFirstWordPosition(ByVal Text As String) As Integer
        Text = Text.ToUpper

        vFirstWordPosition = -1

        Dim tmpocr As Integer = -1

        Dim tmp As String = ""

        If HighlightWords Is Nothing Then Return vFirstWordPosition

        For x = 0 To HighlightWords.Length - 1
            tmp = HighlightWords(x).Word.ToUpper
            ' For .NET strings, IndexOf with an empty word returns 0, so an entry with an empty
            ' Word makes the result 0.
            tmpocr = Text.IndexOf(tmp)
            If tmpocr > -1 Then
                ' For "the cat sat" with words "sat" and "cat", the first gives 8 and the second
                ' 4, which is lower and replaces it; the result is 4.
                If (vFirstWordPosition > tmpocr) Or (vFirstWordPosition = -1) Then

                    vFirstWordPosition = tmpocr
                End If

            End If
        Next
        Return vFirstWordPosition

    End Function

    ''' <summary>
    ''' Deterministically encrypts a string so that getMarkedText can compare the result against
    ''' stored license strings.
    ''' </summary>
    Private Function Encrypt(ByVal toEncrypt As String, ByVal key As String) As String

        Dim bin() As Byte
        Dim enc As System.Security.Cryptography.ICryptoTransform
        Dim outString As String
        Dim des3 As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim vKey As Byte()
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        ' MD5 of the ASCII key gives 16 bytes, which TripleDES accepts as a two-part key.
        vKey = md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(key))
        md5 = Nothing
        des3.Key = vKey
        ' ECB mode with the provider's default padding makes the same input and key always produce
        ' the same bytes, which the equality checks rely on.
        des3.Mode = System.Security.Cryptography.CipherMode.ECB
        bin = System.Text.Encoding.ASCII.GetBytes(toEncrypt)
        enc = des3.CreateEncryptor()
        ' Base64 turns the cipher bytes into text so they can be compared against the stored
        ' license strings.
        outString = Convert.ToBase64String(enc.TransformFinalBlock(bin, 0, bin.Length))
        des3 = Nothing
        Return outString
    End Function

End Class
