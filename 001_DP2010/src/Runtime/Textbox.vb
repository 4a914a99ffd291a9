' Drives one PowerPoint text shape during a slide show from one column of a DataTable, showing the
' cell at a configured row plus a scroll offset, with fallback text, formatting, prefix and
' suffix. Apply is the single rendering path: the refresh timer, the alternate timer,
' ScrollNextWorker and the Alive setter all end in it. Apply rewrites the shape text only when the
' result differs, and that change triggers font resizing, notification sounds and speech. Alive
' reads the slide's data connections from SlideProperties, so that property must be set first for
' scrolling to be configured; AutoRefresh creates the refresh timer, and SetTicker builds the
' off-slide Fly animation for tickers. Timer events arrive on pool threads, so Apply,
' ScrollNextWorker and the alternate tick share one lock around the scroll and alternate
' positions.
Imports System.Timers
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO
Imports System.Threading
Namespace Runtime
Public Class Textbox

    'Variables for USE. Only those that are needed for RUN.

    Private WithEvents _tmr As Timers.Timer 'Refresh
    ''' <summary>
    ''' Declared WithEvents, so a new Timer assigned in the Alive setter is hooked to
    ''' _tmrAlternate_Elapsed automatically; each tick moves to the next line of a multi-line value.
    ''' </summary>
    Private WithEvents _tmrAlternate As Timers.Timer 'Alternate
    Private _Shape As Microsoft.Office.Interop.PowerPoint.Shape
    ''' <summary>
    ''' Set by the Alive property; while False, Apply re-reads the alternate separator and shows the
    ''' first line on every call, and ScrollNext does nothing.
    ''' </summary>
    Private _Alive As Boolean 'Alive
    ''' <summary>
    ''' Index of the owning slide, or -1 when the shape sits on a master, which the refresh timer
    ''' treats as refresh on every tick; stays 0 if the lookup in the constructor throws.
    ''' </summary>
    Private _SlideNumber As Double 'SlideNumber
    ''' <summary>
    ''' When True, Apply skips sounds, speech and Shape.Apply, and the flag is passed on to the
    ''' rules engine.
    ''' </summary>
    Private _Designing As Boolean

    'Data
    Private _SlideProperties As Slide
    ''' <summary>
    ''' Matched against each SlideDataConnection's ID to find this textbox's scroll and grouping
    ''' settings.
    ''' </summary>
    Private _DataConnectionID As Double
    Private _Column As String
    ''' <summary>
    ''' Held 0-based: the constructor subtracts 1 from the 1-based row it receives.
    ''' </summary>
    Private _RowNumber As Double
    ''' <summary>
    ''' Shown when the computed row, the configured row plus the scroll offset, falls outside the
    ''' table.
    ''' </summary>
    Private _NoRow As String
    ''' <summary>
    ''' Shown when the cell or the joined ticker text is empty; formatting, prefix and suffix are
    ''' not applied to it.
    ''' </summary>
    Private _EmptyText As String
    Private _PrefixText As String
    Private _SuffixText As String

    'Alternate
    Private _Alternate As Boolean
    ''' <summary>
    ''' In seconds; the alternate timer interval is this value times 1000.
    ''' </summary>
    Private _AlternateInterval As Double
    ''' <summary>
    ''' Full text that was last split for alternating, cached on the first pass so later ticks reuse
    ''' _AlternateSeparator.
    ''' </summary>
    Private _AlternateFullValue As String
    Private _AlternateSeparator As String
    ''' <summary>
    ''' 0-based index of the line being shown; Apply wraps it back to 0 once it passes the last
    ''' line.
    ''' </summary>
    Private _AlternatePosition As Double

    'Dynamic Font Size
    Private _LimitTextLength As Boolean
    ''' <summary>
    ''' Maximum length passed to TruncateTextLength; hyperlink values are not truncated.
    ''' </summary>
    Private _LimitTextMaximumLength As Double
    Private _AutoAdjustFontSize As Boolean
    ''' <summary>
    ''' Character-count range over which the font size is interpolated; all four dynamic-size values
    ''' must be nonzero for resizing to run.
    ''' </summary>
    Private _DynamicFontSizeMinimumCharacters As Double
    Private _DynamicFontSizeMaximumCharacters As Double
    Private _DynamicFontSizeMinimumFont As Double
    Private _DynamicFontSizeMaximumFont As Double

    'ticker
    Private _IsTicker As Boolean
    ''' <summary>
    ''' Fly animation length in seconds, before SetTicker's multiplier for shapes wider than the
    ''' slide.
    ''' </summary>
    Private _TickerDuration As Double
    Private _TickerDirection As Design.Textbox.enumTickerDirection
    ''' <summary>
    ''' Number of copies of the text placed end to end while the refresh timer runs; 1 or less gives
    ''' a single copy.
    ''' </summary>
    Private _TickerRepeatText As Double


    ''' <summary>
    ''' When Nothing, the cell text is used without formatting.
    ''' </summary>
    Private _Formatting As Design.Formatting.CellFormatting
    ''' <summary>
    ''' After the constructor's filtering, holds only enabled rules with a known column and at least
    ''' one action; the otherwise-rule is kept apart in _OtherwiseRule.
    ''' </summary>
    Private _Rules As List(Of Design.Rule)
    Private _OtherwiseRule As Design.Rule

    ''' <summary>
    ''' Table that Apply reads cells from; Bind may replace it with a grouped version.
    ''' </summary>
    Private _DataTable As DataTable
    ''' <summary>
    ''' Source for grouping in Bind and the table handed to the rules engine.
    ''' </summary>
    Private _FullDataTable As DataTable

    Private _WillScroll As Boolean = False
    ''' <summary>
    ''' Milliseconds counted so far toward _ScrollTime; ScrollNextWorker adds 1000 per call.
    ''' </summary>
    Private _ScrollWaited As Integer
    ''' <summary>
    ''' Scroll interval in milliseconds, taken from the connection's ScrollTime in seconds; 0 until
    ''' a scrolling connection is found.
    ''' </summary>
    Private _ScrollTime As Integer
    ''' <summary>
    ''' Row offset added to _RowNumber in Apply; advanced by _ScrollSize and wrapped to 0 past the
    ''' last row.
    ''' </summary>
    Private _ScrollPosition As Double
    Private _ScrollSize As Double

    ''' <summary>
    ''' When True, this shape is the one that advances the slide show after its scroll wraps.
    ''' </summary>
    Private _FirstShapeOnSlideOfMasterScrollingConnection As Boolean

    Private _SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
    ''' <summary>
    ''' When True, a ticker shows all rows joined rather than a single cell; found from the slide's
    ''' connection.
    ''' </summary>
    Private _IsTickerScrolling As Boolean
    ''' <summary>
    ''' Stops the connection search in Apply once the matching connection has been found.
    ''' </summary>
    Private _IsTickerScrollingDetermined As Boolean
    ''' <summary>
    ''' Row step used when joining ticker rows; replaced by the connection's ScrollStep.
    ''' </summary>
    Private _TickerScrollSize As Double = 1

    ''' <summary>
    ''' The sound file is queued through AudioQueue only after a real text change.
    ''' </summary>
    Private _PlayNotification As Boolean
    Private _NotificationSound As String
    Private _UseTextToSpeech As Boolean
    Private _VoiceName As String
    Private _VoiceText As String
    Private _VoiceSayValue As Boolean
    Private _VoicePrefix As String
    Private _VoiceSuffix As String

    ''' <summary>
    ''' When True, Apply plays a wave file named after the shown text.
    ''' </summary>
    Private _UseVoiceQueueNumbers As Boolean

    ''' <summary>
    ''' Interval in milliseconds for the timer that AutoRefresh creates.
    ''' </summary>
    Private _AutoRefreshRate As Double = 1000
    Private _IsShapeOnMaster As Boolean
    ''' <summary>
    ''' Read from the presentation settings in the constructor; when False, slides off screen
    ''' refresh on every tick instead of only the next visible slide.
    ''' </summary>
    Private _IntelligentRefreshing As Boolean = True
    Private _ScrollNextThread As Thread
    ''' <summary>
    ''' Shared by Apply, ScrollNextWorker and the alternate tick; Monitor locks are re-entrant, so
    ''' ScrollNextWorker calling Apply while holding it does not deadlock.
    ''' </summary>
    Private ReadOnly _SyncRoot As New Object

    ''' <summary>
    ''' Copies the settings into fields, prunes the rule list, converts the row to 0-based, and
    ''' finds the slide index and the presentation's refresh setting. The table is copied twice so
    ''' _DataTable and _FullDataTable can later be replaced without touching the caller's table.
    ''' </summary>
    Sub New(ByVal Designing As Boolean,
            ByVal Shape As Microsoft.Office.Interop.PowerPoint.Shape,
            ByVal DataConnectionID As Double,
            ByVal Column As String,
            ByVal RowNumber As Double,
            ByVal NoRowText As String,
            ByVal EmptyText As String,
            ByVal PrefixText As String,
            ByVal SuffixText As String,
            ByVal Alternate As Boolean,
            ByVal AlternateInterval As Double,
            ByVal LimitTextLength As Boolean,
            ByVal LimitTextMaximumLength As Double,
            ByVal AutoAdjustFontSize As Boolean,
            ByVal DynamicFontSizeMinimumCharacters As Double,
            ByVal DynamicFontSizeMaximumCharacters As Double,
            ByVal DynamicFontSizeMinimumFont As Double,
            ByVal DynamicFontSizeMaximumFont As Double,
            ByVal IsTicker As Boolean,
            ByVal TickerDuration As Double,
            ByVal TickerDirection As Design.Textbox.enumTickerDirection,
            ByVal TickerRepeatText As Double,
            ByVal Formatting As Design.Formatting.CellFormatting,
            ByVal Rules As List(Of Design.Rule),
            ByVal DataTable As DataTable,
            ByVal PlayNotification As Boolean, ByVal NotificationSound As String, ByVal UseVoiceQueueNumbers As String, ByVal UseTextToSpeech As Boolean, ByVal VoiceName As String, ByVal VoiceText As String, ByVal SayValue As Boolean, ByVal VoicePrefix As String, VoiceSuffix As String)

        _Designing = Designing
        _Shape = Shape
        _DataConnectionID = DataConnectionID
        _Column = Column
        _RowNumber = RowNumber
        _NoRow = NoRowText
        _EmptyText = EmptyText
        _PrefixText = PrefixText
        _SuffixText = SuffixText

        _Alternate = Alternate
        _AlternateInterval = AlternateInterval

        _LimitTextLength = LimitTextLength
        _LimitTextMaximumLength = LimitTextMaximumLength
        _AutoAdjustFontSize = AutoAdjustFontSize
        _DynamicFontSizeMinimumCharacters = DynamicFontSizeMinimumCharacters
        _DynamicFontSizeMaximumCharacters = DynamicFontSizeMaximumCharacters
        _DynamicFontSizeMinimumFont = DynamicFontSizeMinimumFont
        _DynamicFontSizeMaximumFont = DynamicFontSizeMaximumFont

        _IsTicker = IsTicker
        _TickerDuration = TickerDuration
        _TickerDirection = TickerDirection
        _TickerRepeatText = TickerRepeatText
        _Formatting = Formatting
        _Rules = Rules

        _PlayNotification = PlayNotification
        _NotificationSound = NotificationSound

        ' CBool accepts text such as "True", "False" or a number ("0" gives False); any other text
        ' throws and the constructor fails.
        _UseVoiceQueueNumbers = CBool(UseVoiceQueueNumbers)

        _UseTextToSpeech = UseTextToSpeech
        _VoiceName = VoiceName
        _VoiceText = VoiceText
        _VoiceSayValue = SayValue
        _VoicePrefix = VoicePrefix
        _VoiceSuffix = VoiceSuffix

        If DataTable IsNot Nothing Then
            _DataTable = DataTable.Copy()
            _FullDataTable = DataTable.Copy()
        End If

        ' Walks backward so removing an item does not shift rules not yet visited; _Rules is the
        ' same List object the caller passed, so the removals are visible there as well.
        For r As Integer = _Rules.Count - 1 To 0 Step -1
            Dim R1 As Design.Rule = _Rules(r)
            If R1.Enabled = False Then
                _Rules.Remove(R1)
            Else
                ' With no table, every enabled rule is kept without checking its column or action.
                If _DataTable IsNot Nothing Then
                    If _DataTable.Columns.Contains(R1.RuleCondition.Column) = False Then
                        _Rules.Remove(R1)
                    Else 'if the rulecondition is valid...
                        ' A rule that sets none of back colour, fore colour or visibility has no
                        ' effect and is dropped.
                        If R1.RuleAction.SetBackColor = False And R1.RuleAction.SetForeColor = False And R1.RuleAction.SetVisibility = False Then
                            _Rules.Remove(R1)
                        Else 'if the ruleaction is valid...
                            ' Only one otherwise-rule is kept; because the walk runs backward, the
                            ' one nearest the start of the list is assigned last and wins.
                            If R1.Otherwise = True Then
                                _OtherwiseRule = R1
                                _Rules.Remove(R1)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Example: row 1 from the designer becomes index 0; Rules.Apply later receives RowNumber +
        ' 1 to return to 1-based.
        _RowNumber -= 1 'base 1 to 0

        Try
            ' Master shapes get -1 so the refresh timer updates them on every tick whatever slide
            ' is showing; a failure here is swallowed and leaves _SlideNumber at 0.
            _IsShapeOnMaster = modFunctions.IsShapeOnMaster(_Shape)
            If _IsShapeOnMaster = False Then
                Dim S As Microsoft.Office.Interop.PowerPoint.Slide = _Shape.Parent
                _SlideNumber = S.SlideIndex
            Else
                _SlideNumber = -1
            End If
        Catch
        End Try

        ' Shape.Parent is the slide and its Parent the presentation; the Presentation wrapper is
        ' only read here for IntelligentRefreshing.
        Dim P As Microsoft.Office.Interop.PowerPoint.Presentation = _Shape.Parent.parent
        Dim PT As New Presentation(P, Nothing)
        _IntelligentRefreshing = PT.IntelligentRefreshing

    End Sub

    ''' <summary>
    ''' Alive, Bind and Apply look up this textbox's connection in its SlideDataConnections; while
    ''' Nothing, scrolling, grouping and ticker joining are not set up.
    ''' </summary>
    WriteOnly Property SlideProperties As Slide
        Set(value As Slide)
            _SlideProperties = value
        End Set
    End Property

    ''' <summary>
    ''' The refresh timer does nothing while this is Nothing; SetTicker, the voice-number fallback
    ''' and the slide advance on scroll wrap also read it.
    ''' </summary>
    WriteOnly Property SlideShowWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        Set(value As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
            _SlideShowWindow = value
        End Set
    End Property

    ReadOnly Property DataConnectionID As Double
        Get
            Return _DataConnectionID
        End Get
    End Property

    ''' <summary>
    ''' A new table is stored, copied as the full table, and then both are regrouped through Bind.
    ''' </summary>
    Property DataTable As DataTable
        Get
            Return _DataTable
        End Get
        Set(value As DataTable)
            _DataTable = value
            _FullDataTable = value.Copy
            Bind()
        End Set
    End Property

    ''' <summary>
    ''' Replaces both tables with GroupByDataTable's result for the connection whose ID matches,
    ''' built from the full table; nothing changes without slide properties, rows or a matching
    ''' connection.
    ''' </summary>
    Sub Bind()
        If _DataTable IsNot Nothing Then
            If _SlideProperties IsNot Nothing Then
                If _DataTable.Rows.Count > 0 Then
                    If _SlideProperties.SlideDataConnections IsNot Nothing Then
                        For Each SDC As Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                            If _DataConnectionID = SDC.ID Then
                                _DataTable = modFunctions.GroupByDataTable(_DataConnectionID, _FullDataTable, SDC)
                                _FullDataTable = _DataTable.Copy
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    Property Shape As Microsoft.Office.Interop.PowerPoint.Shape
        Get
            Return _Shape
        End Get
        Set(value As Microsoft.Office.Interop.PowerPoint.Shape)
            _Shape = value
        End Set
    End Property

    ''' <summary>
    ''' Only read when AutoRefresh is switched on, so a new rate takes effect the next time
    ''' AutoRefresh is set True; 0 is turned into 1000 ms.
    ''' </summary>
    Property AutoRefreshRate As Double
        Get
            Return _AutoRefreshRate
        End Get
        Set(value As Double)
            _AutoRefreshRate = value
            If _AutoRefreshRate = 0 Then
                _AutoRefreshRate = 1000
            End If
        End Set
    End Property

    Property AutoRefresh As Boolean
        Get
            ' Reads False if AutoRefresh has never been set to True, because _tmr is then Nothing.
            Return _tmr IsNot Nothing AndAlso _tmr.Enabled
        End Get
        Set(value As Boolean)
            ' Setting True always rebuilds the timer with the current rate, and because _tmr is
            ' WithEvents, the new instance is wired to _tmr_Elapsed on assignment.
            If value Then
                If _tmr IsNot Nothing Then _tmr.Dispose()
                _tmr = New Timers.Timer(AutoRefreshRate)
                _tmr.AutoReset = True
                _tmr.Start()
            Else
                If _tmr IsNot Nothing Then
                    _tmr.Stop()
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
        End Set
    End Property

    ReadOnly Property IsTicker As Boolean
        Get
            Return _IsTicker
        End Get
    End Property

    Property FirstShapeOnSlideOfMasterScrollingConnection As Boolean
        Get
            Return _FirstShapeOnSlideOfMasterScrollingConnection
        End Get
        Set(value As Boolean)
            _FirstShapeOnSlideOfMasterScrollingConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the text for the current row and scroll offset, then applies ticker joining, empty or
    ''' no-row text, formatting, prefix and suffix, repetition and alternate-line selection, and
    ''' writes the result only if it differs. A real change then drives font resizing and the queued
    ''' sound or speech. Rules run on every call that finds the column; without a text frame, table
    ''' or column, no text is written.
    ''' </summary>
    Sub Apply()
        SyncLock _SyncRoot

        Dim Changed As Boolean = False
        Dim Value As String

        If _Shape IsNot Nothing Then
            If _Shape.HasTextFrame Then
                If _DataTable IsNot Nothing Then
                    If _Column IsNot Nothing Then
                        If _DataTable.Columns.Contains(_Column) = True Then
                            Dim FullValue As String = ""
                            ' Example: _RowNumber 2 and _ScrollPosition 3 read row index 5; a
                            ' value outside 0 to Rows.Count - 1 shows the no-row text.
                            Dim RowNumber As Double = _RowNumber + _ScrollPosition
                            If RowNumber >= 0 And RowNumber <= _DataTable.Rows.Count - 1 Then
                                If _DataTable.Rows.Count > 0 Then

                                    'read
                                    FullValue = (_DataTable.Rows(RowNumber)(_Column)).ToString

                                    'determine pull from connection if this is a ticker scroll.
                                    If _IsTicker = True And _IsTickerScrollingDetermined = False Then
                                        ' The determined flag is set only when a connection with
                                        ' this ID is found, so without a match this search runs
                                        ' again on every call.
                                        If _SlideProperties IsNot Nothing Then
                                            If _SlideProperties.SlideDataConnections IsNot Nothing Then
                                                For Each SDC As Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                                                    If _DataConnectionID = SDC.ID Then
                                                        If SDC.ScrollEnabled = True Then
                                                            _IsTickerScrolling = True
                                                            ' The connection's ScrollStep becomes the row step
                                                            ' used when the ticker text is joined below.
                                                            _TickerScrollSize = SDC.ScrollStep
                                                        End If
                                                        _IsTickerScrollingDetermined = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If

                                    'If this is a ticker, then override the value with a collection of all the fields, the row being the starting point of the scroll.
                                    If _IsTicker = True And _IsTickerScrolling = True Then
                                        ' Joins from the configured start row, not the scroll
                                        ' offset, up to the last row. Example: rows A, B, C, D
                                        ' with start 0 and step 2 give "A  -  C". An empty leading
                                        ' cell adds no separator, because the next value simply
                                        ' replaces the empty text.
                                        FullValue = ""
                                        For i As Integer = _RowNumber To _DataTable.Rows.Count - 1 Step _TickerScrollSize 'incorporate scroll size option
                                            If FullValue = "" Then
                                                FullValue = (_DataTable.Rows(i)(_Column)).ToString
                                            Else
                                                FullValue &= "" & "  -  " & (_DataTable.Rows(i)(_Column)).ToString
                                            End If
                                        Next
                                    End If

                                    '### make changes to the value ###

                                    If If(FullValue, "") = "" Then
                                        ' The empty text replaces the value as it stands, without
                                        ' formatting, prefix or suffix.
                                        FullValue = _EmptyText
                                    Else

                                        'format value based on user selection settings
                                        If _Formatting IsNot Nothing Then FullValue = _Formatting.FormatValue(FullValue)

                                        'add prefix and suffix
                                        Dim P As String = _PrefixText
                                        If P Is Nothing Then P = ""
                                        Dim S As String = _SuffixText
                                        If S Is Nothing Then S = ""
                                        FullValue = P & FullValue & S

                                    End If

                                Else
                                    FullValue = _NoRow 'empty row
                                End If
                            Else
                                FullValue = _NoRow  'empty row
                            End If

                            Value = FullValue

                            If _tmr IsNot Nothing Then
                                If _IsTicker = True Then
                                    ' Repeats only while the refresh timer is running. Example:
                                    ' count 3 and text "X" give "X   X   X"; the copies include
                                    ' prefix and suffix.
                                    If _TickerRepeatText > 1 And _tmr.Enabled Then

                                        For i As Integer = 1 To _TickerRepeatText - 1
                                            Value &= "   " & FullValue
                                        Next
                                    End If
                                End If
                            End If

                            'check if we should alternate values
                            If _Alternate = True And modVariables.GeneratingSnapShotPresentation = False Then
                                ' First pass, or any pass while not alive: choose the separator,
                                ' cache the full text, and show only the first line. The line-feed
                                ' test runs after the CR-LF test, so any text containing a line
                                ' feed is split on vbLf.
                                If _Alive = False Or _AlternateFullValue Is Nothing Then

                                    Dim S As String = Nothing
                                    If InStr(Value, vbCrLf) Then
                                        S = vbCrLf
                                    End If
                                    If InStr(Value, vbLf) Then
                                        S = vbLf
                                    End If

                                    _AlternateSeparator = S
                                    _AlternateFullValue = Value

                                    If S IsNot Nothing Then
                                        Dim values As String() = Value.Split(S) 'limit textbox alternates to a certain length?
                                        ' With a single line the whole value stays, and
                                        ' _AlternatePosition is not reset.
                                        If values.GetUpperBound(0) > 0 Then
                                            Value = values(0)
                                            _AlternatePosition = 0
                                        End If
                                    End If

                                Else

                                    ' Later passes keep the separator chosen earlier and pick the
                                    ' line at _AlternatePosition from the current text, so a new
                                    ' value with another line count is handled on the next tick.
                                    If _AlternateFullValue <> Value Then _AlternateFullValue = Value
                                    Dim values As String() = Value.Split(_AlternateSeparator)

                                    If _AlternatePosition <= values.GetUpperBound(0) Then 'must be less or equal, because positions is 0 based
                                        Value = values(_AlternatePosition)
                                    Else
                                        If values.GetUpperBound(0) > 0 Then
                                            Value = values(0)
                                        Else
                                            Value = values(0)
                                        End If
                                        _AlternatePosition = 0
                                    End If

                                End If
                            End If

                            'determine if the value contains html code and the textbox willl become a hyperlink
                            If modFunctions.IsHyperlink(Value) = False Then

                                ' Truncation applies only to plain text; hyperlink values go
                                ' through untouched.
                                If _LimitTextLength = True Then
                                    Value = TruncateTextLength(Value, _LimitTextMaximumLength)
                                End If

                                ' Writing only on a real difference keeps Changed False on
                                ' unchanged refreshes, which suppresses the font resizing, sounds
                                ' and speech below.
                                If _Shape.TextFrame.TextRange.Text <> Value Then
                                    LogMessageToFile("Textbox " & _Shape.Name & " apply: " & _Shape.TextFrame.TextRange.Text & " becomes " & Value)
                                    _Shape.TextFrame.TextRange.Text = Value
                                    Changed = True
                                End If
                            Else

                                ' For hyperlink values the display text goes into the shape and
                                ' the click action carries the link and screen tip; a change of
                                ' link or tip alone does not set Changed.
                                If _Shape.TextFrame.TextRange.Text <> modFunctions.HyperlinkDisplayText(Value) Then
                                    LogMessageToFile("Textbox " & _Shape.Name & " apply: " & _Shape.TextFrame.TextRange.Text & " becomes " & Value)
                                    _Shape.TextFrame.TextRange.Text = modFunctions.HyperlinkDisplayText(Value)
                                    Changed = True
                                End If

                                If _Shape.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.Address <> modFunctions.HyperlinkLink(Value) Then
                                    LogMessageToFile("Textbox " & _Shape.Name & " apply (hyperlink): " & _Shape.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.Address & " becomes " & modFunctions.HyperlinkLink(Value))
                                    _Shape.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.Address = modFunctions.HyperlinkLink(Value)
                                    ' An empty link removes the click hyperlink after the address
                                    ' has been cleared.
                                    If modFunctions.HyperlinkLink(Value) = "" Then '& doesn't delete hyperlinks
                                        _Shape.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.Delete()
                                    End If
                                End If

                                If _Shape.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.ScreenTip <> modFunctions.HyperlinkScreenTip(Value) Then
                                    _Shape.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.ScreenTip = modFunctions.HyperlinkScreenTip(Value)
                                End If

                            End If

                            ' Empty text skips resizing, since there is nothing to measure.
                            If Value = "" Then
                                'an empty string was entered - do nothing
                            Else

                                If Changed = True Then
                                    If _AutoAdjustFontSize = True Then
                                        ' Zero in any of the four limits turns resizing off.
                                        If _DynamicFontSizeMinimumCharacters <> 0 And _DynamicFontSizeMaximumCharacters <> 0 And _DynamicFontSizeMinimumFont <> 0 And _DynamicFontSizeMaximumFont <> 0 Then
                                            LogMessageToFile("Textbox " & _Shape.Name & " adjust font size. ")
                                            Dim NumberOfCharacters As Double = Value.Length
                                            Dim NewFontSize As Double = 10
                                            ' Fewer characters give a larger font: below the
                                            ' minimum count the maximum font, above the maximum
                                            ' count the minimum font, and a straight line in
                                            ' between. Example: counts 10 to 50 and fonts 20 to 40
                                            ' with 30 characters give Percent 1 - 20/40 = 0.5 and
                                            ' size 30.
                                            If NumberOfCharacters < _DynamicFontSizeMinimumCharacters Then
                                                NewFontSize = _DynamicFontSizeMaximumFont
                                            ElseIf NumberOfCharacters > _DynamicFontSizeMaximumCharacters Then
                                                NewFontSize = _DynamicFontSizeMinimumFont
                                            Else
                                                Dim Percent As Double = 1
                                                ' The guard only matters when the minimum and
                                                ' maximum counts are equal; the length must then
                                                ' equal both, Percent stays 1, and the maximum font
                                                ' is used.
                                                If _DynamicFontSizeMaximumCharacters - _DynamicFontSizeMinimumCharacters <> 0 Then
                                                    Percent = 1 - ((NumberOfCharacters - _DynamicFontSizeMinimumCharacters) / (_DynamicFontSizeMaximumCharacters - _DynamicFontSizeMinimumCharacters))
                                                End If
                                                NewFontSize = _DynamicFontSizeMinimumFont + ((_DynamicFontSizeMaximumFont - _DynamicFontSizeMinimumFont) * Percent)
                                            End If
                                            _Shape.TextFrame.TextRange.Font.Size = NewFontSize
                                        End If
                                    End If
                                End If

                            End If

                            'Rules
                            If _Rules.Count > 0 Then
                                ' Runs on every Apply that finds the column, not only on change;
                                ' the row, including the scroll offset, is passed back as 1-based
                                ' and evaluated against the full table.
                                Rules.Apply(_Designing, Rules.enumRuleShapeType.Textbox, _Shape, -1, -1, _Rules, _OtherwiseRule, _FullDataTable, RowNumber + 1, 1)
                            End If

                        End If

                    End If
                End If
            End If

            '########################################
            ' PlayNotification, Alternate UseVoiceQueueNumbers, UseTextToSpeech
            Try
                ' Sounds are queued only after a real text change and never while designing; any
                ' error here is swallowed, so it cannot stop the speech block below.
                If Changed = True Then

                    If _Designing = False Then

                        If _PlayNotification Then
                            If If(_NotificationSound, "") <> "" Then
                                ' The sound is queued only when the path names an existing file
                                ' and the shared AudioQueue exists.
                                If IO.File.Exists(_NotificationSound) Then
                                    If AudioQueue IsNot Nothing Then
                                        Dim AQJ As New AudioQueueJob
                                        AQJ.AddAudioFile(_NotificationSound)
                                        AudioQueue.Enqueue(AQJ)
                                    End If
                                End If
                            End If
                        End If

                        If _UseVoiceQueueNumbers = True Then
                            ' Two GetDirectoryName calls step from the assembly file to the folder
                            ' above the one that holds it. Example: shown text 42 looks for "Voice
                            ' Queue Numbers\42.wav" there.
                            Dim Folder As String = Path.GetDirectoryName(Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath))
                            If Folder.EndsWith("\") = False Then Folder &= "\"
                            Folder &= "Voice Queue Numbers"
                            If Folder.EndsWith("\") = False Then Folder &= "\"
                            Dim Filename As String = Folder & Value & ".wav"
                            ' Without a numbered wave file, the notification sound path is
                            ' resolved against the presentation's location and used instead; this
                            ' needs the slide show window, and any error is swallowed by the Catch
                            ' below.
                            If IO.File.Exists(Filename) = False Then
                                Dim P As Microsoft.Office.Interop.PowerPoint.Presentation = _SlideShowWindow.Presentation
                                Filename = ReplaceSystemFolders(_NotificationSound, P.FullName)
                            End If

                            If IO.File.Exists(Filename) Then
                                If AudioQueue IsNot Nothing Then
                                    Dim AQJ As New AudioQueueJob
                                    AQJ.AddAudioFile(Filename)
                                    AudioQueue.Enqueue(AQJ)
                                End If
                            End If
                        End If

                    End If

                End If
            Catch ex As Exception
            End Try
            '########################################

            Try
                If Changed = True Then

                    If _Designing = False Then
                        ' Only master shapes, marked -1, call Shape.Apply after a change.
                        If _SlideNumber = -1 Then
                            _Shape.Apply()
                        End If

                        ' Speech needs a voice name and non-empty text; the voice settings and the
                        ' shown value go to a queued job.
                        If _UseTextToSpeech = True Then
                            If If(_VoiceName, "") <> "" Then
                                If If(Value, "") <> "" Then

                                    If AudioQueue IsNot Nothing Then
                                        Dim AQJ As New AudioQueueJob
                                        AQJ.SayText(_VoiceName, _VoiceText, _VoiceSayValue, Value.ToString, _VoicePrefix, _VoiceSuffix)
                                        AudioQueue.Enqueue(AQJ)
                                    End If

                                End If
                            End If
                        End If

                    End If
                End If
            Catch ex As Exception
            End Try

        End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties the text without resetting the alternate or scroll state, so the next Apply finds a
    ''' difference and writes the bound value again.
    ''' </summary>
    Sub BlankOnSave_Set()
        If _Shape IsNot Nothing Then
            If _Shape.HasTextFrame Then
                _Shape.TextFrame.TextRange.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parks the ticker shape just off the slide on the side it travels toward, and replaces its
    ''' animation with one Fly effect that starts with the previous one, lengthened for shapes wider
    ''' than the slide. Uses the slide show window's width when a show is running, otherwise the
    ''' page width.
    ''' </summary>
    Sub SetTicker()

        Dim SlideWidth As Double = 1280

        Dim P As Microsoft.Office.Interop.PowerPoint.Presentation
        If _SlideShowWindow Is Nothing Then
            P = _Shape.Parent.parent
            SlideWidth = P.PageSetup.SlideWidth
        Else
            P = _SlideShowWindow.Presentation
            SlideWidth = _SlideShowWindow.Width
        End If

        If _Shape IsNot Nothing And _IsTicker Then

            Dim S As Microsoft.Office.Interop.PowerPoint.Slide = _Shape.Parent
            If S IsNot Nothing Then

                Select Case _TickerDirection
                    Case Design.Textbox.enumTickerDirection.ToLeft
                        ' ToLeft: a shape wider than the slide is placed its own width to the
                        ' left, otherwise a full slide width to the left, so it rests fully past
                        ' the left edge; ToRight rests at the right edge.
                        If _Shape.Width > P.PageSetup.SlideWidth Then
                            _Shape.Left = -_Shape.Width
                        Else
                            _Shape.Left = -P.PageSetup.SlideWidth
                        End If
                    Case Design.Textbox.enumTickerDirection.ToRight
                        _Shape.Left = P.PageSetup.SlideWidth
                End Select

                'remove existing animation from ticker
                For i As Integer = S.TimeLine.MainSequence.Count To 1 Step -1
                    ' Walks backward because the main sequence is 1-based and deleting an effect
                    ' shifts the later ones; every effect on a shape with the same name is
                    ' removed.
                    If (S.TimeLine.MainSequence(i).Shape.Name = _Shape.Name) Then S.TimeLine.MainSequence(i).Delete()
                Next

                'add new animation to ticker
                Dim Ef As Effect = S.TimeLine.MainSequence.AddEffect(_Shape, MsoAnimEffect.msoAnimEffectFly, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerWithPrevious, -1)
                Select Case _TickerDirection
                    Case Design.Textbox.enumTickerDirection.ToLeft
                        Ef.EffectParameters.Direction = MsoAnimDirection.msoAnimDirectionRight
                    Case Design.Textbox.enumTickerDirection.ToRight
                        Ef.EffectParameters.Direction = MsoAnimDirection.msoAnimDirectionLeft
                End Select

                'allows the textbox to exit the scroll area which matches the width of the widest material needed to exit the scroll area.
                Dim DurationMultiplier As Double = 1
                ' Example: a 2560-wide shape against a 1280 width gives multiplier 2, so a 10
                ' second ticker runs for 20 seconds.
                If _Shape.Width > SlideWidth Then
                    DurationMultiplier = _Shape.Width / SlideWidth
                End If


                Ef.Timing.Duration = _TickerDuration * DurationMultiplier

                Ef = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only during a slide show. Master shapes refresh on every tick; on the slide being
    ''' shown, only textboxes that are not tickers refresh. On other slides a textbox refreshes when
    ''' it is on the next visible slide, or always when intelligent refreshing is off. Errors such
    ''' as a closed window are swallowed.
    ''' </summary>
    Private Sub _tmr_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmr.Elapsed

        Try
            If _SlideShowWindow IsNot Nothing Then
                If _SlideNumber = -1 Then
                    'shape on master
                    Apply()
                Else
                    If _SlideShowWindow.View.CurrentShowPosition = _SlideNumber Then
                        'dont refresh on active slide unless its a ticker
                        If _IsTicker = False Then
                            Apply()
                        End If
                    Else
                        'refresh off active slide
                        If modFunctions.NextVisibleSlide(_SlideShowWindow, _SlideShowWindow.View.CurrentShowPosition) = _SlideNumber Or _IntelligentRefreshing = False Then 'intelligent refresh in Textbox
                            Apply()
                            If _IsTicker Then
                                SetTicker()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True starts a live run: it reads scroll settings from the matching connection, applies once,
    ''' and starts the alternate timer if enabled. False resets the scroll state and stops the
    ''' alternate timer, leaving the refresh timer as it is.
    ''' </summary>
    WriteOnly Property Alive As Boolean
        Set(value As Boolean)
            _Alive = value
            _WillScroll = value
            If value = False Then
                'set textbox to the value of the first row
                _ScrollPosition = 0
                _ScrollWaited = 0

                'Alternate
                Try
                    If _tmrAlternate IsNot Nothing Then
                        _tmrAlternate.Stop()
                        _tmrAlternate.Dispose()
                        _tmrAlternate = Nothing
                    End If
                Catch ex As Exception
                End Try
            Else
                If _SlideProperties IsNot Nothing Then

                    'try to find a scroll connection
                    If _SlideProperties.SlideDataConnections IsNot Nothing Then
                        For Each SDC As Design.SlideDataConnection In _SlideProperties.SlideDataConnections
                            If _DataConnectionID = SDC.ID Then
                                If SDC.ScrollEnabled = True Then
                                    _WillScroll = True
                                    ' ScrollTime is in seconds; 5 gives 5000 ms, which also
                                    ' becomes the refresh timer's interval when that timer exists.
                                    _ScrollTime = SDC.ScrollTime * 1000
                                    _ScrollSize = SDC.ScrollStep
                                    _ScrollPosition = 0
                                    If _tmr IsNot Nothing Then
                                        _tmr.Interval = _ScrollTime
                                    End If
                                End If
                                ' Leaves the loop as soon as the matching connection is found,
                                ' whether or not it scrolls. The Apply below and the alternate
                                ' timer still run.
                                Exit For
                            End If
                        Next
                        ' Apply runs whenever the slide has a connection list, even if no
                        ' connection matches this ID.
                        Apply()
                    End If

                End If

                'Alternate
                If _Alternate = True Then
                    _AlternatePosition = 0
                    If _tmrAlternate IsNot Nothing Then
                        _tmrAlternate.Stop()
                        _tmrAlternate.Dispose()
                    End If
                    _tmrAlternate = New Timers.Timer
                    ' AlternateInterval is in seconds; 3 gives a tick every 3000 ms, and
                    ' WithEvents wires the new timer to _tmrAlternate_Elapsed.
                    _tmrAlternate.Interval = _AlternateInterval * 1000
                    _tmrAlternate.AutoReset = True
                    _tmrAlternate.Start()
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Calls are ignored until Alive is set True.
    ''' </summary>
    Sub ScrollNext()

        If _Alive Then
            ScrollNextWorker()
        End If

    End Sub

    ''' <summary>
    ''' Counts each call as 1000 ms and advances the row offset once _ScrollTime is reached.
    ''' Example: scroll time 5000 and step 3 over 10 rows move the offset every fifth call through
    ''' 0, 3, 6, 9 and back to 0. With _ScrollTime 0, every call advances.
    ''' </summary>
    Sub ScrollNextWorker()
        SyncLock _SyncRoot

        Try

            'can apply the master scroll next method
            _ScrollWaited = _ScrollWaited + 1000
            LogMessageToFile("Textbox " & _Shape.Name & " ScrollNext " & _ScrollWaited & "-" & _ScrollTime)
            If _ScrollWaited >= _ScrollTime Then
                _ScrollWaited = 0
                _ScrollPosition = _ScrollPosition + _ScrollSize
                If _DataTable IsNot Nothing Then
                    LogMessageToFile("ScrollNextWorker  " & _Shape.Name & " KXD 1 " & _ScrollPosition & " " & _DataTable.Rows.Count)
                    If _ScrollPosition > _DataTable.Rows.Count - 1 Then
                        _ScrollPosition = 0
                        ' Only the shape flagged as first for a master scrolling connection moves
                        ' the show on, and only while more than one slide is visible.
                        If _FirstShapeOnSlideOfMasterScrollingConnection Then
                            LogMessageToFile("ScrollNextWorker  " & _Shape.Name & " KXD 2")

                            Try
                                If _SlideShowWindow IsNot Nothing Then
                                    Dim P As Microsoft.Office.Interop.PowerPoint.Presentation = _Shape.Parent.parent
                                    LogMessageToFile("ScrollNextWorker  " & _Shape.Name & " KXD 3 " & modFunctions.NumberOfVisibleSlides(P))
                                    If modFunctions.NumberOfVisibleSlides(P) > 1 Then
                                        'if there are no other visible slides don't skip to the next slide.
                                        'skipping from and back to the same slide causes the player to restart.
                                        'this causes all animations to repeat
                                        'if there are more slides it should skip to the next slide.
                                        LogMessageToFile("View.Next in Textbox ScrollNextWorker")
                                        _SlideShowWindow.View.Next()
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                        End If

                    End If
                End If
                ' Reached only on calls that moved the offset; Apply re-enters the lock this
                ' thread already holds.
                Apply()
            End If
        Catch 'updating scroll position and text
        End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Moves to the next line under the shared lock; Apply wraps the position to 0 after the last
    ''' line.
    ''' </summary>
    Private Sub _tmrAlternate_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmrAlternate.Elapsed
        SyncLock _SyncRoot
        Try
            _AlternatePosition += 1
            Apply()
        Catch ex As Exception
        End Try
        End SyncLock
    End Sub


End Class
End Namespace
