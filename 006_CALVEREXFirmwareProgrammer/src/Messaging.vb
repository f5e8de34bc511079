''' <summary>
''' Holds a color plus optional font overrides. In GetFont, a Nothing family, a size of 0 and a
''' style never set explicitly all mean "take it from the prototype font".
''' </summary>
Public Class MessageType
    Implements IMessageType

    Protected _font As Font
    Protected _family As FontFamily
    Protected _size As Single
    Protected _style As FontStyle
    Protected _isStyleExplicit As Boolean
    Protected _color As Color

    Public Sub New(ByVal prototype As MessageType)
        Me._color = prototype.Color
        If prototype.Font IsNot Nothing Then
            ' Font(Font, FontStyle) creates a new Font, so the copy does not hold the prototype's
            ' instance. The family lives only in that font, and _family stays Nothing.
            Me._font = New Font(prototype.Font, prototype.Style)
            Me._size = prototype.Size
        End If
        Me._style = prototype.Style
        Me._isStyleExplicit = prototype._isStyleExplicit
    End Sub

    Public Sub New(ByVal color As Color, ByVal fontPrototype As Font)
        _color = color
        _font = New Font(fontPrototype, fontPrototype.Style)
        _family = fontPrototype.FontFamily
        _size = fontPrototype.Size
        _style = fontPrototype.Style
        ' Marking the style explicit makes GetFont keep this style over the prototype's.
        _isStyleExplicit = True
    End Sub

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal size As Single, ByVal style As FontStyle)
        _color = color
        _font = New Font(family, size, style)
        _family = family
        _size = size
        _style = style
        _isStyleExplicit = True
    End Sub

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal style As FontStyle)
        _color = color
        _font = Nothing
        _family = family
        _style = style
        _isStyleExplicit = True
    End Sub

    ''' <summary>
    ''' Size and style stay unset here and follow the prototype font in GetFont.
    ''' </summary>
    Public Sub New(ByVal color As Color, ByVal family As FontFamily)
        _color = color
        _font = Nothing
        _family = family
    End Sub

    Public Sub New(ByVal color As Color, ByVal style As FontStyle)
        _color = color
        _font = Nothing
        _style = style
        _isStyleExplicit = True
    End Sub

    ''' <summary>
    ''' Only the color is fixed, and the whole font follows the prototype.
    ''' </summary>
    Public Sub New(ByVal color As Color)
        _color = color
        _font = Nothing
    End Sub

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property accessor for Font
    ''' </summary>
    ''' <value>A Font value</value>
    ''' <remarks>Member properties FontFamily, FontSize, and FontStyle are invalidated
    ''' by setting this property.</remarks>
    '''-------------------------------------------------------------------------------
    Public Overridable Property Font() As Font Implements IMessageType.Font
        Get
            Return _font
        End Get
        Set(value As Font)
            _font = value
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property accessor for Font Family
    ''' </summary>
    ''' <value>A Font Family value</value>
    ''' <remarks>If this property is set, the correct value is given
    ''' even if the member variables _size or _style have been set.
    ''' Likewise, if _size or _style is set after setting this value, this
    ''' value is correct.
    '''</remarks>
    '''-------------------------------------------------------------------------------
    Public Overridable Property Family() As FontFamily Implements IMessageType.Family
        Get
            Return _family
        End Get
        Set(newFamily As FontFamily)
            ' keep a consistent value in the font variable
            If _font IsNot Nothing Then
                ' The font is rebuilt because Font objects are immutable. The size and style of
                ' the current font are kept.
                _font = New Font(newFamily,
                                 Me.Font.Size,
                                 _font.Style)
            End If
            _family = newFamily
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property accessor for Size
    ''' </summary>
    ''' <value>A Size value</value>
    ''' <remarks>If this property is set, the correct value is given
    ''' even if the _family or _style members is set after setting this value.
    ''' Likewise, if _family or _style is set after setting this value, this
    ''' value is correct.
    '''</remarks>
    '''-------------------------------------------------------------------------------
    Public Overridable Property Size() As Single Implements IMessageType.Size
        Get
            Return _size
        End Get
        Set(newSize As Single)
            ' keep a consistent value in the font variable
            If _font IsNot Nothing Then
                _font = New Font(_font.FontFamily,
                                 newSize,
                                 _font.Style)
            End If
            _size = newSize
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property accessor for Style
    ''' </summary>
    ''' <value>A FontStyle value</value>
    ''' <remarks>If this property is set, the correct value is given
    ''' even if the _family or _size members is set after setting this value.
    ''' Likewise, if _family or _size is set after setting this value, this
    ''' value is correct.
    '''</remarks>
    '''-------------------------------------------------------------------------------
    Public Overridable Property Style() As FontStyle Implements IMessageType.Style
        Get
            Return _style
        End Get
        Set(newStyle As FontStyle)
            ' keep a consistent value in the font variable
            If _font IsNot Nothing Then
                _font = New Font(_font.FontFamily,
                                 _font.Size,
                                 newStyle)
            End If
            _style = newStyle
            ' Once this is set, GetFont uses this style even when it is Regular, the zero value.
            _isStyleExplicit = True
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property accessor for Color
    ''' </summary>
    ''' <value>A Color value</value>
    '''-------------------------------------------------------------------------------
    Public Overridable Property Color() As Color Implements IMessageType.Color
        Get
            Return _color
        End Get
        Set(ByVal newColor As Color)
            _color = newColor
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Set the message Font, optionally forcing a respecification of the
    ''' FontFamily, Size, and Style.
    ''' </summary>
    ''' <param name="fontPrototype">Prototype font containing family, size, and style information</param>
    ''' <param name="forceAttributes">Whether to respecify Family, Size, and Style of the Font value</param>
    ''' <remarks>In particular, setting Font with forceAttributes = true will cause the FontStyle of the
    '''message font to match the Style after this call.  Typically, Style will only have the FontStyle of the
    '''font supplied via fontPrototype.  By way of this function call, however, both Style and Font.Style
    '''reflect the Style value supplied by the caller.
    '''</remarks>
    '''-------------------------------------------------------------------------------
    Public Overridable Sub SetFont(ByVal fontPrototype As Font, Optional ByVal forceAttributes As Boolean = False) Implements IMessageType.SetFont
        ' Clearing the font makes DisplayBox derive a new one from its box font on the next
        ' display with custom fonts.
        If fontPrototype Is Nothing Then
            _font = Nothing
        Else
            _font = GetFont(fontPrototype, forceAttributes)
        End If
    End Sub

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Get a Font built from the font prototype and the FontFamily, Size, and Style
    ''' of this message type, optionally taking all attributes from the prototype.
    ''' </summary>
    ''' <param name="fontPrototype">Prototype font containing family, size, and style information</param>
    ''' <param name="forceAttributes">Whether to take Family, Size, and Style from the prototype</param>
    '''-------------------------------------------------------------------------------
    Public Overridable Function GetFont(ByVal fontPrototype As Font, Optional ByVal forceAttributes As Boolean = False) As Font
        ' For example, MessageType(Color.Red, FontStyle.Bold) with a 9 pt Consolas Regular
        ' prototype gives 9 pt Consolas Bold. With forceAttributes it gives 9 pt Consolas Regular.
        Dim newFamily As FontFamily
        Dim newSize As Single
        Dim newStyle As FontStyle
        If forceAttributes Then
            newFamily = fontPrototype.FontFamily
            newSize = fontPrototype.Size
            newStyle = fontPrototype.Style
        Else
            newFamily = If(_family Is Nothing, fontPrototype.FontFamily, _family)
            ' Comparing a Single with Nothing tests for 0, so a size of 0 counts as unset.
            newSize = If(_size = Nothing, fontPrototype.Size, _size)
            newStyle = If(Not _isStyleExplicit, fontPrototype.Style, _style)
        End If

        Return New Font(newFamily, newSize, newStyle)
    End Function
End Class

''' <summary>
''' When Echo is False, DisplayBox drops text of this type from both the box and the console and
''' does not switch formatting to it.
''' </summary>
Public Class EchoableMessage
    Inherits MessageType
    Implements IEchoableMessage

    Private _echo As Boolean

    Public Sub New(ByVal color As Color, ByVal fontPrototype As Font, ByVal echo As Boolean)
        MyBase.New(color, fontPrototype)
        _echo = echo
    End Sub

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal emsize As Single, ByVal style As FontStyle, ByVal echo As Boolean)
        MyBase.New(color, family, emsize, style)
        _echo = echo
    End Sub

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal style As FontStyle, ByVal echo As Boolean)
        MyBase.New(color, family, style)
        _echo = echo
    End Sub

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal echo As Boolean)
        MyBase.New(color, family)
        _echo = echo
    End Sub

    Public Sub New(ByVal color As Color, ByVal style As FontStyle, ByVal echo As Boolean)
        MyBase.New(color, style)
        _echo = echo
    End Sub

    Public Sub New(ByVal color As Color, ByVal echo As Boolean)
        MyBase.New(color)
        _echo = echo
    End Sub


    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property accessors for Echo
    ''' </summary>
    ''' <value>Echo</value>
    '''-------------------------------------------------------------------------------
    Public Property Echo() As Boolean Implements IEchoableMessage.Echo
        Get
            Return _echo
        End Get
        Set(ByVal newEcho As Boolean)
            _echo = newEcho
        End Set
    End Property
