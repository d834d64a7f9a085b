Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.RegularExpressions

' The sample web app, through the host that tests/run starts on 127.0.0.1:8085, as a browser uses it.
Public Class SampleTests

    Private Const Page As String = "http://127.0.0.1:8085/WebForm1.aspx"

    ''' <summary>
    ''' Pulls a hidden field's value out of the page by matching name, id and value attributes in
    ''' exactly that order, then HTML-decodes it; with no match it returns an empty string.
    ''' </summary>
    Private Shared Function Hidden(ByVal Html As String, ByVal Name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "name=""" & Name & """ id=""" & Name & """ value=""([^""]*)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub SearchFormRendersAndAPostedSearchMeetsTheLicenceCheck()
        Dim Browser As New WebClient()
        Dim Form As String = Browser.DownloadString(Page)
        Assert.Contains("<input type=""text"" name=""search"" id=""search"" />", Form)
        ' Each of the four search types must appear as an option whose value equals its visible
        ' text.
        For Each Type As String In New String() {"All Words", "Any Word", "Exact Phrase", "Boolean Expression"}
            Assert.Contains("<option value=""" & Type & """>" & Type & "</option>", Form)
        Next
        Assert.Contains("document.getElementById('search').focus();", Form)

        Dim Fields As New NameValueCollection()
        ' The view state and event validation from the same GET response are posted back so
        ' ASP.NET accepts the postback.
        Fields("__VIEWSTATE") = Hidden(Form, "__VIEWSTATE")
        Fields("__EVENTVALIDATION") = Hidden(Form, "__EVENTVALIDATION")
        Fields("search") = "morning tide"
        Fields("cboTypeOfSearch") = "All Words"
        Fields("cboAlbums") = "1"
        Fields("cboPageSize") = "5"
        Fields("chkHighlight") = "on"
        Fields("btnAdvSearch1") = "Search"
        ' WebClient raises a WebException for the server's error status, so the POST is expected
        ' to fail.
        Dim Failure As WebException = Assert.Throws(Of WebException)(Function() Browser.UploadValues(Page, Fields))
        Assert.Equal(HttpStatusCode.InternalServerError, CType(Failure.Response, HttpWebResponse).StatusCode)
        Dim Answer As String = WebUtility.HtmlDecode(New IO.StreamReader(Failure.Response.GetResponseStream()).ReadToEnd())
        ' The decoded error page must echo the query built from cboAlbums, including the double
        ' space after WHERE.
        Assert.Contains("SELECT * From SearchResults WHERE  ID_Album = 1 AND (Search Control Error Message 105: There is no valid license.)", Answer)
    End Sub

End Class
