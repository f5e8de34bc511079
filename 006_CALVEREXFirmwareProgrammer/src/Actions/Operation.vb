' Represents one tracked step whose outcome starts as Pending and becomes Success or the user's
' Abort/Retry/Ignore choice. Every constructor goes through Initialize, which takes a key from
' OperationManager, records the calling method's signature from the stack, and registers the
' instance with OperationManager. On failure, ShowAbortRetryIgnore prompts the user and turns
' Abort into an AbortRetryIgnoreOperationException, which RetryAbortOperation catches.
Imports System.Diagnostics, System.Text
Imports System.Windows.Forms
Imports System.Xml.Serialization

Namespace Actions
<Serializable()> _
Public Class Operation
    Private _managerName As String
    Private _key As String
    Private _caption As String
    Private _result As OperationResult = OperationResult.Pending
    Private _method As String

    ''' <summary>
    ''' The setter does nothing. XmlSerializer writes only properties with a public setter, so this
    ''' keeps Key and Method in the output while ignoring any values read back.
    ''' </summary>
    <XmlElementAttribute("Item")> _
    Public Property Key As String
        Get
            Return _key
        End Get
        Set(ByVal value As String)
            ' Empty
        End Set
    End Property

    Public Property Caption As String
        Get
            Return _caption
        End Get
        Set(ByVal value As String)
            _caption = value
        End Set
    End Property

    Public Property Result As OperationResult
        Get
            Return _result
        End Get
        Set(ByVal value As OperationResult)
            _result = value
        End Set
    End Property

    <XmlElementAttribute("Code reference")> _
    Public Property Method As String
        Get
            Return _method
        End Get
        Set(ByVal value As String)
            ' Empty
        End Set
    End Property

    ''' <summary>
    ''' Uses the manager name "Default", so its failure dialog offers the apply-to-all choice. The
    ''' caption-only constructor passes an empty name, which does not offer it.
    ''' </summary>
    Sub New()
        Initialize("Default", "Operation")
    End Sub

    Sub New(ByVal caption As String)
        Initialize("", caption)
    End Sub

    Sub New(ByVal managerName As String, ByVal caption As String)
        Initialize(managerName, caption)
    End Sub

    Sub New(ByVal managerName As String, ByVal formatString As String, ByVal ParamArray params() As Object)
        Initialize(managerName, String.Format(formatString, params))
    End Sub

    Private Sub Initialize(ByVal managerName As String, ByVal caption As String)
        _managerName = managerName
        _caption = caption
        _result = OperationResult.Pending
        CreateKey()
        BuildMethodString()
        Actions.OperationManager.Add(Me)
    End Sub

    Private Sub CreateKey()
        _key = OperationManager.GetNextKey.ToString
    End Sub

    Private Sub BuildMethodString()
        Dim sb As New StringBuilder
        Dim declaringType As String
        Try
            ' Skipping two frames drops BuildMethodString and Initialize. The loop then skips
            ' Operation constructors, so m ends on the first caller outside the class; for
            ' example, a call from Run(String file) in Loader gives "Loader.Run(String file)".
            Dim t As New StackTrace(2, True)
            Dim m As System.Reflection.MethodBase = Nothing
            declaringType = ""
            For i As Integer = 0 To t.FrameCount - 1
                Dim f As StackFrame = t.GetFrame(i)
                m = f.GetMethod()
                declaringType = m.DeclaringType.Name
                If declaringType <> "Operation" Then
                    Exit For
                End If
            Next
            sb.AppendFormat("{0}.{1}(", m.DeclaringType.Name, m.Name)
            Dim pnfs As System.Reflection.ParameterInfo() = m.GetParameters()
            For i As Integer = 0 To pnfs.Length - 1
                Dim pnf As System.Reflection.ParameterInfo = pnfs(i)
                If i <> 0 Then sb.Append(", ")
                sb.AppendFormat("{0} {1}", pnf.ParameterType.Name, pnf.Name)
            Next i
            sb.Append(")")
        Catch ex As Exception
            ' Do nothing if we can't find this information
        End Try

        _method = sb.ToString
    End Sub

    Public Sub Succeed()
        _result = OperationResult.Success
    End Sub

    Public Sub ShowAbortRetryIgnore(ByVal msg As String, ByVal ex As Exception)
        _result = AbortRetryIgnoreBox.Show(msg, _managerName, ex)
        ' Retry and Ignore are only stored, and the caller carries on. Abort unwinds out of the
        ' calling code.
        If _result = OperationResult.Abort Then
            Throw New AbortRetryIgnoreOperationException(_result)
        End If
    End Sub

End Class
End Namespace