End Class

''' <summary>
''' The given style is always applied, even Regular, while family and size follow the prototype
''' font.
''' </summary>
Public Class NormalMessage
    Inherits MessageType

    Public Sub New(ByVal color As Color, ByVal style As FontStyle)
        MyBase.New(color, style)
    End Sub
End Class

Public Class SuccessMessage
    Inherits MessageType

    Public Sub New(ByVal color As Color, ByVal style As FontStyle)
        MyBase.New(color, style)
    End Sub
End Class

Public Class HelpMessage
    Inherits MessageType

    Public Sub New(ByVal color As Color)
        MyBase.New(color)
    End Sub
End Class

Public Class WarningMessage
    Inherits MessageType

    Public Sub New(ByVal color As Color, ByVal style As FontStyle)
        MyBase.New(color, style)
    End Sub
End Class

Public Class ErrorMessage
    Inherits MessageType

    Public Sub New(ByVal color As Color, ByVal style As FontStyle)
        MyBase.New(color, style)
    End Sub
End Class

''' <summary>
''' Only the family is fixed here, and size and style follow the prototype font in GetFont.
''' </summary>
Public Class IncomingMessage
    Inherits EchoableMessage

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal echo As Boolean)
        MyBase.New(color, family, echo)
    End Sub
End Class

Public Class OutgoingMessage
    Inherits EchoableMessage

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal echo As Boolean)
        MyBase.New(color, family, echo)
    End Sub
End Class

Public Class ProgrammedOkMessage
    Inherits EchoableMessage

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal echo As Boolean)
        MyBase.New(color, family, echo)
    End Sub
End Class

Public Class ProgramErrorMessage
    Inherits EchoableMessage

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal echo As Boolean)
        MyBase.New(color, family, echo)
    End Sub
End Class

Public Class ProgramWarningMessage
    Inherits EchoableMessage

    Public Sub New(ByVal color As Color, ByVal family As FontFamily, ByVal echo As Boolean)
        MyBase.New(color, family, echo)
    End Sub
End Class
