' Wraps one PowerPoint presentation and keeps all of its state in presentation-level tags that
' share the prefix "PRESENTATIONPOINT DATAPOINT ": signature, structure version, settings,
' variables and data connections are read and written through ReadTag, TagExists and WriteTag.
' Refresh walks the slide master and every slide and hands each shape, and each group child, to an
' UpdateSlideShape worker. That worker loads the shape's design settings, fetches its table from
' the shared DataServer, narrows it per slide and applies it. Saving with blanking runs
' BlankOnSave_Set before the save and BlankOnSave_Restore after it, which simply refreshes again.
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports System.Threading
Imports DP2010.Design
Imports DP2010.Runtime
Imports System.Timers

Public Class Presentation

#Region "Declarations"
    ''' <summary>
    ''' Source of the data tables that shape updates and chart or graph blanking fetch by
    ''' presentation FullName and connection ID. It is Nothing when the constructor was given none,
    ''' and those members call it without a check.
    ''' </summary>
    Private _DataServer As DataServer.Server
    Private _Presentation As PowerPoint.Presentation
    ''' <summary>
    ''' DeleteDataPointSignature resets this flag, so the next WriteTag runs the full signature
    ''' check again.
    ''' </summary>
    Private _GenericInfoSet As Boolean = False 'Boolean to keep track if we have already set the generic info for the presentation

    ''' <summary>
    ''' WithEvents lets _tmrRefreshInDesign_Elapsed handle its ticks. That handler starts the timer
    ''' again itself after each refresh.
    ''' </summary>
    Private WithEvents _tmrRefreshInDesign As System.Timers.Timer

#End Region

#Region "Public Subs"
    ''' <summary>
    ''' Only stores the two references; no tags are read here. _GenericInfoSet starts False, so the
    ''' first WriteTag on this instance writes the signature tags.
    ''' </summary>
    Public Sub New(Presentation As PowerPoint.Presentation, Optional DataServer As DataServer.Server = Nothing)
        Try
            _DataServer = DataServer
            _Presentation = Presentation
            _GenericInfoSet = False
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when at least one prefixed tag exists and the stored version is "1". In
    ''' that case linked pictures are rebuilt by PresentationUpgradeTo2 and the version tag is
    ''' rewritten as "2", so a second call finds "2" and returns False. Any other version, or no
    ''' prefixed tags at all, leaves the presentation untouched. Exceptions are logged, and the
    ''' result assigned before the failure is what the caller gets.
    ''' </summary>
    Public Function CheckForPresentationUpdates() As Boolean
        Try
            '---------------------------
            'Check for presentation structure updates
            '---------------------------
            If DataPointEnabled() = True Then
                Select Case DataPointPresentationVersion()
                    Case "1"
                        ' The result is set before the upgrade runs, so it stays True even if the
                        ' upgrade or the tag rewrite below throws.
                        CheckForPresentationUpdates = True
                        PresentationUpgradeTo2()
                        'Set presentation version
                        If TagExists("PRESENTATIONPOINT DATAPOINT VERSION") = True Then
                            ' Deleting first keeps a single version tag, the same delete-then-add
                            ' pattern WriteTag uses.
                            _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT VERSION")
                        End If
                        _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT VERSION", "2")
                End Select
            End If
        Catch ex As Exception
            LogMessageToFile("Failed to update presentation structure: " & ex.Message)
        End Try
    End Function
    Public Sub RefreshSystemVariables()
        Try
            For Each Slide As PowerPoint.Slide In _Presentation.Slides
                For Each shape As PowerPoint.Shape In Slide.Shapes
                    If shape.Type = Core.MsoShapeType.msoGroup Then
                        For Each GroupShape As PowerPoint.Shape In shape.GroupItems
                            If GroupShape.HasTextFrame Then
                                RefreshSsystemVariablesOnTextbox(GroupShape)
                            End If

                        Next
                        Continue For
                    End If
                    If shape.HasTextFrame Then
                        RefreshSsystemVariablesOnTextbox(shape)
                    End If

                Next
            Next
            ' The master loop does not open groups; only master shapes that have a text frame
            ' themselves are checked.
            For Each shape As PowerPoint.Shape In _Presentation.SlideMaster.Shapes
                If shape.HasTextFrame Then
                    RefreshSsystemVariablesOnTextbox(shape)
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Each token is replaced wherever it occurs in the whole text range of the shape. Example: for
    ''' a FullName ending in Report.pptx, PRESENTATIONNAME becomes Report, PRESENTATIONFULLNAME
    ''' becomes the whole FullName and PRESENTATIONPATH becomes the folder part. The token names do
    ''' not contain one another, so the order of the checks does not change the result.
    ''' </summary>
    Private Sub RefreshSsystemVariablesOnTextbox(ByRef sh As PowerPoint.Shape)
        Dim tr As PowerPoint.TextRange = sh.TextFrame.TextRange
        ' Checking Contains first means text without the token is never assigned back to the
        ' shape.
        If tr.Text.Contains("REPLACE://COMPUTERNAME") Then tr.Text = tr.Text.Replace("REPLACE://COMPUTERNAME", My.Computer.Name)
        If tr.Text.Contains("REPLACE://USERNAME") Then tr.Text = tr.Text.Replace("REPLACE://USERNAME", Environment.UserName)
        If tr.Text.Contains("REPLACE://PRESENTATIONNAME") Then
            ' GetFileNameWithoutExtension drops both the folder and the extension from FullName.
            Dim presentationName As String = System.IO.Path.GetFileNameWithoutExtension(_Presentation.FullName)
            tr.Text = tr.Text.Replace("REPLACE://PRESENTATIONNAME", presentationName)
        End If
        If tr.Text.Contains("REPLACE://PRESENTATIONFULLNAME") Then
            Dim presentationName As String = _Presentation.FullName
            tr.Text = tr.Text.Replace("REPLACE://PRESENTATIONFULLNAME", presentationName)
        End If
        If tr.Text.Contains("REPLACE://PRESENTATIONPATH") Then
            ' GetDirectoryName keeps only the folder part of FullName, without a trailing
            ' separator.
            Dim presentationPath As String = System.IO.Path.GetDirectoryName(_Presentation.FullName)
            tr.Text = tr.Text.Replace("REPLACE://PRESENTATIONPATH", presentationPath)
        End If
        tr = Nothing
    End Sub
    ''' <summary>
    ''' Counts down from the last index because deleting a tag shifts the indices of the tags after
    ''' it. Counting up would skip the tag that moves into the deleted slot. Every tag whose name
    ''' starts with the prefix goes, including the signature, the settings, the variables and the
    ''' data connections, so DataPointEnabled reads False afterwards.
    ''' </summary>
    Public Sub Clear()
        'Delete all DataPoint settings from the presentation
        Dim TagName As String
        For i As Integer = _Presentation.Tags.Count To 1 Step -1
            TagName = _Presentation.Tags.Name(i)
            If TagName.StartsWith("PRESENTATIONPOINT DATAPOINT ") = True Then
                _Presentation.Tags.Delete(TagName)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the tag value as a String boxed in Object, or Nothing when the tag is absent or no
    ''' presentation is held. The property getters rely on Nothing meaning "use the default". While
    ''' PowerPoint answers with RPC_E_SERVERCALL_RETRYLATER (busy), the whole scan repeats. Any
    ''' other error is rethrown to the caller.
    ''' </summary>
    Private Function ReadTag(ByVal TagName As String) As Object
        Dim Retry As Boolean = True

        While Retry = True
            'Read a tag from the presentation tags
            Try
                If _Presentation Is Nothing = False Then
                    For i = 1 To _Presentation.Tags.Count
                        Dim MyTagName As String = _Presentation.Tags.Name(i)
                        Dim MyTagValue As String = _Presentation.Tags.Value(i)

                        ' The argument is upper-cased before comparing, so a mixed-case name still
                        ' matches a stored name written in upper case.
                        If MyTagName = TagName.ToUpper Then
                            Return MyTagValue
                        End If
                    Next
                End If
                ' Reached after a full scan with no match, or with no presentation; ending the
                ' loop leads to the Return Nothing below.
                Retry = False
            Catch ex As Exception
                If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") = True Then
                    'PowerPoint is busy
                Else
                    Throw ex
                End If
            End Try
        End While

        Return Nothing
    End Function
    ''' <summary>
    ''' Performs the same upper-case name scan as ReadTag but without the busy-retry loop, so an
    ''' error from PowerPoint reaches the caller directly. With no presentation it returns False.
    ''' </summary>
    Private Function TagExists(TagName As String) As Boolean
        'Check if a tag from the presentation tags exists
        If Not _Presentation Is Nothing Then
            For i = 1 To _Presentation.Tags.Count
                Dim MyTagName As String = _Presentation.Tags.Name(i)
                Dim MyTagValue As String = _Presentation.Tags.Value(i)

                If MyTagName = TagName.ToUpper Then
                    Return True
                End If
            Next
        End If

        'Did not find the tag
        Return False
    End Function
    ''' <summary>
    ''' Every setting write goes through here, so SetDataPointSignature runs first and the signature
    ''' tags are in place before the setting is saved. Deleting an existing tag before the Add
    ''' leaves exactly one tag holding the new value.
    ''' </summary>
    Private Sub WriteTag(ByVal TagName As String, ByVal TagValue As String)
        'Write a tag to the presentation file
        SetDataPointSignature()

        'First make sure the given tagname does not already exist within the presentation
        If TagExists(TagName) = True Then
            _Presentation.Tags.Delete(TagName)
        End If

        'Create a new tag
        _Presentation.Tags.Add(TagName, TagValue)
    End Sub
#End Region

#Region "Public DataPoint"
    ''' <summary>
    ''' Runs its checks at most once per instance, until DeleteDataPointSignature resets
    ''' _GenericInfoSet. For each of the four tags, a stored value that differs from the expected
    ''' one is logged and deleted, and the expected value is then added if the tag is absent.
    ''' Afterwards each tag holds exactly the expected value. Example: a VERSION tag holding "1" is
    ''' deleted and re-added as "2".
    ''' </summary>
    Public Sub SetDataPointSignature()
        'Set the DataPoint signature
        If _GenericInfoSet = False Then
            'All DataPoint settings are prefixed with PRESENTATIONPOINT DATAPOINT
            ' 1. Product Name  -   The name of the product
            ' 2. ProductCode   -   The code of the product
            ' 3. Version       -   Version number of the presentation structure
            ' 4. License state -   Indicates the license state of the product when it was last saved
            'Is there something strange here?
            If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTNAME") = True Then
                ' Tags.Item reads by name; a mismatch is removed here so the absence check below
                ' writes the expected value.
                If _Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT PRODUCTNAME") <> "DataPoint" Then
                    LogMessageToFile("Deleting signature product name ")
                    _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT PRODUCTNAME")
                End If
            End If

            'Not set, set it        
            If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTNAME") = False Then
                LogMessageToFile("Saving signature product name as " & "DataPoint")
                _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT PRODUCTNAME", "DataPoint")
            End If

            'Is there something strange here?
            If TagExists("PRESENTATIONPOINT DATAPOINT VERSION") = True Then
                If _Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT VERSION") <> "2" Then
                    LogMessageToFile("Deleting signature version ")
                    _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT VERSION")
                End If
            End If

            'Not set, set it                    
            If TagExists("PRESENTATIONPOINT DATAPOINT VERSION") = False Then
                LogMessageToFile("Saving signature version as " & "2")
                _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT VERSION", "2")
            End If

            'Is there something strange here?
            If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTCODE") = True Then
                If _Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT PRODUCTCODE") <> "DP15STD" Then
                    LogMessageToFile("Deleting signature product code ")
                    _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT PRODUCTCODE")
                End If
            End If

            'Not set, set it        
            If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTCODE") = False Then
                LogMessageToFile("Saving signature product code as " & "DP15STD")
                _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT PRODUCTCODE", "DP15STD")
            End If

            'Is there something strange here?
            If TagExists("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE") = True Then
                ' The stored value is the CInt of the license state written below, so it is
                ' converted back with CInt before comparing. A license state that changed since
                ' the last write replaces the tag.
                If CInt(_Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE")) <> PPLIB.Licensing.IsLicensed Then
                    LogMessageToFile("Deleting signature license state ")
                    _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE")
                End If
            End If

            'Not set, set it        
            If TagExists("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE") = False Then
                LogMessageToFile("Saving signature license state as " & CInt(PPLIB.Licensing.IsLicensed))
                ' The license state is stored as its CInt, which DataPointLicensedSave later reads
                ' back with CBool.
                _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE", CInt(PPLIB.Licensing.IsLicensed))
            End If

            ' Set only after all four tags have been handled. If any step above throws, the flag
            ' stays False and the next WriteTag runs the check again.
            _GenericInfoSet = True
        Else
            'Already done!
        End If
    End Sub
    ''' <summary>
    ''' A signature tag is removed only when its value differs from the expected one, the same test
    ''' SetDataPointSignature uses; tags that already hold the expected values stay in place.
    ''' Resetting _GenericInfoSet makes the next WriteTag run the full signature check again.
    ''' </summary>
    Public Sub DeleteDataPointSignature()
        LogMessageToFile("DeleteDataPointSignature ")

        'Is there something strange here?
        If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTNAME") = True Then
            If _Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT PRODUCTNAME") <> "DataPoint" Then
                _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT PRODUCTNAME")
            End If
        End If

        'Is there something strange here?
        If TagExists("PRESENTATIONPOINT DATAPOINT VERSION") = True Then
            If _Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT VERSION") <> "2" Then
                _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT VERSION")
            End If
        End If

        'Is there something strange here?
        If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTCODE") = True Then
            If _Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT PRODUCTCODE") <> "DP15STD" Then
                _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT PRODUCTCODE")
            End If
        End If

        'Is there something strange here?
        If TagExists("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE") = True Then
            If CInt(_Presentation.Tags.Item("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE")) <> PPLIB.Licensing.IsLicensed Then
                _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE")
            End If
        End If

        _GenericInfoSet = False
    End Sub
    ''' <summary>
    ''' Returns the stored product code text, or Nothing when the tag is absent. Callers can test
    ''' for Nothing to see whether the signature was ever written.
    ''' </summary>
    Public ReadOnly Property DataPointSignature As String
        Get
            'Return signature if present
            If TagExists("PRESENTATIONPOINT DATAPOINT PRODUCTCODE") = True Then
                Return _Presentation.Tags("PRESENTATIONPOINT DATAPOINT PRODUCTCODE")
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' The tag holds the CInt of the license state written by SetDataPointSignature. CBool turns
    ''' "0" into False and any other number into True, and a missing tag reads as False.
    ''' </summary>
    Public ReadOnly Property DataPointLicensedSave As Boolean
        Get
            'Return license save state
            If TagExists("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE") = True Then
                Return CBool(_Presentation.Tags("PRESENTATIONPOINT DATAPOINT LICENSEDSAVE"))
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the version as stored text, such as "1" or "2", and CheckForPresentationUpdates
    ''' matches on that text. Nothing means there is no version tag at all.
    ''' </summary>
    Public ReadOnly Property DataPointPresentationVersion As String
        Get
            'Return version if present
            If TagExists("PRESENTATIONPOINT DATAPOINT VERSION") = True Then
                Return _Presentation.Tags("PRESENTATIONPOINT DATAPOINT VERSION")
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns True as soon as any presentation-level tag carries the prefix, whichever setting it
    ''' is. A presentation whose prefixed tags were all removed by Clear reads as False. Slide and
    ''' shape tags are not looked at here; DataPointUsed covers those.
    ''' </summary>
    Public Function DataPointEnabled() As Boolean
        'Returns True is DataPoint has been used in this presentation
        Dim TagName As String
        For i = 1 To _Presentation.Tags.Count
            TagName = _Presentation.Tags.Name(i)
            Dim TagValue As String = _Presentation.Tags.Value(i)
            If TagName.StartsWith("PRESENTATIONPOINT DATAPOINT ") = True Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Scans the tags of each slide first, then the tags of each top-level shape on that slide.
    ''' Every loop stops at the first prefixed tag found. Shapes inside groups and the slide master
    ''' are not inspected. The function result doubles as the loop flag and starts False.
    ''' </summary>
    Public Function DataPointUsed() As Boolean
        'Returns True if any shape has been dataPoint enabled
        DataPointUsed = False

        For Each Slide As PowerPoint.Slide In _Presentation.Slides
            'Check slide tags first
            For i As Integer = 1 To Slide.Tags.Count
                With Slide.Tags
                    If .Name(i).StartsWith("PRESENTATIONPOINT DATAPOINT ") Then
                        DataPointUsed = True
                    End If
                End With
                ' Leaves the tag loop once a match is found; the outer checks below then skip the
                ' shapes and stop the slide loop.
                If DataPointUsed Then Exit For
            Next
            If Not DataPointUsed Then
                For Each Shape As PowerPoint.Shape In Slide.Shapes
                    'Check Shape tags first
                    For i As Integer = 1 To Shape.Tags.Count
                        With Shape.Tags
                            If .Name(i).StartsWith("PRESENTATIONPOINT DATAPOINT ") Then
                                DataPointUsed = True
                            End If
                        End With
                        If DataPointUsed Then Exit For
                    Next
                    If DataPointUsed Then Exit For
                Next
                If DataPointUsed Then Exit For
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns FullName while a presentation is held. With no presentation the getter ends without
    ''' a Return, so the String default, Nothing, comes back.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            If _Presentation IsNot Nothing Then Return _Presentation.FullName
        End Get
    End Property
#End Region

#Region "Presentation Properties"


    ''' <summary>
    ''' The setter stores CInt(Value) through WriteTag, which is -1 for True and 0 for False. The
    ''' getter returns the stored string, and converting it to Boolean turns "-1" into True and "0"
    ''' into False. A tag that was never written gives the default, here False. The other switch
    ''' properties below store and read their values the same way.
    ''' </summary>
    Public Property ShowOpenDialog() As Boolean
        Get
            ' ReadTag is called twice, once for the Nothing test and once for the value, and each
            ' call scans the tag list again.
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHOWOPENDIALOG") Is Nothing Then
                Return False
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHOWOPENDIALOG")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHOWOPENDIALOG", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when the tag was never written, so refreshing at slide show start is on
    ''' unless it was switched off.
    ''' </summary>
    Public Property RefreshOnSlideShowStart() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHONSLIDESHOWSTART") Is Nothing Then
                Return True
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHONSLIDESHOWSTART")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT REFRESHONSLIDESHOWSTART", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when absent, with the same -1/0 storage as ShowOpenDialog.
    ''' </summary>
    Public Property RefreshAfterOpening() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHAFTEROPENING") Is Nothing Then
                Return True
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHAFTEROPENING")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT REFRESHAFTEROPENING", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when absent; stored as -1 or 0 through WriteTag, which also writes the
    ''' signature.
    ''' </summary>
    Public Property IntelligentRefreshing() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT INTELLIGENTREFRESHING") Is Nothing Then
                Return True
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT INTELLIGENTREFRESHING")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT INTELLIGENTREFRESHING", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when absent; a False written once stays in effect until it is changed or
    ''' Clear removes it.
    ''' </summary>
    Public Property UseDataCaching() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT USEDATACACHING") Is Nothing Then
                Return True
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT USEDATACACHING")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT USEDATACACHING", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when absent, with the same -1/0 storage as the other switches.
    ''' </summary>
    Public Property ShowErrorsAtSlideShowEnd() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT SHOWERRORSATSLIDESHOWEND") Is Nothing Then
                Return True
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT SHOWERRORSATSLIDESHOWEND")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT SHOWERRORSATSLIDESHOWEND", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True when absent. The interval used alongside it is stored separately in
    ''' refreshLinkedObjectsInterval.
    ''' </summary>
    Public Property RefreshLinkedObjects() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTS") Is Nothing Then
                Return True
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTS")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTS", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Stored as the integer itself rather than as -1/0, and a missing tag reads as 10. The stored
    ''' string is converted implicitly to Integer, so a stored value that is not numeric makes the
    ''' getter throw.
    ''' </summary>
    Public Property refreshLinkedObjectsInterval As Integer
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTSINTERVAL") Is Nothing Then
                Return 10
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTSINTERVAL")
            End If
        End Get
        Set(Value As Integer)
            WriteTag("PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTSINTERVAL", Value)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False, so blanking on save is off until set. It is stored as -1 or 0 like the
    ''' other switches.
    ''' </summary>
    Public Property BlankOnSave() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT BLANKONSAVE") Is Nothing Then
                Return False
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT BLANKONSAVE")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT BLANKONSAVE", CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' Chooses the branch in Refresh: 0 is automatic and is the default when absent, 1 updates
    ''' master shapes on the calling thread, and 2 is manual. The value is stored as the plain
    ''' integer.
    ''' </summary>
    Public Property RefreshOption() As Integer
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHOPTION") Is Nothing Then
                Return 0
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT REFRESHOPTION")
            End If
        End Get
        Set(Value As Integer)
            WriteTag("PRESENTATIONPOINT DATAPOINT REFRESHOPTION", Value)
        End Set
    End Property
    ''' <summary>
    ''' Each variable is one tag named with the PRESENTATIONVARIABLE prefix plus a number. Its value
    ''' is the variable name, a line feed (Chr(10)), then the value. Example: a tag holding "Region"
    ''' &amp; Chr(10) &amp; "North" adds Region=North. Entries come out in tag index order.
    ''' </summary>
    Public Property Variables() As Collections.Specialized.NameValueCollection
        Get
            Dim PresentationVariables As New Collections.Specialized.NameValueCollection

            If _Presentation IsNot Nothing Then
                For i = 1 To _Presentation.Tags.Count
                    Dim TagName As String = _Presentation.Tags.Name(i)
                    Dim TagValue As String = _Presentation.Tags.Value(i)

                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE")) = "PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE" Then
                        'Remove the tag prefix
                        TagName = TagName.Remove(0, Len("PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE"))
                        Dim VariableNumber As Double = CInt(TagName)

                        Try
                            ' A value with no line feed leaves Values(1) out of range. The inner
                            ' Try then skips just that entry, and the rest of the list is still
                            ' read.
                            Dim Values() As String = TagValue.Split(Chr(10))
                            PresentationVariables.Add(Values(0), Values(1))
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If

            Return PresentationVariables
        End Get
        Set(Value As Collections.Specialized.NameValueCollection)
            ' Replaces the whole set: every variable tag is deleted, then one tag is written per
            ' key, numbered from 1. These writes use Tags.Add directly, so unlike WriteTag they do
            ' not write the signature. With no presentation, nothing happens.
            If _Presentation IsNot Nothing Then
                'Remove all previous variables
                Dim TagName As String
                ' Counts down so that deleting a tag does not shift tags that have not been
                ' visited yet.
                For i = _Presentation.Tags.Count To 1 Step -1
                    TagName = _Presentation.Tags.Name(i)
                    Dim TagValue As String = _Presentation.Tags.Value(i)
                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE")) = "PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE" Then
                        _Presentation.Tags.Delete(TagName)
                    End If
                Next

                'Add all variables
                Dim Counter As Integer
                For Each key As String In Value
                    Counter += 1
                    ' Only the first value of each key is stored, so a key holding several values
                    ' keeps just its first one.
                    _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE " & Counter, key.ToString & Chr(10) & Value.GetValues(key.ToString)(0).ToString)
                Next
            End If
        End Set
    End Property
    Public Property AutoOpenVariables() As Boolean
        Get
            If ReadTag("PRESENTATIONPOINT DATAPOINT AUTOOPENVARIABLES") Is Nothing Then
                Return False
            Else
                Return ReadTag("PRESENTATIONPOINT DATAPOINT AUTOOPENVARIABLES")
            End If
        End Get
        Set(Value As Boolean)
            WriteTag("PRESENTATIONPOINT DATAPOINT AUTOOPENVARIABLES", CInt(Value))
        End Set
    End Property

    Sub SetVariables()
    End Sub
#End Region

#Region "Presentation DataConnections"
    ''' <summary>
    ''' Builds one DataServer.DataConnection per tag named with the DATACONNECTION prefix, passing
    ''' the numeric suffix as the ID and the tag value for the connection to parse. Connections
    ''' whose construction throws are skipped. Those whose Type is DynamicWeather are left out of
    ''' the list. Entries come out in tag index order, and each call builds new objects.
    ''' </summary>
    Public Property DataConnections() As List(Of DataServer.DataConnection)
        Get
            Dim Connections As New List(Of DataServer.DataConnection)

            Dim TagName As String
            Dim TagValue As String

            For i = 1 To _Presentation.Tags.Count
                TagName = _Presentation.Tags.Name(i)
                TagValue = _Presentation.Tags.Value(i)

                If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT DATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT DATACONNECTION" Then
                    'Remove the "PRESENTATIONPOINT DATAPOINT DATACONNECTION" prefix
                    'Extract the connection id
                    TagName = TagName.Remove(0, Len("PRESENTATIONPOINT DATAPOINT DATACONNECTION"))
                    ' The text left after the prefix is converted with CInt to become the
                    ' connection ID. This line sits outside the Try below, so a suffix that is not
                    ' numeric makes the whole getter throw.
                    Dim ConnectionID As Double = CInt(TagName)

                    Try
                        Dim Connection As New DataServer.DataConnection(_Presentation, ConnectionID, TagValue, enumConnectionLevel.Connection, -1)
                        'Dont add weather script connections
                        If Connection.Type <> enumConnectionTypes.DynamicWeather Then
                            Connections.Add(Connection)
                        End If
                    Catch
                    End Try
                End If
            Next

            Return Connections
        End Get
        Set(ByVal Value As List(Of DataServer.DataConnection))
            ' Rewrites every connection tag. All existing DATACONNECTION tags are deleted and
            ' their IDs are recorded as orphans. Each connection in Value then writes its own tag
            ' and removes its ID from the orphan table. The IDs left over belong to connections
            ' dropped from the list, and CheckForOrphanConnections clears the shapes bound to
            ' them. Example: tags for IDs 1, 2 and 3, with Value holding 1 and 3, leave "2" as the
            ' orphan. Any failure, for example a read-only presentation, is only logged.
            Try
                'Create a list of the orphan connections in this presentation
                Dim OrphanConnections As New Hashtable

                'Remove all connection strings
                Dim TagName As String
                ' Counts down so that deleting a tag does not shift tags that have not been
                ' visited yet.
                For i = _Presentation.Tags.Count To 1 Step -1
                    TagName = _Presentation.Tags.Name(i)
                    Dim TagValue As String = _Presentation.Tags.Value(i)

                    If Left(TagName, Len("PRESENTATIONPOINT DATAPOINT DATACONNECTION")) = "PRESENTATIONPOINT DATAPOINT DATACONNECTION" Then
                        'Extract the connection string id
                        Dim ConnectionID As String = TagName.Replace("PRESENTATIONPOINT DATAPOINT DATACONNECTION", "").Trim

                        'Add this connection as an orphan connection, it will be removed below in case it is still used
                        OrphanConnections.Add(ConnectionID, ConnectionID)

                        'Delete the connection string
                        _Presentation.Tags.Delete(TagName)
                    End If
                Next

                'Set all connection strings
                For Each ConnectionString As DataServer.DataConnection In Value
                    ' Each connection writes its own tag, so the tag name and value format are
                    ' decided by DataConnection, not here.
                    ConnectionString.WriteTag()

                    ' Matching is by text, so ID.ToString has to produce the same text as the
                    ' trimmed tag suffix recorded above.
                    If OrphanConnections.Contains(ConnectionString.ID.ToString) = True Then
                        OrphanConnections.Remove(ConnectionString.ID.ToString)
                    End If
                Next

                'If not all orphan connections have been removed then inform the user by listing the orphan connections in the logfile
                If OrphanConnections.Count > 0 Then
                    ' Called only when something is left over, so a plain rewrite of the same set
                    ' of connections leaves every shape untouched.
                    CheckForOrphanConnections(OrphanConnections)
                End If
            Catch ex As Exception
                'Probably opened the presentation in read only mode, so we cannot save the datapoint changes
                LogMessageToFile("Error while setting error connections: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds the list used to pick data. Connection-level entries of the service-style types
    ''' listed below are shown under their own name; any other connection-level entry becomes the
    ''' current root. Query-level entries of a known service type get a fixed label prefix. Other
    ''' query-level entries are labelled with the most recent root seen earlier in tag order.
    ''' Untyped queries met before any root are left out. DisplayName is set on the fresh objects
    ''' that DataConnections returns.
    ''' </summary>
    Public ReadOnly Property DataQueries() As List(Of DataServer.DataConnection)
        Get
            Dim Groups As New List(Of DataServer.DataConnection)
            Dim RootConnection As DataServer.DataConnection
            Dim Connections As List(Of DataServer.DataConnection) = DataConnections

            If Connections IsNot Nothing Then
                For Each ConnectionString As DataServer.DataConnection In Connections
                    'Check for datapoint connections
                    If ConnectionString.Level = enumConnectionLevel.Connection Then
                        ' These connection types are queries in their own right, so they are
                        ' listed directly instead of being treated as a root for the queries that
                        ' follow.
                        If ConnectionString.Type = enumConnectionTypes.TextFile Or ConnectionString.Type = enumConnectionTypes.RSSFeed Or ConnectionString.Type = enumConnectionTypes.Twitter Or ConnectionString.Type = enumConnectionTypes.DynamicLikes Or ConnectionString.Type = enumConnectionTypes.DynamicNews Or ConnectionString.Type = enumConnectionTypes.DynamicNewsV2 Or ConnectionString.Type = enumConnectionTypes.DynamicWeather Or ConnectionString.Type = enumConnectionTypes.GoogleCalendar Or ConnectionString.Type = enumConnectionTypes.MicrosoftOutlook Then
                            Dim Connection As DataServer.DataConnection = ConnectionString
                            Connection.DisplayName = Connection.Name
                            Groups.Add(Connection)
                        Else
                            ' Keeps only the latest root, so each untyped query takes the name of
                            ' the last root listed before it.
                            RootConnection = ConnectionString
                        End If
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.DynamicLikes) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Likes | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.DynamicNews) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "RSS (v2) | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.DynamicNewsV2) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "News (RSS) | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.DataPointWeather) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Weather | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.DynamicWeather) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Weather by Yahoo Weather | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.DynamicWeatherForecastIO) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Weather by Forecast.io | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.GoogleCalendar) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Google Calendar | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.GoogleSheets) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Google Sheets | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And ConnectionString.Type = enumConnectionTypes.MicrosoftOutlook) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = "Microsoft Outlook | " & Connection.Name
                        Groups.Add(Connection)
                    ElseIf (ConnectionString.Level = enumConnectionLevel.Query And Not RootConnection Is Nothing) Then
                        Dim Connection As DataServer.DataConnection = ConnectionString
                        Connection.DisplayName = RootConnection.Name & " | " & Connection.Name
                        Groups.Add(Connection)
                    End If
                Next
            End If

            Return Groups
        End Get
    End Property
#End Region

#Region "Refresh & Blank"
    ''' <summary>
    ''' First works out whether master shapes should be updated on the calling thread. It then
    ''' updates every slide master shape and every slide shape, each group as a whole and then child
    ''' by child. Master shapes run synchronously when MasterRefresh is True or a snapshot
    ''' presentation is being generated; otherwise each gets its own thread. Slide shapes always run
    ''' on the calling thread, one after another. Every exception is swallowed, so one failing
    ''' refresh does not stop later ones.
    ''' </summary>
    Public Sub Refresh()
        Try
            Dim CurrentRefreshOption As Integer = RefreshOption
            ' Static, so the value carries over between calls on this instance. A RefreshOption
            ' outside 0 to 2 leaves the previous call's choice in effect, which is False on the
            ' first call.
            Static MasterRefresh As Boolean
            Static CheckMasterRefresh As Boolean = False
            Dim NumberOfSlideShapes As Double

            'Refresh the ActivePresentation shapes
            Select Case CurrentRefreshOption
                ' Automatic mode ends with MasterRefresh False, so master shapes are handed to
                ' background threads.
                Case 0
                    'Automatic
                    'Count the DataPoint shapes, only if the number of shapes is less than 50 do a quick refresh
                    MasterRefresh = False
                    CheckMasterRefresh = True
                    If CheckMasterRefresh = False Then
                        NumberOfSlideShapes = 0
                        For Each Slide As PowerPoint.Slide In _Presentation.Slides
                            For Each Shape As PowerPoint.Shape In Slide.Shapes
                                Dim CheckShape As New Design.Shape(Nothing, Shape, "")
                                If CheckShape.DataPointEnabled = True Then
                                    If Shape.Type = Core.MsoShapeType.msoTable Then
                                        NumberOfSlideShapes += 50 + 1
                                    Else
                                        NumberOfSlideShapes += 1
                                    End If
                                    If NumberOfSlideShapes >= 50 Then
                                        'Exit for (loop)
                                        Exit For
                                    End If
                                End If
                            Next
                            If NumberOfSlideShapes >= 50 Then
                                'Exit for (loop)
                                Exit For
                            End If
                        Next
                        If NumberOfSlideShapes >= 50 Then
                            MasterRefresh = True
                        Else
                            MasterRefresh = False
                        End If
                        CheckMasterRefresh = True
                    End If
                ' Forces master shapes onto the calling thread, so they are finished before the
                ' slide shapes start.
                Case 1
                    'Force all shapes to be updates
                    MasterRefresh = True
                ' Manual mode still runs the refresh below, with master shapes on background
                ' threads.
                Case 2
                    'Manual
                    MasterRefresh = False
            End Select
            ' Logs the chosen option and the resulting MasterRefresh value, which shows which
            ' threading path this refresh takes.
            LogMessageToFile("Presentation.Refresh: Refresh option: " & CurrentRefreshOption & " " & MasterRefresh.ToString)

            Try
                'Process the master shapes
                For Each Shape As PowerPoint.Shape In _Presentation.SlideMaster.Shapes
                    If Shape.Type = Core.MsoShapeType.msoGroup Then
                        ' The group shape gets its own worker as well as each child, so settings
                        ' stored on either the group or a child are acted on.
                        Dim UpdateShape As New UpdateSlideShape
                        UpdateShape.DataServer = _DataServer
                        UpdateShape.Presentation = _Presentation
                        UpdateShape.Shape = Shape
                        ' Slide stays Nothing for master shapes. UpdateSlideShape checks
                        ' IsShapeOnMaster before using Slide for textbox, table and image shapes.
                        UpdateShape.Slide = Nothing
                        'Add the group itself too
                        If MasterRefresh Or GeneratingSnapShotPresentation Then
                            UpdateShape.Start()
                        Else
                            ' Each background thread runs Start on its own UpdateSlideShape, and
                            ' the call returns without waiting for it.
                            Dim UpdateThread As New Thread(AddressOf UpdateShape.Start)
                            UpdateThread.Priority = ThreadPriority.Normal
                            UpdateThread.Start()
                        End If
                        For Each GroupShape As PowerPoint.Shape In Shape.GroupItems
                            ' A new instance is needed for every child because a thread that has
                            ' already been started keeps using the previous instance.
                            UpdateShape = New UpdateSlideShape
                            UpdateShape.DataServer = _DataServer
                            UpdateShape.Presentation = _Presentation
                            UpdateShape.Shape = GroupShape
                            UpdateShape.Slide = Nothing
                            If MasterRefresh Or GeneratingSnapShotPresentation Then
                                UpdateShape.Start()
                            Else
                                Dim UpdateThread As New Thread(AddressOf UpdateShape.Start)
                                UpdateThread.Priority = ThreadPriority.Normal
                                UpdateThread.Start()
                            End If
                        Next
                    Else
                        Dim UpdateShape As New UpdateSlideShape
                        UpdateShape.DataServer = _DataServer
                        UpdateShape.Presentation = _Presentation
                        UpdateShape.Shape = Shape
                        UpdateShape.Slide = Nothing
                        If MasterRefresh Or GeneratingSnapShotPresentation Then
                            UpdateShape.Start()
                        Else
                            Dim UpdateThread As New Thread(AddressOf UpdateShape.Start)
                            UpdateThread.Priority = ThreadPriority.Normal
                            UpdateThread.Start()
                        End If

                    End If
                Next
            Catch ex As Exception
                'Somthings gone wrong with the master shapes, lets get all slides!
            End Try
            'Process the slides shapes
            For Each Slide As PowerPoint.Slide In _Presentation.Slides
                ' Slide shapes are updated one after another on the calling thread. Slide is set
                ' so the worker can look up that slide's data connections.
                For Each Shape As PowerPoint.Shape In Slide.Shapes
                    If Shape.Type = Core.MsoShapeType.msoGroup Then
                        Dim UpdateShape As New UpdateSlideShape
                        UpdateShape.DataServer = _DataServer
                        UpdateShape.Presentation = _Presentation
                        UpdateShape.Shape = Shape
                        UpdateShape.Slide = Slide
                        'Add the group itself too
                        UpdateShape.Start()
                        For Each GroupShape As PowerPoint.Shape In Shape.GroupItems
                            UpdateShape = New UpdateSlideShape
                            UpdateShape.DataServer = _DataServer
                            UpdateShape.Presentation = _Presentation
                            UpdateShape.Shape = GroupShape
                            UpdateShape.Slide = Slide
                            UpdateShape.Start()
                        Next
                    Else
                        Dim UpdateShape As New UpdateSlideShape
                        UpdateShape.DataServer = _DataServer
                        UpdateShape.Presentation = _Presentation
                        UpdateShape.Shape = Shape
                        UpdateShape.Slide = Slide
                        UpdateShape.Start()
                    End If
                Next
            Next
            '--------------------------
        Catch ex As Exception
            'Do not just let this die so we are no longer refreshing
        End Try
    End Sub
    ''' <summary>
    ''' Collects the IDs of connections used by shapes on the slide; children of groups are
    ''' included, the group shape itself is not. It then removes from the caller's list every
    ''' connection whose ID was not collected, so the list passed in is changed in place. Returns
    ''' True if any remain. Example: a list holding 1, 2 and 5, with shapes using only 2, becomes
    ''' [2] and the result is True.
    ''' </summary>
    Public Function DataPointShapesInUse(ByVal Slide As PowerPoint.Slide, ByVal DataConnections As List(Of DataServer.DataConnection)) As Boolean
        Dim UsedConnections As New Collection
        For Each sh As PowerPoint.Shape In Slide.Shapes
            If sh.Type = Core.MsoShapeType.msoGroup Then
                'Check groups
                For Each GroupShape As PowerPoint.Shape In sh.GroupItems
                    DataPointShapesInUseShape(GroupShape, UsedConnections)
                Next
            Else
                DataPointShapesInUseShape(sh, UsedConnections)
            End If
        Next
        'Remove all unused connection strings from the given collection
        For i As Integer = DataConnections.Count - 1 To 0 Step -1
            Dim cd As DataServer.DataConnection = DataConnections(i)
            If UsedConnections.Contains(cd.ID) = False Then
                DataConnections.Remove(cd)
            End If
        Next
        'Return whether we found any connection strings that were still in use
        Return DataConnections.Count > 0
    End Function
    ''' <summary>
    ''' The master overload does no filtering; it only reports whether the list passed in is
    ''' non-empty.
    ''' </summary>
    Public Function DataPointShapesInUse(ByVal Slide As PowerPoint.Master, ByVal DataConnections As List(Of DataServer.DataConnection)) As Boolean
        Return DataConnections.Count > 0
    End Function
    ''' <summary>
    ''' Adds the shape's DataConnectionID to UsedConnections for each bound shape type listed. The
    ''' Collection is keyed by the ID, and the Contains check keeps each ID to a single entry, since
    ''' a duplicate key would throw. Clocks and types not listed add nothing.
    ''' </summary>
    Private Sub DataPointShapesInUseShape(ByVal sh As PowerPoint.Shape, ByRef UsedConnections As Collection)
        Dim CWSlide As New Design.Shape(Nothing, sh, "")
        If CWSlide.DataPointEnabled Then
            Select Case CWSlide.ShapeType
                Case enumShapeType.Clock
                Case enumShapeType.Textbox
                    Dim CWTextbox As New Design.Textbox(Nothing, sh, "")
                    Dim Sid As Integer = CWTextbox.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Table
                    Dim CWTable As New Design.Table(Nothing, sh, "")
                    Dim Sid As Integer = CWTable.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Image
                    Dim CWImage As New Design.Image(Nothing, sh, "")
                    Dim Sid As Integer = CWImage.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Chart
                    Dim CWChart As New Design.Chart(Nothing, sh, "")
                    Dim Sid As Integer = CWChart.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Graph
                    Dim CWGraph As New Design.Graph(Nothing, sh, "")
                    Dim Sid As Integer = CWGraph.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Object
                    Dim CWObject As New Design.Object(Nothing, sh, "")
                    Dim Sid As Integer = CWObject.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Meter
                    Dim cwMeter As New Design.Meter(Nothing, sh, "")
                    Dim sid As Integer = cwMeter.DataConnectionID
                    If UsedConnections.Contains(sid) = False Then
                        UsedConnections.Add(sid, sid)
                    End If
                Case enumShapeType.Pointer
                    Dim CWPointer As New Design.Pointer(Nothing, sh, "")
                    Dim Sid As Integer = CWPointer.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Audio
                    Dim CWAudio As New Design.Audio(Nothing, sh, "")
                    Dim Sid As Integer = CWAudio.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
                Case enumShapeType.Video
                    Dim CWVideo As New Design.Video(Nothing, sh, "")
                    Dim Sid As Integer = CWVideo.DataConnectionID
                    If UsedConnections.Contains(Sid) = False Then
                        UsedConnections.Add(Sid, Sid)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Logs each orphaned ID, then clears the settings of every top-level slide shape whose
    ''' connection ID text is among them. Shapes inside groups and on the slide master are not
    ''' visited. Clock shapes and other types not listed fall through unchanged.
    ''' </summary>
    Private Sub CheckForOrphanConnections(ByVal OrphanConnections As Hashtable)
        For Each Conn As DictionaryEntry In OrphanConnections
            LogMessageToFile("Removing orphaned connection " & Conn.Key & " from shapes.")
        Next

        For Each Slide As PowerPoint.Slide In _Presentation.Slides
            For Each Shape As PowerPoint.Shape In Slide.Shapes
                ' Probes only read settings, so they are created without a presentation; the Clear
                ' below uses one created with the presentation.
                Dim CWTest As New Design.Shape(Nothing, Shape, "")
                If CWTest.DataPointEnabled = True Then
                    Select Case CWTest.ShapeType
                        Case enumShapeType.Textbox
                            Dim CWTextbox As New Design.Textbox(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWTextbox.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If

                        Case enumShapeType.Table
                            Dim CWTable As New Design.Table(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWTable.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If

                        Case enumShapeType.Image
                            Dim CWImage As New Design.Image(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWImage.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If

                        Case enumShapeType.Chart
                            Dim CWChart As New Design.Chart(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWChart.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If

                        Case enumShapeType.Graph
                            Dim CWGraph As New Design.Graph(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWGraph.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If

                        Case enumShapeType.Object
                            Dim CWObject As New Design.Object(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWObject.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If
                        Case enumShapeType.Meter
                            Dim cwMeter As New Design.Meter(Nothing, Shape, "")
                            If OrphanConnections.Contains(cwMeter.DataConnectionID.ToString) = True Then
                                Dim cwShape As New Design.Shape(_Presentation, Shape, "")
                                Call cwShape.Clear()
                            End If
                        Case enumShapeType.Pointer
                            Dim cwPointer As New Design.Pointer(Nothing, Shape, "")
                            If OrphanConnections.Contains(cwPointer.DataConnectionID.ToString) = True Then
                                Dim cwShape As New Design.Shape(_Presentation, Shape, "")
                                Call cwShape.Clear()
                            End If
                        Case enumShapeType.Audio
                            Dim CWAudio As New Design.Audio(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWAudio.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If

                        Case enumShapeType.Video
                            Dim CWVideo As New Design.Video(Nothing, Shape, "")
                            If OrphanConnections.Contains(CWVideo.DataConnectionID.ToString) = True Then
                                Dim CWShape As New Design.Shape(_Presentation, Shape, "")
                                Call CWShape.Clear()
                            End If
                        Case Else
                    End Select
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Used around saving: blanks every top-level slide shape and each child of a group; the group
    ''' shape itself is not passed. BlankOnSave_Restore brings the content back by refreshing. Slide
    ''' master shapes are not blanked here.
    ''' </summary>
    Public Sub BlankOnSave_Set()
        'Sets all shapes to blank, used while saving
        LogMessageToFile("BlankOnSave_Set")
        For Each Slide As PowerPoint.Slide In _Presentation.Slides
            For Each Shape As PowerPoint.Shape In Slide.Shapes
                If Shape.Type = Core.MsoShapeType.msoGroup Then
                    For Each GroupShape As PowerPoint.Shape In Shape.GroupItems
                        BlankOnSave_Set_shape(GroupShape)
                    Next
                Else
                    BlankOnSave_Set_shape(Shape)
                End If
            Next
        Next
        LogMessageToFile("BlankOnSave_Set done")
    End Sub
    ''' <summary>
    ''' Reads the shape's design settings and builds the matching runtime object, then asks it to
    ''' blank the shape. Most types get Nothing for data. Charts and graphs instead fetch their
    ''' table from _DataServer and pass False as the first argument. Every error is swallowed, so
    ''' one failing shape does not stop the rest of the save.
    ''' </summary>
    Public Sub BlankOnSave_Set_shape(ByVal shape As PowerPoint.Shape)
        Try
            Dim cwTest As New Design.Shape(Nothing, shape, "")
            If cwTest.DataPointEnabled = True Then
                Select Case cwTest.ShapeType
                    Case enumShapeType.Clock
                        Dim cwClock As New Design.Clock(_Presentation, shape, "")
                        ' Clocks take only formatting and time zone settings; no connection or
                        ' data table is involved.
                        Dim RunClock As New Runtime.Clock(True, shape, cwClock.FormatCode, cwClock.CustomFormat, cwClock.ConvertToTimeZone, cwClock.TimeZone)
                        Call RunClock.BlankOnSave_Set()
                    Case enumShapeType.Textbox
                        Dim cwTextbox As New Design.Textbox(_Presentation, shape, "")
                        Dim RunTextbox As New Runtime.Textbox(True, shape, cwTextbox.DataConnectionID, cwTextbox.Column, cwTextbox.RowNumber, cwTextbox.NoRowText, cwTextbox.EmptyText, cwTextbox.PrefixText, cwTextbox.SuffixText, cwTextbox.Alternate, cwTextbox.AlternateInterval, cwTextbox.LimitTextLength, cwTextbox.LimitTextMaximumLength, cwTextbox.AutoAdjustFontSize, cwTextbox.DynamicFontSizeMinimumCharacters, cwTextbox.DynamicFontSizeMaximumCharacters, cwTextbox.DynamicFontSizeMinimumFont, cwTextbox.DynamicFontSizeMaximumFont, cwTextbox.IsTicker, cwTextbox.TickerDuration, cwTextbox.TickerDirection, cwTextbox.TickerRepeatText, cwTextbox.Formatting, cwTextbox.Rules, Nothing, cwTextbox.PlayNotification, cwTextbox.NotificationSound, cwTextbox.UseVoiceQueueNumbers, cwTextbox.UseTextToSpeech, cwTextbox.VoiceName, cwTextbox.VoiceText, cwTextbox.VoiceSayValue, cwTextbox.VoicePrefix, cwTextbox.VoiceSuffix)
                        Call RunTextbox.BlankOnSave_Set()
                    Case enumShapeType.Table
                        Dim cwTable As New Design.Table(_Presentation, shape, "")
                        Dim RunTable As New Runtime.Table(True, shape, cwTable.DataConnectionID, cwTable.CopyColumnNameInFirstRow, cwTable.AdjustNumberOfRows, cwTable.AdjustNumberOfColumns, cwTable.StartFillingRowsAt, cwTable.StartFillingColumnsAt, cwTable.SpecialRowSelection, cwTable.RowSelectionStartPosition, cwTable.RowSelectionNumberOfRows, cwTable.SpecialColumnSelection, cwTable.ColumnSelection, cwTable.TableFormatLayout, cwTable.TableRulesLayout, Nothing)
                        Call RunTable.BlankOnSave_Set()
                    Case enumShapeType.Chart
                        Dim cwChart As New Design.Chart(_Presentation, shape, "")
                        ' Chart blanking needs the current table, so this branch depends on
                        ' _DataServer being set. A failure here is swallowed like any other.
                        Dim dt As DataTable = _DataServer.GetData(_Presentation.FullName, cwChart.DataConnectionID)
                        Dim RunChart As New Runtime.Chart(False, shape, cwChart.DataConnectionID, cwChart.CopyColumnNameInFirstRow, cwChart.AdjustNumberOfRows, cwChart.AdjustNumberOfColumns, cwChart.SwitchRowsColumns, cwChart.StartFillingRowsAt, cwChart.StartFillingColumnsAt, cwChart.ActivateDataSheetWhenUpdating, cwChart.ManualDataSelection, dt, cwChart.PowerPointVersion, False)
                        Call RunChart.BlankOnSave_Set()
                    Case enumShapeType.Graph
                        Dim CWGraph As New Design.Graph(_Presentation, shape, "")
                        Dim dt As DataTable = _DataServer.GetData(_Presentation.FullName, CWGraph.DataConnectionID)
                        Dim RunGraph As New Runtime.Graph(False, shape, CWGraph.DataConnectionID, CWGraph.CopyColumnNameInFirstRow, CWGraph.AdjustNumberOfRows, CWGraph.AdjustNumberOfColumns, CWGraph.SwitchRowsColumns, CWGraph.StartFillingRowsAt, CWGraph.StartFillingColumnsAt, dt, CWGraph.PowerPointVersion)
                        Call RunGraph.BlankOnSave_Set()
                    Case enumShapeType.Image
                        Dim CWImage As New Design.Image(_Presentation, shape, "")
                        Dim RunImage As New Runtime.Image(True, _Presentation.FullName, shape, CWImage.DataConnectionID, CWImage.Column, CWImage.RowNumber, CWImage.ImageColumnContains, CWImage.ImageColumnContainsFolder, CWImage.ImageColumnContainsExtension, CWImage.ResizeAfterUpdate, Nothing, CWImage.PlayNotification, CWImage.NotificationSound)
                        Call RunImage.BlankOnSave_Set()
                    Case enumShapeType.Object
                        Dim CWObject As New Design.Object(_Presentation, shape, "")
                        Dim RunObject As New Runtime.Object(True, _Presentation.FullName, shape, CWObject.DataConnectionID, CWObject.Column, CWObject.RowNumber, CWObject.ObjectColumnContains, CWObject.ObjectColumnContainsFolder, CWObject.ObjectColumnContainsExtension, Nothing)
                        Call RunObject.BlankOnSave_Set()
                    Case enumShapeType.Meter
                        Dim cwMeter As New Design.Meter(_Presentation, shape, "")
                        Dim RunMeter As New Runtime.Meter(True, _Presentation.FullName, shape, cwMeter.DataConnectionID, cwMeter.Column, cwMeter.RowNumber, cwMeter.MinimumValue, cwMeter.MaximumValue, cwMeter.MeterSetProperty, cwMeter.Multiplier, cwMeter.SetCaption, cwMeter.WidthMinimumValue, cwMeter.WidthMaximumValue, cwMeter.WidthMaximumSize, cwMeter.WidthSetCaption, cwMeter.HeightMinimumValue, cwMeter.HeightMaximumValue, cwMeter.HeightMaximumSize, cwMeter.HeightSetCaption, cwMeter.RotationMinimumValue, cwMeter.RotationMaximumValue, cwMeter.RotationMinimumRotation, cwMeter.RotationMaximumRotation, Nothing)
                        Call RunMeter.BlankOnSave_Set()
                    Case enumShapeType.Pointer
                        Dim cwPointer As New Design.Pointer(_Presentation, shape, "")
                        Dim runPointer As New Runtime.Pointer(True, _Presentation.FullName, shape, cwPointer.DataConnectionID, cwPointer.ColumnX, cwPointer.ColumnY, cwPointer.RowNumber, cwPointer.ScaleX, cwPointer.ScaleY, cwPointer.Rotation, cwPointer.FontColor, cwPointer.FillColor, cwPointer.Caption, Nothing)
                        ' ActivePresentation is set on the pointer before blanking, as
                        ' UpdateSlideShape also does before Apply.
                        runPointer.ActivePresentation = _Presentation
                        Call runPointer.BlankOnSave_Set()
                    Case enumShapeType.Audio
                        Dim CWAudio As New Design.Audio(_Presentation, shape, "")
                        Dim RunAudio As New Runtime.Audio(True, _Presentation.FullName, shape, CWAudio.DataConnectionID, CWAudio.Column, CWAudio.RowNumber, CWAudio.AudioColumnContains, CWAudio.AudioColumnContainsFolder, CWAudio.AudioColumnContainsExtension, Nothing)
                        Call RunAudio.BlankOnSave_Set()
                    Case enumShapeType.Video
                        Dim CWVideo As New Design.Video(_Presentation, shape, "")
                        Dim RunVideo As New Runtime.Video(True, _Presentation.FullName, shape, CWVideo.DataConnectionID, CWVideo.Column, CWVideo.RowNumber, CWVideo.VideoColumnContains, CWVideo.VideoColumnContainsFolder, CWVideo.VideoColumnContainsExtension, Nothing)
                        Call RunVideo.BlankOnSave_Set()
                    Case Else
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Restores the blanked content by running a full Refresh. It follows RefreshOption and may
    ''' hand master shapes to background threads, so some updates can still be running when it
    ''' returns.
    ''' </summary>
    Public Sub BlankOnSave_Restore()
        LogMessageToFile("BlankOnSave_Restore done")
        'Refreshes all shapes again after saving
        Call Me.Refresh()
        LogMessageToFile("BlankOnSave_Restore done")
    End Sub
#End Region

    ''' <summary>
    ''' Marks the presentation with the GENERATED PRESENTATION tag. It is added only when absent, so
    ''' calling again adds nothing. The tag is written directly, so the signature is not written.
    ''' </summary>
    Public Sub SetGeneratedPresentation()
        If TagExists("PRESENTATIONPOINT DATAPOINT GENERATED PRESENTATION") = False Then
            LogMessageToFile("SetGeneratedPresentation ")
            _Presentation.Tags.Add("PRESENTATIONPOINT DATAPOINT GENERATED PRESENTATION", "1")
        End If
    End Sub
    ''' <summary>
    ''' Removes the marker if present; when it is already absent, nothing is logged or changed.
    ''' </summary>
    Public Sub DeleteGeneratedPresentation()
        If TagExists("PRESENTATIONPOINT DATAPOINT GENERATED PRESENTATION") = True Then
            LogMessageToFile("DeleteGeneratedPresentation ")
            _Presentation.Tags.Delete("PRESENTATIONPOINT DATAPOINT GENERATED PRESENTATION")
        End If
    End Sub
    ''' <summary>
    ''' True only while the marker tag written by SetGeneratedPresentation exists; the tag's value
    ''' is not checked.
    ''' </summary>
    Public Function GeneratedPresentation() As Boolean
        If TagExists("PRESENTATIONPOINT DATAPOINT GENERATED PRESENTATION") = True Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' First lets PowerPoint update every link, then updates each linked picture on the slides on
    ''' its own, including placeholders that contain a linked picture. Each level has its own Try,
    ''' so a failing shape skips only that shape and a failing slide only that slide. Only a failure
    ''' of the first UpdateLinks call is logged.
    ''' </summary>
    Public Sub UpdateLinks()
        'Update all linked objects
        Try
            _Presentation.UpdateLinks()
            Try
                For Each Slide As PowerPoint.Slide In _Presentation.Slides
                    Try
                        For Each Shape As PowerPoint.Shape In Slide.Shapes
                            Try
                                If Shape.Type = Core.MsoShapeType.msoLinkedPicture Then
                                    Shape.LinkFormat.Update()
                                End If
                                ' A placeholder holding a linked picture reports msoPlaceholder as
                                ' its own type, so its contained type is checked separately.
                                If Shape.Type = Core.MsoShapeType.msoPlaceholder Then
                                    If Shape.PlaceholderFormat.ContainedType = Core.MsoShapeType.msoLinkedPicture Then
                                        Shape.LinkFormat.Update()
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                        Next

                    Catch ex2 As Exception

                    End Try
                Next
            Catch ex2 As Exception
                'Last resort if all else failed, for example an access denied error (E_ACCESSDENIED) while enumerating the slides
            End Try
        Catch ex As Exception
            LogMessageToFile("Error while refreshing linked objects: " & ex.Message)
        End Try
    End Sub
    'PresentationUpgradeTo2 is called in CheckForPresentationUpdates
    Private Sub PresentationUpgradeTo2()
        'This function checks the slides for shapes with datapoint enabled, if found it will update the structure from <1.5 to 1.5
        'Solution for transparant linked pictures
        Try
            ' Each bound linked picture on a slide is rebuilt as a rectangle with the same
            ' position and size. The rectangle carries the same tags, formatting, animation and
            ' name, and is filled with the picture file the link points to. The original is then
            ' deleted and the rectangle moved back to the original's stacking position. Shapes
            ' that are not linked pictures, or are not bound, are left alone. Any error ends the
            ' whole upgrade without a message.
            For Each Slide As PowerPoint.Slide In _Presentation.Slides
                For Each Shape As PowerPoint.Shape In Slide.Shapes
                    If Shape.Type = Core.MsoShapeType.msoLinkedPicture Then
                        'Check for datapoint enabled shapes
                        Dim cwShape As New Design.Shape(Nothing, Shape, "")
                        If cwShape.DataPointEnabled = True Then
                            'Replace the linked picture with an autoshape
                            Dim Name As String = Shape.Name
                            ' Recorded now because adding the rectangle and deleting the original
                            ' change the z-order numbers.
                            Dim ZOrderPosition As Integer = Shape.ZOrderPosition

                            'Get the picture path of the linked picture
                            Dim PicturePath As String = String.Empty
                            Try
                                ' Reading the link source can throw; the path then stays empty and
                                ' the rectangle gets no picture fill.
                                PicturePath = Shape.LinkFormat.SourceFullName
                            Catch
                            End Try

                            Dim newShape As PowerPoint.Shape
                            ' The rectangle is added on top of the slide at the picture's exact
                            ' position and size.
                            newShape = Slide.Shapes.AddShape(Core.MsoAutoShapeType.msoShapeRectangle, Shape.Left, Shape.Top, Shape.Width, Shape.Height)

                            'Copy the shape tags to the new shape
                            For i As Integer = 1 To Shape.Tags.Count
                                Dim TagName As String = Shape.Tags.Name(i)
                                Dim TagValue As String = Shape.Tags.Value(i)
                                ' Copying every tag carries over whatever settings were stored on
                                ' the picture.
                                newShape.Tags.Add(TagName, TagValue)
                            Next

                            'Apply formatting of the linked picture to the new shape
                            Try
                                ' PickUp and Apply copy the picture's formatting onto the
                                ' rectangle. A failure is ignored, and the rectangle keeps its
                                ' current formatting.
                                Shape.PickUp()
                                newShape.Apply()
                            Catch
                            End Try
                            ' The picture goes in after Apply, which would otherwise overwrite the new
                            ' shape's fill with the linked picture's own.
                            If PicturePath <> String.Empty Then
                                Try
                                    ' A picture file that cannot be loaded leaves the rectangle
                                    ' without the fill, and the upgrade carries on.
                                    newShape.Fill.UserPicture(PicturePath)
                                Catch ex As Exception

                                End Try
                            End If
                            Try
                                ' Animation is copied the same way as the formatting, and failures
                                ' are ignored.
                                Shape.PickupAnimation()
                                newShape.ApplyAnimation()
                            Catch
                            End Try

                            'Hide the border
                            newShape.Line.Visible = Core.MsoTriState.msoFalse

                            'Select the new shape
                            newShape.Select(Core.MsoTriState.msoTrue)

                            'Delete the linked picture shape
                            Shape.Delete()

                            ' The loop variable now points at the rectangle, so the name and
                            ' z-order steps below act on the new shape.
                            Shape = newShape
                            Shape.Name = Name

                            Try
                                ' Sends the rectangle back one step at a time until its position
                                ' is no higher than the recorded one. Example: on a slide of 7
                                ' shapes with the picture at 3, the rectangle starts at 8, drops
                                ' to 7 once the picture is deleted, and is sent back 4 times to
                                ' reach 3.
                                Do While Shape.ZOrderPosition > ZOrderPosition
                                    Shape.ZOrder(Core.MsoZOrderCmd.msoSendBackward)
                                Loop
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs a full Refresh on each tick and logs its start and end. Restarting the timer in Finally
    ''' means it is started again after each refresh, whether or not that refresh failed.
    ''' </summary>
    Private Sub _tmrRefreshInDesign_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _tmrRefreshInDesign.Elapsed
        Try
            LogMessageToFile("Start updating in design mode")
            Me.Refresh()
            LogMessageToFile("Done updating in design mode")
        Catch ex As Exception
        Finally
            If _tmrRefreshInDesign IsNot Nothing Then _tmrRefreshInDesign.Start()
        End Try

    End Sub

    'Updates a shape in a slideshow
    Friend Class UpdateSlideShape
        ''' <summary>
        ''' Refresh fills these four fields before calling Start, and Start reads them without
        ''' checks. Slide is Nothing for master shapes.
        ''' </summary>
        Friend DataServer As DataServer.Server
        Friend Presentation As PowerPoint.Presentation
        Friend Slide As PowerPoint.Slide
        Friend Shape As PowerPoint.Shape

        Public Sub New()
            'Empty
        End Sub

        ''' <summary>
        ''' Loads the shape's design settings and fetches its table from DataServer by presentation
        ''' FullName and connection ID. The table is narrowed with GroupByDataTable for each slide
        ''' data connection that shares that ID. The runtime object is then built and applied. The
        ''' whole step is repeated while PowerPoint reports RPC_E_SERVERCALL_RETRYLATER; any other
        ''' error is logged and ends the update of this shape.
        ''' </summary>
        Friend Sub Start()
            'Create datapoint shape
            Try
                Dim CWShape As Design.Shape = New Design.Shape(Me.Presentation, Shape, "")
                ' Captured before any change so that, if the presentation was saved, the Saved
                ' flag can be put back afterwards. A refresh alone then does not leave the
                ' presentation marked as modified.
                Dim rtSaved As Boolean = Me.Presentation.Saved
                Dim KeepRefreshing As Boolean = True
                ' Loops until one full update completes; only the busy error sends it round again.
                While KeepRefreshing
                    Try
                        'Update Shape
                        Select Case CWShape.ShapeType
                            Case enumShapeType.Clock
                                Dim csc As New Runtime.SlideShowControl
                                Dim cwClock As New Design.Clock(Me.Presentation, Shape, "")
                                Dim runClock As New Runtime.Clock(True, Shape, cwClock.FormatCode, cwClock.CustomFormat, cwClock.ConvertToTimeZone, cwClock.TimeZone)
                                runClock.Apply()
                            Case enumShapeType.Textbox
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWTextbox As New Design.Textbox(Me.Presentation, Shape, "")
                                ' GetData is keyed by the presentation's FullName plus the shape's
                                ' connection ID, so shapes sharing a connection receive the same
                                ' table.
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWTextbox.DataConnectionID)
                                ' Slide-level grouping applies only to shapes on a slide. Master
                                ' shapes have no Slide, so the lookup is skipped for them.
                                If CWTextbox.IsShapeOnMaster = False Then
                                    Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                    If dt IsNot Nothing Then
                                        If dt.Rows.Count > 0 Then
                                            If ST_Slide.SlideDataConnections IsNot Nothing Then
                                                For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                    If CWTextbox.DataConnectionID = ST_SDC.ID Then
                                                        ' Each matching slide data connection regroups the
                                                        ' table in turn. Several entries with the same ID
                                                        ' are therefore applied one after another to data
                                                        ' that is already grouped.
                                                        dt = GroupByDataTable(CWTextbox.DataConnectionID, dt, ST_SDC)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                                Dim runTextbox As New Runtime.Textbox(True, Shape, CWTextbox.DataConnectionID, CWTextbox.Column, CWTextbox.RowNumber, CWTextbox.NoRowText, CWTextbox.EmptyText, CWTextbox.PrefixText, CWTextbox.SuffixText, CWTextbox.Alternate, CWTextbox.AlternateInterval, CWTextbox.LimitTextLength, CWTextbox.LimitTextMaximumLength, CWTextbox.AutoAdjustFontSize, CWTextbox.DynamicFontSizeMinimumCharacters, CWTextbox.DynamicFontSizeMaximumCharacters, CWTextbox.DynamicFontSizeMinimumFont, CWTextbox.DynamicFontSizeMaximumFont, CWTextbox.IsTicker, CWTextbox.TickerDuration, CWTextbox.TickerDirection, CWTextbox.TickerRepeatText, CWTextbox.Formatting, CWTextbox.Rules, dt, CWTextbox.PlayNotification, CWTextbox.NotificationSound, CWTextbox.UseVoiceQueueNumbers, CWTextbox.UseTextToSpeech, CWTextbox.VoiceName, CWTextbox.VoiceText, CWTextbox.VoiceSayValue, CWTextbox.VoicePrefix, CWTextbox.VoiceSuffix)
                                runTextbox.Apply()
                                ' The ticker is started only after Apply has put the new text in
                                ' place.
                                If CWTextbox.IsTicker Then runTextbox.SetTicker()
                            Case enumShapeType.Table
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWTable As New Design.Table(Me.Presentation, Shape, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWTable.DataConnectionID)
                                Dim ST_Slide As Slide
                                If CWTable.IsShapeOnMaster = False Then
                                    ST_Slide = New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                    If dt IsNot Nothing Then
                                        If dt.Rows.Count > 0 Then
                                            If ST_Slide.SlideDataConnections IsNot Nothing Then
                                                For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                    If CWTable.DataConnectionID = ST_SDC.ID Then
                                                        dt = GroupByDataTable(CWTable.DataConnectionID, dt, ST_SDC)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                                Dim RunTable As New Runtime.Table(True, Shape, CWTable.DataConnectionID, CWTable.CopyColumnNameInFirstRow, CWTable.AdjustNumberOfRows, CWTable.AdjustNumberOfColumns, CWTable.StartFillingRowsAt, CWTable.StartFillingColumnsAt, CWTable.SpecialRowSelection, CWTable.RowSelectionStartPosition, CWTable.RowSelectionNumberOfRows, CWTable.SpecialColumnSelection, CWTable.ColumnSelection, CWTable.TableFormatLayout, CWTable.TableRulesLayout, dt)
                                ' ST_Slide is assigned only for tables that are not on the master,
                                ' so SlideProperties is set under the same condition.
                                If CWTable.IsShapeOnMaster = False Then RunTable.SlideProperties = ST_Slide
                                RunTable.Apply()
                            Case enumShapeType.Chart
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWChart As New Design.Chart(Me.Presentation, Shape, "")
                                ' Unlike the textbox, table and image branches, the chart always
                                ' builds the slide wrapper from Me.Slide, without checking
                                ' IsShapeOnMaster.
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWChart.DataConnectionID)
                                Dim IsGroupTest As Boolean
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If CWChart.DataConnectionID = ST_SDC.ID Then
                                                    ' IsGroupTest records that the slide grouped the
                                                    ' chart's table. It enables the scrolling step below
                                                    ' and is passed on to Runtime.Chart.
                                                    IsGroupTest = True
                                                    dt = GroupByDataTable(CWChart.DataConnectionID, dt, ST_SDC)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                'Scrolling Slide
                                If IsGroupTest = True Then
                                    ' When the slide has a master scrolling connection, the chart
                                    ' shows only the first ScrollStep rows of the grouped table.
                                    ' Example: a ScrollStep of 5 on a 12-row table keeps rows 1 to
                                    ' 5, minus any empty ones.
                                    Dim MasterScrollingConnection As SlideDataConnection = ST_Slide.MasterScrollingConnection
                                    If MasterScrollingConnection Is Nothing = False Then
                                        Dim MasterShape As PowerPoint.Shape = ST_Slide.MasterShape
                                        Dim StartRow As Double = 1

                                        'Scroll
                                        dt = ScrollingDataTable(dt, StartRow, MasterScrollingConnection.ScrollStep, 0, True)
                                    End If
                                End If
                                Dim RunChart As New Runtime.Chart(True, Shape, CWChart.DataConnectionID, CWChart.CopyColumnNameInFirstRow, CWChart.AdjustNumberOfRows, CWChart.AdjustNumberOfColumns, CWChart.SwitchRowsColumns, CWChart.StartFillingRowsAt, CWChart.StartFillingColumnsAt, CWChart.ActivateDataSheetWhenUpdating, CWChart.ManualDataSelection, dt, CWChart.PowerPointVersion, IsGroupTest)
                                ' The slide wrapper is handed over with the chart so the runtime
                                ' object can see the same slide settings used for grouping.
                                RunChart.SlideProperties = ST_Slide
                                If GeneratingSnapShotPresentation = False Then
                                    RunChart.Alive = True
                                Else
                                    RunChart.Alive = False 'But dont show live
                                End If
                                RunChart.Apply()
                            Case enumShapeType.Graph
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWGraph As New Design.Graph(Me.Presentation, Shape, "")
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWGraph.DataConnectionID)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If CWGraph.DataConnectionID = ST_SDC.ID Then
                                                    dt = GroupByDataTable(CWGraph.DataConnectionID, dt, ST_SDC)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                Dim RunGraph As New Runtime.Graph(True, Shape, CWGraph.DataConnectionID, CWGraph.CopyColumnNameInFirstRow, CWGraph.AdjustNumberOfRows, CWGraph.AdjustNumberOfColumns, CWGraph.SwitchRowsColumns, CWGraph.StartFillingRowsAt, CWGraph.StartFillingColumnsAt, dt, CWGraph.PowerPointVersion)
                                RunGraph.Apply()
                            Case enumShapeType.Image
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWImage As New Design.Image(Me.Presentation, Shape, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWImage.DataConnectionID)
                                If CWImage.IsShapeOnMaster = False Then
                                    Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                    If dt IsNot Nothing Then
                                        If dt.Rows.Count > 0 Then
                                            If ST_Slide.SlideDataConnections IsNot Nothing Then
                                                For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                    If CWImage.DataConnectionID = ST_SDC.ID Then
                                                        dt = GroupByDataTable(CWImage.DataConnectionID, dt, ST_SDC)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                                Dim runImage As New Runtime.Image(True, Me.Presentation.FullName, Shape, CWImage.DataConnectionID, CWImage.Column, CWImage.RowNumber, CWImage.ImageColumnContains, CWImage.ImageColumnContainsFolder, CWImage.ImageColumnContainsExtension, CWImage.ResizeAfterUpdate, dt, CWImage.PlayNotification, CWImage.NotificationSound)
                                runImage.Apply()
                            Case enumShapeType.WebsiteImage
                                Dim csc As New Runtime.SlideShowControl
                                Dim cwWebsiteImage As New Design.WebsiteImage(Me.Presentation, Shape, "")
                                ' Website images take no connection data; they are built only from
                                ' their own URL, size, timing and scripting settings and applied
                                ' with ApplyAsync.
                                Dim runWebsiteImage As New Runtime.WebsiteImage(True, Me.Presentation.FullName, Shape, cwWebsiteImage.URL, cwWebsiteImage.PictureFilename, cwWebsiteImage.FullSize, cwWebsiteImage.ImageWidth, cwWebsiteImage.ImageHeight, cwWebsiteImage.Timeout, cwWebsiteImage.Delay, cwWebsiteImage.EnableScripts, cwWebsiteImage.EnableJava, cwWebsiteImage.EnableActiveX, True, 0)
                                runWebsiteImage.ApplyAsync()

                            Case enumShapeType.Object
                                Dim csc As New Runtime.SlideShowControl
                                Dim cwObject As New Design.Object(Me.Presentation, Shape, "")
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, cwObject.DataConnectionID)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If cwObject.DataConnectionID = ST_SDC.ID Then dt = GroupByDataTable(cwObject.DataConnectionID, dt, ST_SDC)
                                            Next
                                        End If
                                    End If
                                End If

                                Dim runObject As New Runtime.Object(True, Me.Presentation.FullName, Shape, cwObject.DataConnectionID, cwObject.Column, cwObject.RowNumber, cwObject.ObjectColumnContains, cwObject.ObjectColumnContainsFolder, cwObject.ObjectColumnContainsExtension, dt)
                                runObject.Apply()
                            Case enumShapeType.Audio
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWAudio As New Design.Audio(Me.Presentation, Shape, "")
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWAudio.DataConnectionID)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If CWAudio.DataConnectionID = ST_SDC.ID Then
                                                    dt = GroupByDataTable(CWAudio.DataConnectionID, dt, ST_SDC)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                ' Audio shapes are applied through Runtime.Object, using the
                                ' audio's column, row and content-location settings in the same
                                ' argument positions that object shapes use.
                                Dim RunAudio As New Runtime.Object(True, Me.Presentation.FullName, Shape, CWAudio.DataConnectionID, CWAudio.Column, CWAudio.RowNumber, CWAudio.AudioColumnContains, CWAudio.AudioColumnContainsFolder, CWAudio.AudioColumnContainsExtension, dt)
                                RunAudio.Apply()
                            Case enumShapeType.Video
                                Dim csc As New Runtime.SlideShowControl
                                Dim CWVideo As New Design.Video(Me.Presentation, Shape, "")
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, CWVideo.DataConnectionID)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If CWVideo.DataConnectionID = ST_SDC.ID Then
                                                    dt = GroupByDataTable(CWVideo.DataConnectionID, dt, ST_SDC)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                ' Video shapes are applied through Runtime.Object in the same way,
                                ' using the video's own content-location settings.
                                Dim RunVideo As New Runtime.Object(True, Me.Presentation.FullName, Shape, CWVideo.DataConnectionID, CWVideo.Column, CWVideo.RowNumber, CWVideo.VideoColumnContains, CWVideo.VideoColumnContainsFolder, CWVideo.VideoColumnContainsExtension, dt)
                                RunVideo.Apply()
                            Case enumShapeType.Meter
                                Dim csc As New Runtime.SlideShowControl
                                Dim cwMeter As New Design.Meter(Me.Presentation, Shape, "")
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, cwMeter.DataConnectionID)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If cwMeter.DataConnectionID = ST_SDC.ID Then
                                                    dt = GroupByDataTable(cwMeter.DataConnectionID, dt, ST_SDC)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                Dim RunMeter As New Runtime.Meter(True, Me.Presentation.FullName, Shape, cwMeter.DataConnectionID, cwMeter.Column, cwMeter.RowNumber, cwMeter.MinimumValue, cwMeter.MaximumValue, cwMeter.MeterSetProperty, cwMeter.Multiplier, cwMeter.SetCaption, cwMeter.WidthMinimumValue, cwMeter.WidthMaximumValue, cwMeter.WidthMaximumSize, cwMeter.WidthSetCaption, cwMeter.HeightMinimumValue, cwMeter.HeightMaximumValue, cwMeter.HeightMaximumSize, cwMeter.HeightSetCaption, cwMeter.RotationMinimumValue, cwMeter.RotationMaximumValue, cwMeter.RotationMinimumRotation, cwMeter.RotationMaximumRotation, dt)
                                RunMeter.Apply()
                            Case enumShapeType.Pointer
                                Dim csc As New Runtime.SlideShowControl
                                Dim cwPointer As New Design.Pointer(Me.Presentation, Shape, "")
                                Dim ST_Slide As New Slide(Me.Presentation, Me.Slide.SlideIndex, "")
                                Dim dt As DataTable = Me.DataServer.GetData(Me.Presentation.FullName, cwPointer.DataConnectionID)
                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        If ST_Slide.SlideDataConnections IsNot Nothing Then
                                            For Each ST_SDC As SlideDataConnection In ST_Slide.SlideDataConnections
                                                If cwPointer.DataConnectionID = ST_SDC.ID Then
                                                    dt = GroupByDataTable(cwPointer.DataConnectionID, dt, ST_SDC)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                ' Pointers read two columns, one for X and one for Y, from the
                                ' same row, plus their scale, rotation, colour and caption
                                ' settings.
                                Dim runPointer As New Runtime.Pointer(True, Me.Presentation.FullName, Shape, cwPointer.DataConnectionID, cwPointer.ColumnX, cwPointer.ColumnY, cwPointer.RowNumber, cwPointer.ScaleX, cwPointer.ScaleY, cwPointer.Rotation, cwPointer.FontColor, cwPointer.FillColor, cwPointer.Caption, dt)
                                ' The pointer needs the presentation set before Apply, the same
                                ' step BlankOnSave_Set_shape takes before blanking.
                                runPointer.ActivePresentation = Me.Presentation
                                runPointer.Apply()
                            Case Else
                        End Select
                        ' Only a presentation that was saved before the update has its flag put
                        ' back; one that was already modified stays modified.
                        If rtSaved Then
                            If rtSaved <> Me.Presentation.Saved Then Me.Presentation.Saved = rtSaved
                        End If
                        ' Reached only after the update succeeded, which ends the retry loop.
                        KeepRefreshing = False
                    Catch ex As Exception
                        'This error handles the 'The application is busy. Choose Switch To to activate the busy application, or choose Cancel to try again later, when the application is no longer busy.' error
                        'RPC_E_SERVERCALL_RETRYLATER (0x8001010A)
                        If ex.Message.Contains("RPC_E_SERVERCALL_RETRYLATER") = True Then
                            'Try again
                        Else
                            ' Rethrowing leaves the retry loop, and the outer Catch logs the
                            ' message.
                            Throw ex
                        End If
                    End Try
                End While
            Catch ex As Exception
                LogMessageToFile("Error while updating shape: " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Returns a new table with the same columns, holding rows StartRow to StartRow + StepSize
        ''' - 1 counted from 1, and stops early at the end of the source. Example: StartRow 1 and
        ''' StepSize 5 on a 3-row table give 3 rows. With CleanUpEmptryRows True, empty rows are
        ''' then dropped through DataTableRemoveEmptyRows.
        ''' </summary>
        Private Function ScrollingDataTable(ByVal dt As DataTable, ByVal StartRow As Double, ByVal StepSize As Double, ByVal Offset As Double, ByVal CleanUpEmptryRows As Boolean) As DataTable
            ' Clone copies the schema only, so the rows have to be imported one by one.
            Dim ntd As DataTable = dt.Clone

            Dim i As Double
            For i = StartRow To (StartRow + (StepSize - 1))
                If i > dt.Rows.Count Then Exit For
                ' i - 1 turns the 1-based position into the 0-based index of the Rows collection,
                ' and ImportRow copies the row into the new table.
                ntd.ImportRow(dt.Rows(i - 1))
            Next

            If CleanUpEmptryRows = True Then
                ntd = DataTableRemoveEmptyRows(ntd)
            End If

            ' AcceptChanges marks the imported rows as unchanged, so the result carries no pending
            ' row states.
            ntd.AcceptChanges()

            Return ntd
        End Function
    End Class
End Class
