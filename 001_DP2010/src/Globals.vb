' Keeps shared, process-wide references to the add-in object, the Office tools factory and the
' ribbon collection. DataPoint and Factory can each be set only once: the first assignment stores
' the value, and any later assignment throws NotSupportedException, even if it passes the same
' object. Ribbons is built from the factory on first read, so Factory must be set before then.
<System.Diagnostics.DebuggerNonUserCode()>
<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")>
Partial Friend NotInheritable Class Globals

    Private Shared _factory As Microsoft.Office.Tools.Factory
    Private Shared _DataPoint As DataPoint
    Private Shared _ThisRibbonCollection As ThisRibbonCollection

    Private Sub New()
        MyBase.New()
    End Sub

    Friend Shared Property DataPoint() As DataPoint
        Get
            Return _DataPoint
        End Get
        Set(value As DataPoint)
            If (_DataPoint Is Nothing) Then
                _DataPoint = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared Property Factory() As Microsoft.Office.Tools.Factory
        Get
            Return _factory
        End Get
        Set(value As Microsoft.Office.Tools.Factory)
            If (_factory Is Nothing) Then
                _factory = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            If (_ThisRibbonCollection Is Nothing) Then
                ' Reads _factory directly, so if Factory was never assigned this line throws a
                ' NullReferenceException.
                _ThisRibbonCollection = New ThisRibbonCollection(_factory.GetRibbonFactory())
            End If
            Return _ThisRibbonCollection
        End Get
    End Property
End Class
