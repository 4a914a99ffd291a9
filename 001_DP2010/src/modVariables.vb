' Keeps module-wide state used across the add-in: tip flags for the session, flags for generation
' and autosave, the last find and replace text, chart processing state, and a queue of audio jobs.
' AudioQueueJob describes one queued item, either an audio file or a sentence to speak. Execute
' plays the item, and Wait pauses for a length that depends on which kind was set.
Imports Microsoft.Office.Core
Imports System.IO
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Threading
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports System.Drawing.Printing
Imports JSONExtensions
Public Module modVariables
    Public AudioQueue As Queue
    'queue of files and voice texts to be played sequentially

    Public DataPointActivatePresentation As PowerPoint.Presentation
    ''' <summary>
    ''' Each ShowTip flag is a plain field that starts True whenever the module is loaded; no saved
    ''' value is read here.
    ''' </summary>
    Public Instance_ShowTipSlideProperties As Boolean = True
    Public Instance_ShowTipConnectionsList As Boolean = True
    Public Instance_ShowTipConnectionsRefresh As Boolean = True
    Public Instance_ShowTipPresentationProperties As Boolean = True
    Public Instance_ShowTipSnapShotGeneration As Boolean = True
    Public Instance_ShowTipSlideScrolling As Boolean = True
    Public Instance_ShowTipShapeTextbox As Boolean = True
    Public Instance_ShowTipShapeTable As Boolean = True
    Public Instance_ShowTipShapeTableRangeSelection As Boolean = True
    Public Instance_ShowTipShapeChart As Boolean = True
    Public Instance_ShowTipShapeGraph As Boolean = True
    Public Instance_ShowTipShapeClock As Boolean = True
    Public Instance_ShowTipShapePicture As Boolean = True
    Public Instance_ShowTipShapeWebsitePicture As Boolean = True
    Public Instance_ShowTipShapeObject As Boolean = True
    Public Instance_ShowTipShapeMeter As Boolean = True
    Public Instance_ShowTipShapePointer As Boolean = True
    Public Instance_ShowTipShapeAudio As Boolean = True
    Public Instance_ShowTipShapeVideo As Boolean = True
    Public Instance_ShowTipShapeClear As Boolean = True
    Public GeneratingSnapShotPresentation As Boolean = False
    Public GeneratorActive As Boolean = False
    Public SlideShowAutoSaving As Boolean = False
    Public FrmCopyDataPointInformation As Copy = New Copy
    Public ReplaceConnectionsLastFind As String = ""
    Public ReplaceConnectionsLastReplaceBy As String = ""
    Public LastUsedDataConnectionID As Double = -1
    ''' <summary>
    ''' Declared without a type, so it holds an Object. Its value is a DateTime one hour after the
    ''' module's fields are first initialised.
    ''' </summary>
    Public DataCache_NextCleanup = Now.AddMinutes(60)
    Public ChartProcessingBusy As Boolean = False   'we can only process 1 chart at a time.. 
    ''' <summary>
    ''' This is the one-based Visual Basic Collection, not a generic list.
    ''' </summary>
    Public ChartProcessingList As Collection = New Collection
    ''' <summary>
    ''' One entry for AudioQueue. Calling AddAudioFile or SayText decides which kind of job it is.
    ''' </summary>
    Public Class AudioQueueJob
        Dim _playAudio As Boolean
        Dim _audiofile As String
        Dim _SayText As Boolean
        Dim _SayVoiceName As String
        Dim _SayTextstring As String
        Dim _SaySayValue As Boolean
        Dim _SaySayValueItself As String
        Dim _SayPrefix As String
        Dim _SaySuffix As String
        ''' <summary>
        ''' Pause in milliseconds. It stays 0 until a setter chooses 100 for a file or 2000 for
        ''' speech.
        ''' </summary>
        Dim _PauzeTime As Double = 0
        Public Sub Wait()
            ' Thread.Sleep gets the Double converted to whole milliseconds and blocks the calling
            ' thread for that time.
            System.Threading.Thread.Sleep(_PauzeTime)
        End Sub
        Public Sub AddAudioFile(filename As String)
            _playAudio = True
            _PauzeTime = 100
            _audiofile = filename

        End Sub
        Public Sub SayText(voicename As String, text As String, sayvalue As Boolean, sayvalueitself As String, prefix As String, suffix As String)
            _SayText = True
            _PauzeTime = 2000
            _SayVoiceName = voicename
            _SayTextstring = text
            _SaySayValue = sayvalue
            _SaySayValueItself = sayvalueitself
            _SayPrefix = prefix
            _SaySuffix = suffix

        End Sub
        ''' <summary>
        ''' If both setters were called, the file takes precedence. A Nothing or missing file plays
        ''' nothing, and WaitToComplete blocks until playback ends. Any exception from playing or
        ''' speaking is caught and discarded.
        ''' </summary>
        Public Sub Execute()
            Try
                If _playAudio Then
                    If _audiofile IsNot Nothing Then
                        If File.Exists(_audiofile) Then
                            LogMessageToFile("Playing audio file: " & _audiofile)
                            My.Computer.Audio.Play(_audiofile, AudioPlayMode.WaitToComplete)
                        End If
                    End If
                ElseIf _SayText Then
                    SaySentence(_SayVoiceName, _SayTextstring, _SaySayValue, _SaySayValueItself, _SayPrefix, _SaySuffix)
                End If
            Catch ex As Exception

            End Try

        End Sub


    End Class
End Module
