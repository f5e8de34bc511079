' Holds one row-coloring rule for the DataGridView log target. Each rule pairs an NLog condition
' with a font color, a background color and a font style. The condition text is parsed once, when
' it is assigned. CheckCondition then evaluates it for each log event. The target walks its rule
' lists in order and takes the first rule whose check passes.
Imports System.ComponentModel
Imports NLog
Imports NLog.Conditions
Imports NLog.Config

''' <summary>
''' A rule that gives the rows of matching log events their colors and font style.
''' </summary>
Public Class DataGridViewRowColoringRule
    Private _condition As ConditionExpression = Nothing
    Private _fontColor As String = "Empty"
    Private _backColor As String = "Empty"
    Private _style As FontStyle

    ''' <summary>
    ''' Has no condition, so CheckCondition always returns True for it, and the target falls back to
    ''' it when nothing else matches. Its "Empty" colors are the marker that GetColorFromString maps
    ''' to the caller's default color.
    ''' </summary>
    Public Shared ReadOnly [Default] As DataGridViewRowColoringRule = New DataGridViewRowColoringRule(Nothing, "Empty", "Empty")

    <RequiredParameter()> _
    Public Property Condition() As String
        Get
            If _condition Is Nothing Then Return Nothing Else Return _condition.ToString()
        End Get
        Set(ByVal value As String)
            ' The text is parsed on assignment, so a malformed expression fails here rather than
            ' at logging time. Nothing clears the condition, which makes the rule match every
            ' event.
            If value IsNot Nothing Then _condition = ConditionParser.ParseExpression(value) Else _condition = Nothing
        End Set
    End Property

    <DefaultValue("Empty")> _
    Public Property FontColor() As String
        Get
            Return _fontColor
        End Get
        Set(ByVal value As String)
            _fontColor = value
        End Set
    End Property

    <DefaultValue("Empty")> _
    Public Property BackgroundColor() As String
        Get
            Return _backColor
        End Get
        Set(ByVal value As String)
            _backColor = value
        End Set
    End Property

    Public Property Style() As FontStyle
        Get
            Return _style
        End Get
        Set(ByVal value As FontStyle)
            _style = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal condition As String, ByVal fontColor As String, ByVal backColor As String, ByVal fontStyle As FontStyle)
        Me.Condition = condition
        Me.FontColor = fontColor
        BackgroundColor = backColor
        Style = fontStyle
    End Sub

    Public Sub New(ByVal condition As String, ByVal fontColor As String, ByVal backColor As String)
        Me.Condition = condition
        Me.FontColor = fontColor
        BackgroundColor = backColor
        Style = FontStyle.Regular
    End Sub

    Public Function CheckCondition(ByVal logEvent As LogEventInfo) As Boolean
        ' Evaluate returns an Object, and only a Boolean True counts as a match. Any other result,
        ' including Nothing, fails the check.
        If _condition Is Nothing Then Return True Else Return True.Equals(_condition.Evaluate(logEvent))
    End Function
End Class
