Imports System.Threading

Namespace Runtime
Partial Public Class Meter

    ''' <summary>
    ''' Turns any angle into 0 up to (not including) 360 degrees, so -30 gives 330 and 400 gives
    ''' 40.
    ''' </summary>
    Private Shared Function ConvertTo360(ByVal Angle As Double) As Double
        Angle = Angle Mod 360
        If Angle < 0 Then Angle += 360
        Return Angle
    End Function

    Partial Friend Class MeterUpdater

        Private Const ccSteps As Integer = 20
        Private Const ccStepTime As Integer = 25

        ''' <summary>
        ''' Runs on its own thread: moves the meter shape from LastValue to PropertyValue in
        ''' ccSteps even steps, so the needle or bar glides instead of jumping. A rotation follows
        ''' the meter's sweep from MinimumRotation, also when that sweep passes 0 degrees. A bar
        ''' keeps its base at ZeroHeight while it grows. The caption gets the value at the end.
        ''' Aborting the thread stops the move where it is.
        ''' </summary>
        Friend Sub Start()
            Try
                Dim FromValue As Double = LastValue
                Dim ToValue As Double = PropertyValue
                If SetProperty = DP2010.Design.Meter.enumMeterSetProperty.Rotation Then
                    FromValue = ConvertTo360(LastValue - MinimumRotation)
                    ToValue = ConvertTo360(PropertyValue - MinimumRotation)
                End If

                For i As Integer = 1 To ccSteps
                    Dim Value As Double = FromValue + (ToValue - FromValue) * i / ccSteps
                    Select Case SetProperty
                        Case DP2010.Design.Meter.enumMeterSetProperty.Rotation
                            Shape.Rotation = CSng(ConvertTo360(MinimumRotation + Value))
                        Case DP2010.Design.Meter.enumMeterSetProperty.Height
                            Shape.Height = CSng(Value)
                            Shape.Top = CSng(ZeroHeight - Value)
                        Case DP2010.Design.Meter.enumMeterSetProperty.Width
                            Shape.Width = CSng(Value)
                        Case Else
                            Exit Sub
                    End Select
                    If i < ccSteps Then Thread.Sleep(ccStepTime)
                Next

                If SetCaption AndAlso Shape.HasTextFrame Then
                    Shape.TextFrame.TextRange.Text = CStr(NumericValue)
                End If
            Catch ex As ThreadAbortException
            Catch ex As Exception
                LogMessageToFile("Meter update of " & Shape.Name & " failed: " & ex.Message)
            End Try
        End Sub

    End Class

End Class
End Namespace
