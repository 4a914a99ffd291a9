Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Finds the feeds a web page announces (its &lt;link rel="alternate"&gt; elements of an RSS or
''' Atom type), for the RSS feed dialog's Browse button. A page that is itself a feed is listed as
''' it is. URL holds the address in and the chosen feed out.
''' </summary>
Public Class RSSFeedBrowser

    Public Property URL() As String
        Get
            ' A feed chosen in the list wins over the typed text, so after Find the dialog hands
            ' back the feed rather than the page address.
            If ListBoxFeeds.SelectedItem IsNot Nothing Then Return ListBoxFeeds.SelectedItem.ToString
            Return TextBoxURL.Text
        End Get
        Set(value As String)
            ' The list is cleared as well, so feeds found for an earlier address cannot override
            ' the new one until Find runs again.
            TextBoxURL.Text = value
            ListBoxFeeds.Items.Clear()
        End Set
    End Property

    ''' <summary>
    ''' The feed addresses in Page, made absolute against BaseURL, in page order.
    ''' </summary>
    Public Shared Function FeedLinks(ByVal BaseURL As String, ByVal Page As String) As List(Of String)
        Dim Feeds As New List(Of String)
        Dim Trimmed As String = Page.TrimStart
        ' The whole page is searched for the root tag, so an XML page with any of these tags
        ' anywhere is returned as a single feed under its own address.
        If Trimmed.StartsWith("<?xml") AndAlso (Page.Contains("<rss") OrElse Page.Contains("<feed") OrElse Page.Contains("<rdf:RDF")) Then
            Feeds.Add(BaseURL)
            Return Feeds
        End If
        ' Each link tag is taken whole and its attributes are tested on its text, so their order
        ' in the tag does not matter and their quotes are optional.
        For Each Link As Match In Regex.Matches(Page, "<link\b[^>]*>", RegexOptions.IgnoreCase)
            Dim Element As String = Link.Value
            If Not Regex.IsMatch(Element, "rel\s*=\s*[""']?alternate", RegexOptions.IgnoreCase) Then Continue For
            If Not Regex.IsMatch(Element, "type\s*=\s*[""']?application/(rss|atom)\+xml", RegexOptions.IgnoreCase) Then Continue For
            ' Only one of groups 2, 3 or 4 succeeds, so joining all three gives the bare value:
            ' for href='/feed.xml' group 3 holds /feed.xml and the others are empty.
            Dim Href As Match = Regex.Match(Element, "href\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
            If Not Href.Success Then Continue For
            Dim Address As String = WebUtility.HtmlDecode(Href.Groups(2).Value & Href.Groups(3).Value & Href.Groups(4).Value)
            Dim Absolute As Uri = Nothing
            If Uri.TryCreate(New Uri(BaseURL), Address, Absolute) Then Address = Absolute.ToString
            ' A repeated address keeps only its first place in page order.
            If Not Feeds.Contains(Address) Then Feeds.Add(Address)
        Next
        Return Feeds
    End Function

    Private Sub ButtonFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFind.Click
        ListBoxFeeds.Items.Clear()
        Dim Address As String = TextBoxURL.Text.Trim
        If Address = "" Then Exit Sub
        If Not Address.Contains("://") Then Address = "http://" & Address
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim Page As String
            Using Client As New WebClient
                ' The page is decoded as UTF-8 whatever character set it declares.
                Client.Encoding = System.Text.Encoding.UTF8
                Page = Client.DownloadString(Address)
            End Using
            For Each Feed As String In FeedLinks(Address, Page)
                ListBoxFeeds.Items.Add(Feed)
            Next
            Cursor.Current = Cursors.Default
            If ListBoxFeeds.Items.Count = 0 Then
                If _ProductCapabilities_ShowMessageBox Then MsgBox("No feeds found on " & Address & ".", MsgBoxStyle.Information, _ProgramName)
            Else
                ' The first feed is preselected, so OK returns it without a further click.
                ListBoxFeeds.SelectedIndex = 0
            End If
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            If _ProductCapabilities_ShowMessageBox Then MsgBox("The page could not be read. " & ex.Message, MsgBoxStyle.Exclamation, _ProgramName)
        End Try
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' URL already prefers the selected feed, so this only fails when nothing is selected and
        ' the text box is blank.
        If URL.Trim = "" Then
            If _ProductCapabilities_ShowMessageBox Then MsgBox("Enter the address of a web page or a feed.", MsgBoxStyle.Exclamation, _ProgramName)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub RSSFeedBrowser_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.ProductIcon
    End Sub

End Class
