Imports System.IO
Imports System.Text.RegularExpressions
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace Modules

''' <summary>
''' Helpers shared by the data providers, the runtime shapes and the dialogs: the log, the text
''' kept in tags, the steps every provider applies to its table, presentation variables,
''' hyperlink values, slide and shape questions, and the files the add-in keeps for itself.
''' </summary>
Module modFunctions

#Region "Log"

    ''' <summary>
    ''' Writes one line to the add-in's log while the WriteToLogfile setting is on. Logging never
    ''' throws: without a log (before start-up) or on any error the message is dropped.
    ''' </summary>
    Public Sub LogMessageToFile(ByVal Message As String)
        Try
            If PPLIB Is Nothing Then Exit Sub
            If Not My.Settings.WriteToLogfile Then Exit Sub
            PPLIB.Logging.Log(Message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Errors kept for iPoint go to the same log, marked as such, with the place they came from.
    ''' </summary>
    Public Sub AddiPointError(ByVal Source As String, ByVal Message As String)
        LogMessageToFile("iPoint error" & If(Source <> "", " (" & Source & ")", "") & ": " & Message)
    End Sub

#End Region

#Region "Text kept in tags"

    ''' <summary>
    ''' Scrambles a password for a tag. Every printable character from "!" to "~" is turned half way
    ''' round that range (ROT47); others stay. The same call turns the tag text back, so the
    ''' providers use it both when writing and when reading. No line feed is ever produced.
    ''' </summary>
    Public Function EncryptString(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Dim c() As Char = Value.ToCharArray
        For i As Integer = 0 To c.Length - 1
            Dim a As Integer = AscW(c(i))
            If a >= 33 And a <= 126 Then c(i) = ChrW(33 + ((a - 33 + 47) Mod 94))
        Next
        Return New String(c)
    End Function

    Private Const ccOneLineCR As String = "<#CR#>"
    Private Const ccOneLineLF As String = "<#LF#>"

    ''' <summary>
    ''' Puts SQL or a filter on one line, because a line feed separates the fields of a tag.
    ''' DecodeSQLOneLine gives the text back; text without the markers decodes to itself.
    ''' </summary>
    Public Function EncodeSQLOneLine(ByVal SQL As String) As String
        If SQL Is Nothing Then Return ""
        Return SQL.Replace(vbCr, ccOneLineCR).Replace(vbLf, ccOneLineLF)
    End Function

    Public Function DecodeSQLOneLine(ByVal SQL As String) As String
        If SQL Is Nothing Then Return ""
        Return SQL.Replace(ccOneLineLF, vbLf).Replace(ccOneLineCR, vbCr)
    End Function

#End Region

#Region "Presentation variables"

    ''' <summary>
    ''' Puts the value of each presentation variable where its name stands between backticks, so
    ''' "WHERE Region = '`Region`'" with Region = North gives "WHERE Region = 'North'". Names match
    ''' without regard to case; a name that is no variable stays as written.
    ''' </summary>
    Public Function SQLUseVariables(ByVal PresentationFilename As String, ByVal SQL As String, ByVal Variables As System.Collections.Specialized.NameValueCollection, Optional ByVal ConnectionType As DataServer.enumConnectionTypes = DataServer.enumConnectionTypes.None) As String
        Return UseVariables(SQL, Variables, False)
    End Function

    ''' <summary>
    ''' As SQLUseVariables, with each value escaped for use inside a URL.
    ''' </summary>
    Public Function URLUseVariables(ByVal PresentationFilename As String, ByVal URL As String, ByVal Variables As System.Collections.Specialized.NameValueCollection, Optional ByVal ConnectionType As DataServer.enumConnectionTypes = DataServer.enumConnectionTypes.None) As String
        Return UseVariables(URL, Variables, True)
    End Function

    Private Function UseVariables(ByVal Text As String, ByVal Variables As System.Collections.Specialized.NameValueCollection, ByVal ForURL As Boolean) As String
        If Text Is Nothing Then Return ""
        If Variables Is Nothing OrElse Variables.Count = 0 OrElse Not Text.Contains("`") Then Return Text
        Return Regex.Replace(Text, "`([^`]+)`",
            Function(m As Match) As String
                Dim Value As String = Variables(m.Groups(1).Value)
                If Value Is Nothing Then Return m.Value
                If ForURL Then Return Uri.EscapeDataString(Value)
                Return Value
            End Function)
    End Function

#End Region

#Region "Table steps of the providers"

    ''' <summary>
    ''' Decodes HTML character references (such as &amp;amp; or &amp;#39;) in the text cells, as
    ''' feeds and web services deliver them.
    ''' </summary>
    Public Function TextReplacements(ByVal Data As DataTable) As DataTable
        Return ChangeText(Data, Function(s) System.Net.WebUtility.HtmlDecode(s))
    End Function

    Public Function TextReplacements(ByVal Data As DataSet) As DataSet
        Return PerTable(Data, AddressOf TextReplacements)
    End Function

    ''' <summary>
    ''' Keeps the rows that meet FilterString, an expression in the DataView RowFilter syntax such
    ''' as "Amount > 100 AND Region = 'North'", after presentation variables are put in. An empty
    ''' filter keeps every row.
    ''' </summary>
    Public Function FilterDataTable(ByVal PresentationFilename As String, ByVal Data As DataTable, ByVal FilterString As String, ByVal Variables As System.Collections.Specialized.NameValueCollection) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Filter As String = SQLUseVariables(PresentationFilename, If(FilterString, ""), Variables)
        If Filter.Trim = "" Then Return Data
        Dim View As New DataView(Data)
        View.RowFilter = Filter
        Return View.ToTable(Data.TableName)
    End Function

    Public Function FilterDataTable(ByVal PresentationFilename As String, ByVal Data As DataSet, ByVal FilterString As String, ByVal Variables As System.Collections.Specialized.NameValueCollection) As DataSet
        Return PerTable(Data, Function(t) FilterDataTable(PresentationFilename, t, FilterString, Variables))
    End Function

    ''' <summary>
    ''' Sorts on up to three columns; "D" sorts that column descending, anything else ascending.
    ''' Empty column names, and names the table does not hold, are passed over.
    ''' </summary>
    Public Function SortDataLocal(ByVal Data As DataTable, ByVal SortColumn1 As String, ByVal SortColumn2 As String, ByVal SortColumn3 As String, ByVal SortAD1 As String, ByVal SortAD2 As String, ByVal SortAD3 As String) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Parts As New List(Of String)
        Dim Columns() As String = {SortColumn1, SortColumn2, SortColumn3}
        Dim Directions() As String = {SortAD1, SortAD2, SortAD3}
        For i As Integer = 0 To 2
            If If(Columns(i), "") <> "" AndAlso Data.Columns.Contains(Columns(i)) Then
                Parts.Add("[" & Columns(i).Replace("]", "\]") & "]" & If(UCase(If(Directions(i), "")) = "D", " DESC", " ASC"))
            End If
        Next
        If Parts.Count = 0 Then Return Data
        Dim View As New DataView(Data)
        View.Sort = String.Join(", ", Parts)
        Return View.ToTable(Data.TableName)
    End Function

    Public Function SortDataLocal(ByVal Data As DataSet, ByVal SortColumn1 As String, ByVal SortColumn2 As String, ByVal SortColumn3 As String, ByVal SortAD1 As String, ByVal SortAD2 As String, ByVal SortAD3 As String) As DataSet
        Return PerTable(Data, Function(t) SortDataLocal(t, SortColumn1, SortColumn2, SortColumn3, SortAD1, SortAD2, SortAD3))
    End Function

    ''' <summary>
    ''' Keeps NumberOfRows rows from row StartPosition on, counting from 1. A start below 1 counts
    ''' as 1; 0 rows (or fewer) keeps every row from the start on.
    ''' </summary>
    Public Function FilterSpecialRowSelection(ByVal Data As DataTable, ByVal StartPosition As Double, ByVal NumberOfRows As Double) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim First As Integer = CInt(Math.Max(1, StartPosition)) - 1
        Dim Result As DataTable = Data.Clone
        Dim Last As Integer = Data.Rows.Count - 1
        If NumberOfRows > 0 Then Last = CInt(Math.Min(Last, First + NumberOfRows - 1))
        For i As Integer = First To Last
            Result.ImportRow(Data.Rows(i))
        Next
        Return Result
    End Function

    Public Function FilterSpecialRowSelection(ByVal Data As DataSet, ByVal StartPosition As Double, ByVal NumberOfRows As Double) As DataSet
        Return PerTable(Data, Function(t) FilterSpecialRowSelection(t, StartPosition, NumberOfRows))
    End Function

    ''' <summary>
    ''' Keeps the columns named by number in a list such as "1, 3, 5-7", in the order given. Numbers
    ''' start at 1; numbers past the last column, repeats and text are passed over. A selection
    ''' that names no column leaves the table as it is.
    ''' </summary>
    Public Function FilterSpecialColumnSelection(ByVal Data As DataTable, ByVal ColumnSelection As String) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Selected As New List(Of Integer)
        For Each Selection As String In If(ColumnSelection, "").Split(","c)
            Dim Ends() As String = Selection.Split("-"c)
            If Ends.Length = 1 AndAlso IsNumeric(Ends(0)) Then
                If Not Selected.Contains(CInt(Ends(0))) Then Selected.Add(CInt(Ends(0)))
            ElseIf Ends.Length = 2 AndAlso IsNumeric(Ends(0)) AndAlso IsNumeric(Ends(1)) Then
                For c As Integer = CInt(Ends(0)) To CInt(Ends(1))
                    If Not Selected.Contains(c) Then Selected.Add(c)
                Next
            End If
        Next
        Selected.RemoveAll(Function(c) c < 1 Or c > Data.Columns.Count)
        If Selected.Count = 0 Then Return Data

        Dim Result As New DataTable(Data.TableName)
        For Each c As Integer In Selected
            Result.Columns.Add(Data.Columns(c - 1).ColumnName, Data.Columns(c - 1).DataType)
        Next
        For Each Row As DataRow In Data.Rows
            Dim NewRow As DataRow = Result.NewRow
            For i As Integer = 0 To Selected.Count - 1
                NewRow(i) = Row(Selected(i) - 1)
            Next
            Result.Rows.Add(NewRow)
        Next
        Return Result
    End Function

    Public Function FilterSpecialColumnSelection(ByVal Data As DataSet, ByVal ColumnSelection As String) As DataSet
        Return PerTable(Data, Function(t) FilterSpecialColumnSelection(t, ColumnSelection))
    End Function

    ''' <summary>
    ''' Puts a first column "RowNumber" before the others, numbering the rows from 1.
    ''' </summary>
    Public Function AddRowNumber(ByVal Data As DataTable) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Result As DataTable = Data.Copy
        Dim Column As DataColumn = Result.Columns.Add("RowNumber", GetType(Integer))
        Column.SetOrdinal(0)
        For i As Integer = 0 To Result.Rows.Count - 1
            Result.Rows(i)(0) = i + 1
        Next
        Return Result
    End Function

    Public Function AddRowNumber(ByVal Data As DataSet) As DataSet
        Return PerTable(Data, AddressOf AddRowNumber)
    End Function

    ''' <summary>
    ''' Takes HTML tags out of every text cell, so "&lt;b&gt;Sale&lt;/b&gt;" becomes "Sale".
    ''' </summary>
    Public Function RemoveHTMLTags(ByVal Data As DataTable) As DataTable
        Return ChangeText(Data, Function(s) StripTags(True, s))
    End Function

    Public Function RemoveHTMLTags(ByVal Data As DataSet) As DataSet
        Return PerTable(Data, AddressOf RemoveHTMLTags)
    End Function

    ''' <summary>
    ''' Puts a space for every line break in the text cells.
    ''' </summary>
    Public Function RemoveLineFeedTags(ByVal Data As DataTable) As DataTable
        Return ChangeText(Data, AddressOf StripLineFeeds)
    End Function

    Public Function RemoveLineFeedTags(ByVal Data As DataSet) As DataSet
        Return PerTable(Data, AddressOf RemoveLineFeedTags)
    End Function

    ''' <summary>
    ''' The same rows in a random order.
    ''' </summary>
    Public Function RandomizeDataTable(ByVal Data As DataTable) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Order As New List(Of Integer)(Enumerable.Range(0, Data.Rows.Count))
        Dim Random As New Random
        For i As Integer = Order.Count - 1 To 1 Step -1
            Dim j As Integer = Random.Next(i + 1)
            Dim t As Integer = Order(i) : Order(i) = Order(j) : Order(j) = t
        Next
        Dim Result As DataTable = Data.Clone
        For Each i As Integer In Order
            Result.ImportRow(Data.Rows(i))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' True when NewData differs from OldData in its columns or in any value, or when only one of
    ''' the two exists.
    ''' </summary>
    Public Function DataTableModified(ByVal OldData As DataTable, ByVal NewData As DataTable) As Boolean
        If OldData Is Nothing And NewData Is Nothing Then Return False
        If OldData Is Nothing Or NewData Is Nothing Then Return True
        If OldData.Columns.Count <> NewData.Columns.Count Or OldData.Rows.Count <> NewData.Rows.Count Then Return True
        For c As Integer = 0 To OldData.Columns.Count - 1
            If OldData.Columns(c).ColumnName <> NewData.Columns(c).ColumnName Then Return True
        Next
        For r As Integer = 0 To OldData.Rows.Count - 1
            For c As Integer = 0 To OldData.Columns.Count - 1
                If Not Object.Equals(OldData.Rows(r)(c), NewData.Rows(r)(c)) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Drops the rows in which every cell is empty (no value or empty text), such as the rows
    ''' GroupByDataTable adds.
    ''' </summary>
    Public Function DataTableRemoveEmptyRows(ByVal Data As DataTable) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Result As DataTable = Data.Clone
        For Each Row As DataRow In Data.Rows
            For Each Value As Object In Row.ItemArray
                If Not IsDBNull(Value) AndAlso Value IsNot Nothing AndAlso Value.ToString <> "" Then
                    Result.ImportRow(Row)
                    Exit For
                End If
            Next
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Slide scrolling with grouping on: when the value in the group column changes, the page of
    ''' ScrollStep rows is filled up with empty rows, so that each scroll page starts with a new
    ''' group. The rows keep their order. Without grouping, or without that column, the table
    ''' stays as it is.
    ''' </summary>
    Public Function GroupByDataTable(ByVal DataConnectionID As Double, ByVal Data As DataTable, ByVal SlideDataConnection As Design.SlideDataConnection) As DataTable
        If Data Is Nothing OrElse SlideDataConnection Is Nothing Then Return Data
        If SlideDataConnection.ID <> DataConnectionID Or Not SlideDataConnection.GroupBy Then Return Data
        Dim GroupColumn As String = If(SlideDataConnection.GroupByColumn, "")
        Dim PageSize As Integer = CInt(SlideDataConnection.ScrollStep)
        If Not Data.Columns.Contains(GroupColumn) Or PageSize < 1 Then Return Data

        Dim Result As DataTable = Data.Clone
        Dim Previous As Object = Nothing
        For Each Row As DataRow In Data.Rows
            If Result.Rows.Count > 0 AndAlso Not Object.Equals(Row(GroupColumn), Previous) Then
                While Result.Rows.Count Mod PageSize <> 0
                    Result.Rows.Add(Result.NewRow)
                End While
            End If
            Result.ImportRow(Row)
            Previous = Row(GroupColumn)
        Next
        Return Result
    End Function

    Private Function ChangeText(ByVal Data As DataTable, ByVal Change As Func(Of String, String)) As DataTable
        If Data Is Nothing Then Return Nothing
        Dim Result As DataTable = Data.Copy
        For Each Column As DataColumn In Result.Columns
            If Column.DataType Is GetType(String) And Not Column.ReadOnly Then
                For Each Row As DataRow In Result.Rows
                    If Not IsDBNull(Row(Column)) Then Row(Column) = Change(CStr(Row(Column)))
                Next
            End If
        Next
        Return Result
    End Function

    Private Function PerTable(ByVal Data As DataSet, ByVal Step1 As Func(Of DataTable, DataTable)) As DataSet
        If Data Is Nothing Then Return Nothing
        Dim Result As New DataSet(Data.DataSetName)
        For Each Table As DataTable In Data.Tables
            Dim NewTable As DataTable = Step1(Table)
            If NewTable.DataSet IsNot Nothing Then NewTable = NewTable.Copy
            Result.Tables.Add(NewTable)
        Next
        Return Result
    End Function

#End Region

#Region "Text"

    ''' <summary>
    ''' Takes HTML tags out of Text when RemoveHTML is set; otherwise Text comes back unchanged.
    ''' </summary>
    Public Function StripTags(ByVal RemoveHTML As Boolean, ByVal Text As String) As String
        If Not RemoveHTML OrElse Text Is Nothing Then Return Text
        Return Regex.Replace(Text, "<[^>]*>", "")
    End Function

    Public Function StripLineFeeds(ByVal Text As String) As String
        If Text Is Nothing Then Return Nothing
        Return Text.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    Public Function TruncateTextLength(ByVal Text As String, ByVal MaximumLength As Double) As String
        If Text Is Nothing OrElse MaximumLength < 0 OrElse Text.Length <= MaximumLength Then Return Text
        Return Text.Substring(0, CInt(MaximumLength))
    End Function

    Public Function IsInternetFile(ByVal Filename As String) As Boolean
        Dim f As String = UCase(If(Filename, "").Trim)
        Return f.StartsWith("HTTP://") Or f.StartsWith("HTTPS://") Or f.StartsWith("FTP://")
    End Function

    ''' <summary>
    ''' A value becomes a hyperlink when it holds an anchor, such as
    ''' &lt;a href="https://example.org" title="More"&gt;Sales&lt;/a&gt;: the shape shows "Sales",
    ''' links to the address and shows "More" as its screen tip.
    ''' </summary>
    Public Function IsHyperlink(ByVal Value As Object) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return False
        Return Regex.IsMatch(Value.ToString, "<a\s[^>]*href\s*=", RegexOptions.IgnoreCase)
    End Function

    Public Function HyperlinkLink(ByVal Value As Object) As String
        Return AnchorAttribute(Value, "href")
    End Function

    Public Function HyperlinkScreenTip(ByVal Value As Object) As String
        Return AnchorAttribute(Value, "title")
    End Function

    Public Function HyperlinkDisplayText(ByVal Value As Object) As String
        If Not IsHyperlink(Value) Then Return If(Value Is Nothing OrElse IsDBNull(Value), "", Value.ToString)
        Dim m As Match = Regex.Match(Value.ToString, "<a\s[^>]*>(.*?)</a>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return ""
        Return StripTags(True, m.Groups(1).Value)
    End Function

    Private Function AnchorAttribute(ByVal Value As Object, ByVal Name As String) As String
        If Not IsHyperlink(Value) Then Return ""
        Dim m As Match = Regex.Match(Value.ToString, "<a\s[^>]*\b" & Name & "\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value
    End Function

    ''' <summary>
    ''' Says Text, and when SayValue is set, the value with its prefix and suffix after it, in the
    ''' voice named (or the default voice when that voice is not installed). Returns when done.
    ''' </summary>
    Public Sub SaySentence(ByVal VoiceName As String, ByVal Text As String, ByVal SayValue As Boolean, ByVal Value As String, ByVal Prefix As String, ByVal Suffix As String)
        Dim Sentence As String = If(Text, "")
        If SayValue Then Sentence = (Sentence & " " & Prefix & Value & Suffix).Trim
        If Sentence = "" Then Exit Sub
        Using Synthesizer As New System.Speech.Synthesis.SpeechSynthesizer
            Try
                If If(VoiceName, "") <> "" Then Synthesizer.SelectVoice(VoiceName)
            Catch ex As ArgumentException
                LogMessageToFile("Voice not installed: " & VoiceName)
            End Try
            Synthesizer.Speak(Sentence)
        End Using
    End Sub

#End Region

#Region "JSON"

    ''' <summary>
    ''' Reads JSON into a DataSet the way XML is read: each object or array of objects becomes a
    ''' table named after its property, nested under the table of the object holding it. Two
    ''' arrays of the same name under different parents clash, so callers rename one first.
    ''' </summary>
    Public Function ConvertJsonStringToDataSet(ByVal JSON As String) As DataSet
        Dim Text As String = If(JSON, "").Trim
        If Text.StartsWith("[") Then Text = "{""item"":" & Text & "}"
        Dim Document As System.Xml.XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(Text, "root")
        Return ConvertJSONToDataSet_Complex(Document.DocumentElement.OuterXml)
    End Function

    ''' <summary>
    ''' Reads the XML that a JSON text was turned into (see JSONTable) into a DataSet.
    ''' </summary>
    Public Function ConvertJSONToDataSet_Complex(ByVal Xml As String) As DataSet
        Dim Result As New DataSet
        Using Reader As New StringReader(Xml)
            Result.ReadXml(Reader)
        End Using
        Return Result
    End Function

#End Region

#Region "Slides and shapes"

    Public Function IsShapeOnSlide(ByVal Shape As PowerPoint.Shape) As Boolean
        Return TypeOf Shape.Parent Is PowerPoint.Slide
    End Function

    ''' <summary>
    ''' True for a shape on a slide master or layout, which belongs to no single slide.
    ''' </summary>
    Public Function IsShapeOnMaster(ByVal Shape As PowerPoint.Shape) As Boolean
        Return Not IsShapeOnSlide(Shape)
    End Function

    Public Function NumberOfVisibleSlides(ByVal Presentation As PowerPoint.Presentation) As Integer
        Dim Count As Integer = 0
        For Each Slide As PowerPoint.Slide In Presentation.Slides
            If Not CBool(Slide.SlideShowTransition.Hidden) Then Count += 1
        Next
        Return Count
    End Function

    ''' <summary>
    ''' The index of the first slide after CurrentPosition that is not hidden, going round to the
    ''' start after the last slide; CurrentPosition itself when no other slide is shown.
    ''' </summary>
    Public Function NextVisibleSlide(ByVal SlideShowWindow As PowerPoint.SlideShowWindow, ByVal CurrentPosition As Double) As Double
        Dim Slides As PowerPoint.Slides = SlideShowWindow.Presentation.Slides
        For i As Integer = 1 To Slides.Count - 1
            Dim Index As Integer = CInt((CurrentPosition - 1 + i) Mod Slides.Count) + 1
            If Not CBool(Slides(Index).SlideShowTransition.Hidden) Then Return Index
        Next
        Return CurrentPosition
    End Function

    ''' <summary>
    ''' Puts Text on every slide in a text box tagged as evaluation shape, centred on the slide when
    ''' Centered is set (snapshots), else in the top left corner, from where the slide show moves it.
    ''' </summary>
    Public Sub AddEvaluationShapes(ByVal Presentation As PowerPoint.Presentation, ByVal Text As String, ByVal Centered As Boolean)
        Dim Width As Single = 300, Height As Single = 50
        For Each Slide As PowerPoint.Slide In Presentation.Slides
            Dim Left As Single = 0, Top As Single = 0
            If Centered Then
                Left = (Presentation.PageSetup.SlideWidth - Width) / 2
                Top = (Presentation.PageSetup.SlideHeight - Height) / 2
            End If
            Dim Shape As PowerPoint.Shape = Slide.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, Left, Top, Width, Height)
            Shape.TextFrame.TextRange.Text = Text
            Shape.Tags.Add(ccTagEvaluationShape, "1")
        Next
    End Sub

    Public Sub RemoveEvaluationShapes(ByVal Presentation As PowerPoint.Presentation)
        For Each Slide As PowerPoint.Slide In Presentation.Slides
            For i As Integer = Slide.Shapes.Count To 1 Step -1
                Dim Shape As PowerPoint.Shape = Slide.Shapes(i)
                If Shape.Tags(ccTagEvaluationShape) <> "" Then Shape.Delete()
            Next
        Next
    End Sub

    ''' <summary>
    ''' No snapshot is exempt from the evaluation mark: there is no viewer edition here.
    ''' </summary>
    Public Function ExceptionForDataPointViewerSnapshot() As Boolean
        Return False
    End Function

#End Region

#Region "Files and accounts"

    ''' <summary>
    ''' The add-in's own data folder (settings files of the connections), made when missing.
    ''' </summary>
    Private Function DataFolder() As String
        Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), _ProgramGroupName)
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    Private Function AddInFolder() As String
        Return Path.GetDirectoryName(GetType(modFunctions).Assembly.Location)
    End Function

    ''' <summary>
    ''' The folder holding the icon sets of a weather provider (1 Yahoo, 2 Forecast.io, 3 weather
    ''' service), one subfolder a set; with IconSet, that set's folder. Both end in a separator, so
    ''' an icon name can be put straight after.
    ''' </summary>
    Public Function WeatherIconsFolder(ByVal Provider As Integer, ByVal IconSet As String) As String
        Dim Folder As String = Path.Combine(AddInFolder, "WeatherIcons", CStr(Provider))
        If If(IconSet, "") <> "" Then Folder = Path.Combine(Folder, IconSet)
        Return Folder & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Where this machine is, from its location service, or Nothing when it can't tell within 10
    ''' seconds.
    ''' </summary>
    Public Function CurrentCoordinates() As System.Device.Location.GeoCoordinate
        Using Watcher As New System.Device.Location.GeoCoordinateWatcher
            If Not Watcher.TryStart(False, TimeSpan.FromSeconds(10)) Then Return Nothing
            Dim Location As System.Device.Location.GeoCoordinate = Watcher.Position.Location
            If Location Is Nothing OrElse Location.IsUnknown Then Return Nothing
            Return Location
        End Using
    End Function

    ''' <summary>
    ''' The OPC UA client's configuration file, installed beside the add-in.
    ''' </summary>
    Public Function OPCClientConfigFile() As String
        Return Path.Combine(AddInFolder, "DataPoint.OPC.Client.Config.xml")
    End Function

    ''' <summary>
    ''' The file in which the Google Calendar provider keeps the account's tokens. It exists once
    ''' the user has signed in; deleting it signs the user out.
    ''' </summary>
    Public Function GoogleCalendarAuthenticationFile() As String
        Return Path.Combine(DataFolder, "GoogleCalendar.txt")
    End Function

    Public Function GoogleCalendarConnectionString() As String
        Return "InitiateOAuth=GETANDREFRESH;OAuthSettingsLocation=" & GoogleCalendarAuthenticationFile()
    End Function

    Public Function GoogleSheetsAuthenticationFile() As String
        Return Path.Combine(DataFolder, "GoogleSheets.txt")
    End Function

    Public Function GoogleSheetsConnectionString() As String
        Return "InitiateOAuth=GETANDREFRESH;OAuthSettingsLocation=" & GoogleSheetsAuthenticationFile()
    End Function

    ''' <summary>
    ''' The Facebook provider's connection string: the access token of the FacebookAccessToken
    ''' setting when one is set, else the provider signs in and keeps its tokens in a file.
    ''' </summary>
    Public Function ObtainFacebookAccessToken() As String
        Dim Token As String = My.Settings.FacebookAccessToken
        If If(Token, "") <> "" Then Return "OAuthAccessToken=" & Token
        Return "InitiateOAuth=GETANDREFRESH;OAuthSettingsLocation=" & Path.Combine(DataFolder, "Facebook.txt")
    End Function

#End Region

End Module

End Namespace
