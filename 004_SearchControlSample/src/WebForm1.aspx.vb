Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' Searches a Jet database of song records and shows the matches in a paged data grid. A search
''' control turns the user's input into a SQL WHERE fragment and a list of terms, and SetData builds
''' the query, fills a table and binds it to the grid. Both the advanced search button and grid
''' paging call SetData, so the query is rebuilt and rerun on every request that shows results. The
''' search terms are also given to a highlighter, and HighlightSearchTerms uses it to mark text when
''' the highlight checkbox is ticked.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Required by the Web Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Variables"
    ''' <summary>
    ''' Relative path to the database file; SetData turns it into a physical path with
    ''' Server.MapPath.
    ''' </summary>
    Private dbPath As String = "Database\dbLyrics.mdb"
    Private dbConn As New OleDbConnection
    Private dbDataAdapt As OleDbDataAdapter
    Private dtSearchResults As New DataTable
    Private SQLQuery As String = ""
    Private WhereClause As String = ""
    Private WhatAlbums As Integer = -1
    Private i As Integer

    ''' <summary>
    ''' A new page instance is made for each request, so words added to this highlighter in SetData
    ''' apply only to the current request.
    ''' </summary>
    Private Highlighter1 As New DradeVex.Highlighter
#End Region

#Region "Page Load"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            ' Runs only on the first load, so a postback does not move focus back to the search
            ' box.
            Page.RegisterStartupScript("SetFocus", "<script>document.getElementById('" & search.ClientID & "').focus();</script>")
        End If

        ' Key code 13 is Enter. Pressing it inside the panel clicks the advanced search button and
        ' returns false, which cancels the browser's default form submit.
        pnlAdv1.Attributes.Add("onkeydown", "if(event.which || event.keyCode)" & _
                                "{if ((event.which == 13) || (event.keyCode == 13)) {document.getElementById('" & btnAdvSearch1.ClientID & "').click();return false;}} " & _
                                "else {return true}; ")
    End Sub
#End Region

#Region "Advanced Search Events"
    Private Sub btnAdvSearch1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdvSearch1.Click
        ' A new search may have fewer pages than the page currently shown, so it starts at the
        ' first page.
        dgSearchResults.CurrentPageIndex = 0
        SetData()
    End Sub
#End Region

#Region "Populate DataGrid"
    Sub SetData()
        dbConn = New OleDbConnection
        dbConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Server.MapPath(dbPath)
        dbConn.Open()
        Try

            search.SearchColumns = "Song_Name, Writer, Album_Name, Lyrics"

            ' The search mode is chosen by the list's display text. If no text matches, the
            ' control keeps whatever TypeOfSearch it already had.
            If cboTypeOfSearch.SelectedItem.Text = "All Words" Then
                search.TypeOfSearch = DradeVex.WebSearchControl.enuTypeOfSearch.AllWords
            ElseIf cboTypeOfSearch.SelectedItem.Text = "Any Word" Then
                search.TypeOfSearch = DradeVex.WebSearchControl.enuTypeOfSearch.AnyWord
            ElseIf cboTypeOfSearch.SelectedItem.Text = "Exact Phrase" Then
                search.TypeOfSearch = DradeVex.WebSearchControl.enuTypeOfSearch.ExactPhrase
            ElseIf cboTypeOfSearch.SelectedItem.Text = "Boolean Expression" Then
                search.TypeOfSearch = DradeVex.WebSearchControl.enuTypeOfSearch.Expression
            End If

            ' Convert.ToInt32 throws if the selected value is not an integer. The Finally block
            ' still closes the connection.
            WhatAlbums = Convert.ToInt32(cboAlbums.SelectedValue.ToString)

            dgSearchResults.PageSize = Convert.ToInt32(cboPageSize.SelectedValue.ToString)

            WhereClause = search.getWhereClause()

            Dim arrSearchTerms() As String

            arrSearchTerms = search.getSearchTerms()

            For i = 0 To arrSearchTerms.Length - 1
                Highlighter1.AddHighlightWord(arrSearchTerms(i), True, True, False, "", "", "", "yellow")
            Next

            '// Only try to set the data if there is a WhereClause, i.e. there are no errors
            If WhereClause <> "" Then
                SQLQuery = " SELECT * From SearchResults WHERE "

                ' When an album is chosen, the search clause is wrapped in parentheses so that its
                ' ORs stay inside the AND. For example, album 3 and the clause "A OR B" give
                ' "ID_Album = 3 AND (A OR B)".
                If cboAlbums.SelectedValue <> "-1" Then
                    SQLQuery &= " ID_Album = " & WhatAlbums.ToString & " AND ("
                End If

                SQLQuery &= WhereClause

                If cboAlbums.SelectedValue <> "-1" Then
                    SQLQuery &= ")"
                End If

                dtSearchResults = New DataTable
                dbDataAdapt = New OleDbDataAdapter
                dbDataAdapt.SelectCommand = New OleDbCommand(SQLQuery, dbConn)
                ' All matching rows are loaded, and the grid pages them in memory, so the count in
                ' the label is the total number of matches, not the size of one page.
                dbDataAdapt.Fill(dtSearchResults)
                lblResultsNumber.Text = "<span style=""color:red;""><b>" & dtSearchResults.Rows.Count.ToString & "</b></span> records found."
                dgSearchResults.DataSource = dtSearchResults
                dgSearchResults.DataBind()

                dbConn.Close()
                dbConn.Dispose()
                dbDataAdapt.Dispose()
                dtSearchResults.Dispose()
            Else
                dbConn.Close()
                dbConn.Dispose()
            End If
        Finally
            ' Closes the connection on the exception path too, for example when Fill fails.
            dbConn.Close()
        End Try
    End Sub
#End Region

#Region "Highlight Search Terms"
    Function HighlightSearchTerms(ByVal Text As String) As String
        ' Text is passed through unchanged unless the highlight checkbox is ticked.
        If chkHighlight.Checked = True Then
            Return Highlighter1.getMarkedText(Text)
        Else
            Return Text
        End If
    End Function
#End Region

#Region "DataGrid Events"
    Private Sub dgSearchResults_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgSearchResults.PageIndexChanged
        ' The grid keeps no data between requests, so after setting the page index the query is
        ' rerun and the grid is rebound.
        dgSearchResults.CurrentPageIndex = e.NewPageIndex
        SetData()
    End Sub
#End Region
    
End Class
