' Describes a formatting rule: a condition on a data column, given as a comparison code and a
' value, plus an action that can set the fore color, back color and visibility. A rule is saved as
' one string with a line feed between fields by TagString and read back by the string constructor,
' so the two must list the same twelve fields in the same order. RuleDataType sorts a column's
' .NET type into a category, and the category picks which of the comparison enums applies to that
' column.
#If osPowerPointADDIN Then
Imports Microsoft.Office.Interop.PowerPoint
#Else
Imports PresentationPoint.Library.Shared
Imports PresentationPoint.Library.Windows
#End If

Namespace Design
    <Serializable()> Public Class Rule
        Private _Enabled As Boolean
        Private _Otherwise As Boolean
        Private _Name As String
        Private _Condition As Condition
        Private _Action As Action


        Public Sub New()
            _Condition = New Condition
            _Action = New Action
        End Sub
        ''' <summary>
        ''' Reads the fields in the order TagString writes them. An empty tag leaves the defaults in
        ''' place, and a tag with fewer than twelve lines throws. The rule name must not contain a
        ''' line feed, or every later field shifts. Condition.Value comes back as a string whatever
        ''' type it had when saved.
        ''' </summary>
        Public Sub New(ByVal Tag As String)
            _Condition = New Condition
            _Action = New Action
            If Tag.Length > 0 Then
                Dim ary As String() = Split(Tag, vbLf)
                Dim a As Integer = -1
                a = a + 1 : _Name = ary(a)
                a = a + 1 : _Enabled = CBool(ary(a))
                a = a + 1 : _Otherwise = CBool(ary(a))
                a = a + 1 : _Condition.Column = ary(a)
                a = a + 1 : _Condition.Comparison = CInt(ary(a))
                a = a + 1 : _Condition.Value = ary(a)
                a = a + 1 : _Action.SetForeColor = CBool(ary(a))
                a = a + 1 : _Action.ForeColor = CInt(ary(a))
                a = a + 1 : _Action.SetBackColor = CBool(ary(a))
                a = a + 1 : _Action.BackColor = CInt(ary(a))
                a = a + 1 : _Action.SetVisibility = CBool(ary(a))
                a = a + 1 : _Action.Visible = CBool(ary(a))
            End If
        End Sub
        ''' <summary>
        ''' Name, Enabled and Otherwise keep their defaults (Nothing, False, False). The given
        ''' objects are stored by reference, not copied.
        ''' </summary>
        Public Sub New(ByVal Condition As Condition, ByVal Action As Action)
            _Condition = Condition
            _Action = Action
        End Sub

        ''' <summary>
        ''' CInt(True) is -1, so flags are written as -1 or 0, which CBool reads back as True or
        ''' False, and Visible is written as "True" or "False". The trailing line feed makes Split
        ''' return thirteen parts, of which the parser reads twelve.
        ''' </summary>
        Public Function TagString() As String
            Dim str As String = ""
            str = _Name & vbLf & CInt(_Enabled) & vbLf & CInt(_Otherwise) & vbLf
            str = str & _Condition.Column & vbLf & _Condition.Comparison & vbLf & _Condition.Value & vbLf
            str = str & CInt(_Action.SetForeColor) & vbLf & _Action.ForeColor & vbLf
            str = str & CInt(_Action.SetBackColor) & vbLf & _Action.BackColor & vbLf
            str = str & CInt(_Action.SetVisibility) & vbLf & _Action.Visible & vbLf
            Return str
        End Function
#If Not TEMPNAME Then
        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property
        Public Property Otherwise As Boolean
            Get
                Return _Otherwise
            End Get
            Set(value As Boolean)
                _Otherwise = value
            End Set
        End Property
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property
        Public Enum enumRuleDataType
            Unknown
            Numeric
            [String]
            [Boolean]
            [Date]
        End Enum
        ''' <summary>
        ''' These comparison enums start at IsEmpty = 0 and follow the order of their members;
        ''' Condition.Comparison holds one of these integer codes.
        ''' </summary>
        Public Enum enumNumberComparison
            IsEmpty
            Equals
            LessThan
            GreaterThan
            LessThanOrEqual
            GreaterThanOrEqual
        End Enum
        Public Enum enumStringComparison
            IsEmpty
            Equals
            Contains
            StartsWith
            EndsWith
        End Enum
        Public Enum enumDateComparison
            IsEmpty
            Equals
            LessThan
            GreaterThan
            LessThanOrEqual
            GreaterThanOrEqual
        End Enum
        Public Enum enumBooleanComparison
            IsEmpty
            Equals
        End Enum
        ''' <summary>
        ''' Maps signed integers, Byte, Single, Double and Decimal to Numeric. Any other type,
        ''' including unsigned integers, SByte and Char, gives Unknown.
        ''' </summary>
        Public Function RuleDataType(col As DataColumn) As enumRuleDataType
            Select Case System.Type.GetTypeCode(col.DataType)
                Case TypeCode.Single
                    Return enumRuleDataType.Numeric
                Case TypeCode.Double
                    Return enumRuleDataType.Numeric
                Case TypeCode.Decimal
                    Return enumRuleDataType.Numeric
                Case TypeCode.Byte
                    Return enumRuleDataType.Numeric
                Case TypeCode.Int16
                    Return enumRuleDataType.Numeric
                Case TypeCode.Int32
                    Return enumRuleDataType.Numeric
                Case TypeCode.Int64
                    Return enumRuleDataType.Numeric
                Case TypeCode.Boolean
                    Return enumRuleDataType.Boolean
                Case TypeCode.DateTime
                    Return enumRuleDataType.Date
                Case TypeCode.String
                    Return enumRuleDataType.String
                Case Else
                    Return enumRuleDataType.Unknown
            End Select
        End Function
        Public Property RuleCondition As Condition
            Get
                Return _Condition
            End Get
            Set(value As Condition)
                _Condition = value
            End Set
        End Property
        Public Property RuleAction As Action
            Get
                Return _Action
            End Get
            Set(value As Action)
                _Action = value
            End Set
        End Property
#End If
        ''' <summary>
        ''' The comparison codes the runtime rules test (Runtime.Rules): counted from 1 in the order
        ''' of the list, with the empty test last, as the string codes 1 to 5 there are.
        ''' </summary>
        Public Enum enumRuleComparison
            Equals = 1
            LessThan = 2
            GreaterThan = 3
            LessThanOrEqualTo = 4
            GreaterThanOrEqualTo = 5
            IsNull = 6
        End Enum

        <Serializable()> Public Class Condition
            Public Column As String
            Public Comparison As Integer
            Public Value As Object
        End Class
        ''' <summary>
        ''' A new Action changes nothing: every Set flag is False. The default colors are -1 and
        ''' Visible is True, and these are used only when the matching flag is set.
        ''' </summary>
        <Serializable()> Public Class Action
            Public Sub New()

            End Sub

            Public SetBackColor As Boolean
            Public SetForeColor As Boolean
            Public SetVisibility As Boolean
            Public BackColor As Integer = -1
            Public ForeColor As Integer = -1
            Public Visible As Boolean = True
        End Class
    End Class
End Namespace
