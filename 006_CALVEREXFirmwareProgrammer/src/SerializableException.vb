' Defines an exception that records its own call stack when it is constructed, drops the leading
' lines of that trace, and carries the text and several descriptive fields through .NET
' serialization. Each public constructor ends by calling GetStack, which reads
' Environment.StackTrace and hands it to SuppressFrames for trimming. The StackTrace override
' returns this recorded text, not the trace of the place the exception is thrown. The
' serialization constructor and GetObjectData read and write the same named values, so a field
' added to one must be added to the other.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class SerializableException
    Inherits Exception

    #Region "Constants"

    ''' <summary>
    ''' Default number of leading lines of the captured trace that SuppressFrames discards. Callers
    ''' that need a different depth use the constructor that takes frameOffset.
    ''' </summary>
    Private Const FRAMEOFFSET As Integer = 2

    #End Region


    #Region "Members"

    ''' <summary>
    ''' Both values are taken when the instance is built, not when it is thrown. The serialization
    ''' constructor overwrites them with the stored values.
    ''' </summary>
    Protected _dateTime As DateTime = DateTime.Now
    Protected _machineName As String = System.Environment.MachineName
    Protected _exceptionType As String = ""
    Private _exceptionDescription As String = ""
    ''' <summary>
    ''' Stays Nothing when Environment.StackTrace is Nothing, and the StackTrace property then
    ''' returns Nothing.
    ''' </summary>
    Protected _stackTrace As String = Nothing
    Protected _assemblyName As String = ""
    Protected _messageName As String = ""
    Protected _messageId As String = ""
    ''' <summary>
    ''' A separate Hashtable field. It is not the inherited Exception.Data collection.
    ''' </summary>
    Protected _data As Hashtable = Nothing
    Protected _source As String = ""

    #End Region


    #Region "Properties"

    Public Overrides ReadOnly Property StackTrace As String
        Get
            Return _stackTrace
        End Get
    End Property

    #End Region


    #Region "Constructors"

    Public Sub New()
        MyBase.new()
        GetStack(FRAMEOFFSET)
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.new(message)
        GetStack(FRAMEOFFSET)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.new(message, innerException)
        GetStack(FRAMEOFFSET)
    End Sub

    ''' <summary>
    ''' Lets the caller choose how many leading trace lines are dropped instead of FRAMEOFFSET.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal frameOffset As Integer)
        MyBase.new(message, innerException)
        GetStack(frameOffset)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal messageName As String, ByVal mqMessageId As String)
        MyBase.new(message, innerException)
        _messageId = mqMessageId
        _messageName = messageName
        GetStack(FRAMEOFFSET)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal messageName As String, ByVal mqMessageId As String, ByVal source As String)
        MyBase.new(message, innerException)
        _messageId = mqMessageId
        _messageName = messageName
        ' An empty source keeps the default. Because Equals is called on it, source must not be
        ' Nothing. This sets the private _source field, not the inherited Source property.
        _source = If(source.Equals(""), _source, source)
        GetStack(FRAMEOFFSET)
    End Sub

    #End Region


    #Region "Methods"

    Private Sub SuppressFrames(ByVal frameOffset As Integer)
        'Suppress stack frames on top of exception alert log as well
        Dim callStack As String = _stackTrace
        ' Splits on line feed only, and the carriage returns left on each piece are removed below.
        ' Example: frameOffset 2 on a five-line trace keeps lines three to five.
        Dim lines As String() = callStack.Split(New Char() {ControlChars.Lf})
        Dim stackTraceBuilder As New Text.StringBuilder
        For idx As Integer = 0 To lines.Length - 1
            ' An offset of zero or less keeps every line. An offset at or above the line count
            ' leaves an empty string.
            If idx < frameOffset Then
                Continue For
            End If
            ' AppendLine ends every kept line with Environment.NewLine, so the result always ends
            ' with a line break.
            stackTraceBuilder.AppendLine(lines(idx).Replace(ControlChars.Cr, ""))
        Next
        _stackTrace = stackTraceBuilder.ToString
    End Sub

    ''' <summary>
    ''' Public, so a caller can record the stack again later, which replaces the trace taken at
    ''' construction. The lines then dropped are counted from that caller's frames.
    ''' </summary>
    Public Sub GetStack(ByVal frameOffset As Integer)
        If System.Environment.StackTrace Is Nothing Then Exit Sub
        _stackTrace = System.Environment.StackTrace
        SuppressFrames(frameOffset)

    End Sub

    #End Region


    #Region "Methods - serialization related"

    ''' <summary>
    ''' Restores the values GetObjectData stores, under the same names. The stack text comes back
    ''' already trimmed, so GetStack is not called here.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        _dateTime = info.GetDateTime("_dateTime")
        _machineName = info.GetString("_machineName")
        _stackTrace = info.GetString("_stackTrace")
        _exceptionType = info.GetString("_exceptionType")
        _assemblyName = info.GetString("_assemblyName")
        _messageName = info.GetString("_messageName")
        _messageId = info.GetString("_messageId")
        _exceptionDescription = info.GetString("_exceptionDescription")
        _data = DirectCast(info.GetValue("_data", Type.GetType("System.Collections.Hashtable")), System.Collections.Hashtable)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        info.AddValue("_dateTime", _dateTime)
        info.AddValue("_machineName", _machineName)
        info.AddValue("_stackTrace", _stackTrace)
        info.AddValue("_exceptionType", _exceptionType)
        info.AddValue("_assemblyName", _assemblyName)
        info.AddValue("_messageName", _messageName)
        info.AddValue("_messageId", _messageId)
        info.AddValue("_exceptionDescription", _exceptionDescription)
        info.AddValue("_data", _data, Type.GetType("System.Collections.Hashtable"))
        ' The base class adds its own entries after the custom fields. The names used here must
        ' not clash with the ones the base Exception writes.
        MyBase.GetObjectData(info, context)
    End Sub

    #End Region

End Class
