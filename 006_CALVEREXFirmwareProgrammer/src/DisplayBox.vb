''' <summary>
''' Shows text in a RichTextBox with a colour and optional font per message type, plus bullet,
''' indent and clear actions, and falls back to the console when no box is set. Immediate methods
''' act at once, using BeginInvoke when called off the box's thread. OnIdle methods put BoxMessage
''' items on a locked queue that Display_ApplicationIdle drains on each Application.Idle event. Both
''' paths end in the Do* handlers, which move the selection to the end of the text, apply the type's
''' formatting and append. Queued items keep their order, but immediate calls can overtake them.
''' </summary>
Public Class DisplayBox

    Private _echoReceive As Boolean = True
    Private _echoTransmit As Boolean = True
    Private _box As RichTextBox
    Private _useCustomFonts As Boolean = False
    ''' <summary>
    ''' Pending items from the OnIdle methods; enqueues lock on the queue itself because callers may
    ''' be on any thread.
    ''' </summary>
    Private ReadOnly _q As New Queue(Of BoxMessage)
    ''' <summary>
    ''' Assigned only by Display_ApplicationIdle when it reaches a SetDefaultMessageType item.
    ''' </summary>
    Private _defaultMessageType As MessageType

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Empty constructor
    ''' </summary>
    '''-------------------------------------------------------------------------------
    Public Sub New()
    End Sub

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Construct a new DisplayBox instance
    ''' </summary>
    '''-------------------------------------------------------------------------------
    Public Sub New(ByRef rtb As RichTextBox)
        ' Only this constructor hooks Application.Idle. With a Nothing box,
        ' DisplayInternal writes to the console instead.
        _box = rtb
        ' Application.Idle is tracked per thread, so the handler fires on the message loop of the
        ' thread that runs this constructor and touches the box there without marshaling.
        AddHandler Application.Idle, AddressOf Display_ApplicationIdle
    End Sub

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Property RichTextBox
    ''' </summary>
    '''-------------------------------------------------------------------------------
    Public Property RichTextBox() As RichTextBox
        Get
            Dim guard As New Object
            SyncLock guard
                Return _box
            End SyncLock
        End Get

        Set(ByVal Value As RichTextBox)
            Dim guard As New Object
            SyncLock guard
                _box = Value
            End SyncLock
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Use custom fonts
    ''' </summary>
    ''' <value>True to use custom fonts, false otherwise</value>
    '''-------------------------------------------------------------------------------
    Public Property UseCustomFonts() As Boolean
        Get
            Return _useCustomFonts
        End Get
        Set(ByVal Value As Boolean)
            _useCustomFonts = Value
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Default message type
    ''' </summary>
    ''' <value>Default message type</value>
    '''-------------------------------------------------------------------------------
    Public Property DefaultMessageType() As MessageType
        Get
            Return _defaultMessageType
        End Get
        Set(ByVal Value As MessageType)
            ' The value goes through the queue, so reading DefaultMessageType right after setting
            ' it returns the old value until the idle handler has run.
            SetDefaultMessageType(Value)
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' (Internal) delegate type and handler for display messaging.
    ''' </summary>
    ''' <param name="type">Message type</param>
    ''' <param name="msg">String message</param>
    '''-------------------------------------------------------------------------------
    Public Delegate Sub DisplayDelegate(ByVal type As IMessageType, ByVal msg As String)
    Public Delegate Sub ClearDelegate()

    ''' <summary>
    ''' Shared endpoint of the immediate text methods: a live box shows the text on its own thread,
    ''' no box means console output, and a disposed box gets nothing.
    ''' </summary>
    Public Sub DisplayInternal(ByVal type As IMessageType, ByVal msg As String)
        Dim d As New DisplayDelegate(AddressOf DoDisplay)
        If _box IsNot Nothing AndAlso Not _box.IsDisposed() Then
            If _box.InvokeRequired Then
                ' BeginInvoke returns without waiting, so text from a worker thread appears later,
                ' in the order posted.
                _box.BeginInvoke(d, New Object() {type, msg})
            Else
                DoDisplay(type, msg)
            End If
        End If
        If _box Is Nothing Then
            Dim fmt = "{1}" ' default is no padding or alignment
            ' With a leading tab, {0,12} pads the empty first argument to 12 spaces and {1,-3}
            ' left-aligns the text in 3 columns: tab plus "ok" prints 12 spaces then "ok ".
            If msg.StartsWith(vbTab) Then
                fmt = "{0,12}{1,-3}"
                msg = msg.TrimStart()
            End If
            ' A trailing tab right-aligns the text in 12 columns and adds 3 spaces: "Done" plus
            ' tab prints 8 spaces, "Done", 3 spaces; this format wins when both ends have a tab.
            If msg.EndsWith(vbTab) Then
                fmt = "{1,12}{0,-3}"
                msg = msg.TrimEnd()
            End If
            Console.Write(String.Format(fmt, "", msg))
        End If

    End Sub

#Region "Display messages" ' -------------------------------------------------


#If True Then
    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Display a message as an application-idle event.
    ''' </summary>
    ''' <remarks>
    '''In general, the DisplayOnIdle commands put a call to one of the Display commands
    '''into the message queue, while those Display commands are usually put on the stack
    '''as an immediate action.  However, the overloaded commands without a message type
    '''are expedited and not put onto the queue.
    '''</remarks>
    ''' <param name="type">Message type</param>
    ''' <param name="msg">Message to display</param>
    '''-------------------------------------------------------------------------------
    Public Sub DisplayOnIdle(type As IMessageType, msg As String)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If
        SyncLock _q
            ' Only the enqueue is locked; the text shows once the UI thread next goes idle.
            _q.Enqueue(New BoxMessage(type, msg))
        End SyncLock
    End Sub
#End If

    Public Sub DisplayOnIdle(type As IMessageType, msg As String, ParamArray args() As Object)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If
        SyncLock _q
            ' Formatting happens on the caller's thread, so argument values are captured now, and
            ' a bad format string throws to the caller.
            _q.Enqueue(New BoxMessage(type, String.Format(msg, args)))
        End SyncLock
    End Sub

#If True Then
    Public Sub DisplayOnIdle(msg As String)
        DisplayOnIdle(MessageTypes.Normal, msg)
    End Sub
#End If

    Public Sub DisplayOnIdle(msg As String, ParamArray args() As Object)
        DisplayOnIdle(MessageTypes.Normal, String.Format(msg, args))
    End Sub
    Public Sub DisplayLineOnIdle(ByVal type As IMessageType, ByVal msg As String, ParamArray args() As Object)
        DisplayOnIdle(type, String.Format(msg + Environment.NewLine, args))
    End Sub

    Public Sub DisplayLineOnIdle(msg As String)
        DisplayOnIdle(MessageTypes.Normal, msg + Environment.NewLine)
    End Sub

    Public Sub DisplayLineOnIdle(msg As String, ParamArray args() As Object)
        DisplayOnIdle(MessageTypes.Normal, String.Format(msg + Environment.NewLine, args))
    End Sub

    Public Sub DisplayLineOnIdle()
        DisplayOnIdle(MessageTypes.Normal, Environment.NewLine)
    End Sub

    Public Sub DisplayLinesOnIdle(ByVal i As Integer)
        ' PadLeft(i) gives i spaces and each becomes vbCrLf, so i = 3 queues three line breaks; i
        ' = 0 gives empty text, which DisplayOnIdle drops, and a negative i makes PadLeft throw.
        Dim n As String = "".PadLeft(i)
        n = n.Replace(" ", vbCrLf)
        DisplayOnIdle(MessageTypes.Normal, n)
    End Sub

    Public Sub DisplayLineIfNeededOnIdle()
        EnqueueAction(MessageAction.DisplayLineIfNeeded)
    End Sub

    Public Sub DisplayLinesIfNeededOnIdle(ByVal i As Integer)
        ' For i = 2 the loop runs j = 1 to 3 and queues three DisplayLinesIfNeeded items, each
        ' later run as DoDisplayLineIfNeeded(1); i = 0 queues one DoDisplayLineIfNeeded(0).
        If i = 0 Then
            EnqueueAction(MessageAction.DisplayLineIfNeeded)
        Else
            For j As Integer = 1 To i + 1
                EnqueueAction(MessageAction.DisplayLinesIfNeeded)
            Next
        End If
    End Sub
#End Region

#Region "Actions" ' ---------------------------------------------------------

    Public Sub StartBulletPointsOnIdle()
        EnqueueAction(MessageAction.StartBulletPoints)
    End Sub

    Public Sub EndBulletPointsOnIdle()
        EnqueueAction(MessageAction.EndBulletPoints)
    End Sub

    Public Sub StartIndentOnIdle()
        EnqueueAction(MessageAction.StartIndent)
    End Sub

    Public Sub EndIndentOnIdle()
        EnqueueAction(MessageAction.EndIndent)
    End Sub

    Public Sub ClearOnIdle()
        EnqueueAction(MessageAction.Clear)
    End Sub

    Public Sub SetDefaultMessageType(ByVal messageType As MessageType)
        SyncLock _q
            _q.Enqueue(New BoxMessage(messageType, MessageAction.SetDefaultMessageType))
        End SyncLock
    End Sub

#End Region

#Region "Queue management" ' ------------------------------------------------
    ''' <summary>
    ''' The action item gets MessageTypes.Normal and empty text; Display_ApplicationIdle dispatches
    ''' on the action alone.
    ''' </summary>
    Private Sub EnqueueAction(ByVal action As MessageAction)
        SyncLock _q
            _q.Enqueue(New BoxMessage(action))
        End SyncLock
    End Sub
#End Region

#Region "Display a message immediately" ' -----------------------------------
    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' Display a message as an immediate event
    ''' </summary>
    ''' <param name="type">Message type</param>
    ''' <param name="msg">Message to display</param>
    ''' <param name="args">Optional parameters</param>
    '''-------------------------------------------------------------------------------
    Public Sub Display(ByVal type As IMessageType, ByVal msg As String, ParamArray args() As Object)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        ' String.Format throws FormatException on an unmatched brace; a call with no arguments
        ' binds to the two-argument overload below instead, which skips formatting.
        DisplayInternal(type, String.Format(msg, args))
    End Sub

    Public Sub Display(ByVal type As IMessageType, ByVal msg As String)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        DisplayInternal(type, msg)
    End Sub

    Public Sub Display(ByVal msg As String)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        DisplayInternal(MessageTypes.Normal, msg)
    End Sub

    Public Sub DisplayLine(ByVal type As IMessageType, ByVal msg As String)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        DisplayInternal(type, msg + vbCrLf)
    End Sub

    Public Sub DisplayLine(ByVal type As IMessageType, ByVal msg As String, ParamArray args() As Object)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        DisplayInternal(type, String.Format(msg + vbCrLf, args))
    End Sub

    Public Sub DisplayLine(ByVal msg As String)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        DisplayInternal(MessageTypes.Normal, msg + Environment.NewLine)
    End Sub

    Public Sub DisplayLine(ByVal msg As String, ParamArray args() As Object)
        If msg Is Nothing OrElse msg = "" Then
            Return
        End If

        DisplayInternal(MessageTypes.Normal, String.Format(msg + Environment.NewLine, args))
    End Sub

    Public Sub DisplayLine()
        DisplayInternal(MessageTypes.Normal, Environment.NewLine)
    End Sub

    Public Sub DisplayLines(ByVal i As Integer)
        ' Same construction as DisplayLinesOnIdle, but DisplayLines(0) passes empty text on, which
        ' DoDisplay treats as a request to apply the Normal type's formatting only.
        Dim n As String = "".PadLeft(i)
        n = n.Replace(" ", vbCrLf)
        DisplayInternal(MessageTypes.Normal, n)
    End Sub

    Public Sub DisplayLineIfNeeded()
        DisplayLinesIfNeeded(0)
    End Sub

    Public Sub StartBulletPoints()
        PerformAction(MessageAction.StartBulletPoints)
    End Sub

    Public Sub EndBulletPoints()
        PerformAction(MessageAction.EndBulletPoints)
    End Sub

    Public Sub StartIndent()
        PerformAction(MessageAction.StartIndent)
    End Sub

    Public Sub EndIndent()
        PerformAction(MessageAction.EndIndent)
    End Sub
#End Region

#Region "Perform an action immediately" '-------------------------------------
    Public Sub PerformAction(ByVal action As MessageAction)
        ' Goes through DoBoxMessage, so after the action it also reapplies the Normal type's
        ' formatting at the end of the text.
        InvokeBoxMessage(New BoxMessage(action))
    End Sub

#End Region

#Region "BoxMessage class for messagetype and message" ' ---------------------
    ''' <summary>
    ''' Queue item: either text with a message type, leaving Action at its default None, or an
    ''' action with empty text; the third constructor also carries a type for SetDefaultMessageType.
    ''' </summary>
    Public Class BoxMessage
        Public MessageType As IMessageType
        Public Message As String
        Public Action As MessageAction
        Public Sub New(ByVal type As IMessageType, ByVal msg As String)
            Me.MessageType = type
            Me.Message = msg
        End Sub
        Public Sub New(ByVal action As MessageAction)
            Me.MessageType = MessageTypes.Normal
            Me.Message = ""
            Me.Action = action
        End Sub
        Public Sub New(ByVal type As IMessageType, ByVal action As MessageAction)
            Me.MessageType = type
            Me.Message = ""
            Me.Action = action
        End Sub
    End Class

    Public Delegate Sub BoxMessageDelegate(ByVal m As BoxMessage)
    ''' <summary>
    ''' Same thread handling as DisplayInternal, but with no console fallback: without a live box
    ''' the item is dropped.
    ''' </summary>
    Public Sub InvokeBoxMessage(ByVal m As BoxMessage)
        Dim d As New BoxMessageDelegate(AddressOf DoBoxMessage)
        If _box IsNot Nothing AndAlso Not _box.IsDisposed() Then
            If _box.InvokeRequired Then
                _box.BeginInvoke(d, New Object() {m})
            Else
                DoBoxMessage(m)
            End If
        End If
    End Sub
#End Region

#Region "DisplayLinesIfNeeded handler" ' ------------------------------------
    Public Delegate Sub DisplayLinesIfNeededDelegate(ByVal lines As Int32)

    Public Sub DisplayLinesIfNeeded(ByVal lines As Int32)
        Dim d As New DisplayLinesIfNeededDelegate(AddressOf DoDisplayLineIfNeeded)
        If _box IsNot Nothing AndAlso Not _box.IsDisposed() Then
            If _box.InvokeRequired Then
                _box.BeginInvoke(d, New Object() {lines})
            Else
                DoDisplayLineIfNeeded(lines)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls DoAction directly rather than through DoBoxMessage, so unlike PerformAction(Clear) it
    ''' does not reapply Normal formatting afterward.
    ''' </summary>
    Public Sub Clear()
        Dim d As New BoxMessageDelegate(AddressOf DoAction)
        If _box IsNot Nothing AndAlso Not _box.IsDisposed() Then
            If _box.InvokeRequired Then
                _box.BeginInvoke(d, New Object() {New BoxMessage(MessageAction.Clear)})
            Else
                DoAction(New BoxMessage(MessageAction.Clear))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out from the caret's position how many line breaks already precede it and writes only
    ''' the shortfall, with the Normal type.
    ''' </summary>
    Private Sub DoDisplayLineIfNeeded(ByVal lines As Int32)
        ' Supply enough '\r\n' sequences to ensure there are at least "lines" line breaks at the current insertion point

        Dim guard As New Object
        SyncLock guard
            If _box Is Nothing Then
                Return
            End If
            If _box.IsDisposed() Then
                Return
            End If

            Dim box = _box
            box.Select()
            Dim insertionLine As Int32 = box.GetLineFromCharIndex(box.SelectionStart)
            Dim insertionPoint As Int32 = box.SelectionStart

            If insertionPoint = 0 Then
                ' nothing was in the box yet
                Return
            End If

            If lines > box.Lines.Length() Then
                lines = box.Lines.Length()
            End If
            If insertionLine - lines < 0 Then
                lines = insertionLine
            End If

            ' deltaC counts characters from the start of line insertionLine - lines to the caret;
            ' a positive count means text precedes the caret there, so one break is started.
            Dim deltaC As Int32 = insertionPoint - box.GetFirstCharIndexFromLine(insertionLine - lines)
            Dim delta As Int32 = 0
            Dim n As String = ""
            If deltaC > 0 Then
                n = Environment.NewLine
            End If

            ' Walks back one line per step and stops at the first i where more than i characters
            ' lie between that line's start and the caret; delta keeps that i, or lines if none.
            For i As Int32 = 0 To lines
                delta = i
                deltaC = insertionPoint - box.GetFirstCharIndexFromLine(insertionLine - i)
                If deltaC > delta Then
                    Exit For
                End If
            Next

            ' Adds lines - delta more breaks, one for each line the loop did not get through.
            If delta < lines Then
                ' Add "lines - delta" additional line feeds
                For j As Int32 = 1 To lines - delta
                    n += Environment.NewLine
                Next
            End If

            If n <> "" Then
                ' On the box's thread DisplayInternal calls DoDisplay at once, so the breaks use
                ' Normal formatting and also go to the console.
                DisplayInternal(MessageTypes.Normal, n)
            End If
        End SyncLock
    End Sub
#End Region

#Region "Display handler" '----------------------------------------------------
    Private Sub DoDisplay(ByVal msg As String)
        If _box Is Nothing Then
            Return
        End If
        If _box.IsDisposed() Then
            Return
        End If
        Dim guard As New Object
        SyncLock guard
            Dim box = _box
            box.SuspendLayout()
            box.AppendText(msg)
            box.ResumeLayout()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Prepares formatting without writing text: moves the caret to the end and sets colour, and
    ''' font when custom fonts are on, so the next append uses them.
    ''' </summary>
    Private Sub DoSetMessageType(ByVal type As IMessageType)
        If type Is Nothing Then
            Return
        End If
        If _box Is Nothing Then
            Return
        End If
        If _box.IsDisposed() Then
            Return
        End If

        Dim doEcho As Boolean = True
        ' A type whose Echo is False is not shown at all, so even its formatting is skipped.
        If TypeOf type Is IEchoableMessage Then
            doEcho = CType(type, IEchoableMessage).Echo
        End If
        If Not doEcho Then
            Return
        End If

        Dim newFont As Font = Nothing

        If _useCustomFonts Then
            ' SetFont stores the result on the message type, so the box's font is resolved once
            ' and reused; a type built with FontStyle.Bold gets the box's family and size in bold.
            If type.Font Is Nothing Then
                ' use box's current font
                type.SetFont(_box.Font)
            End If
            newFont = type.Font
        End If

        Dim guard As New Object
        SyncLock guard
            Dim box = _box
            box.SuspendLayout()
            box.SelectionLength = 0
            ' Collapsing the selection to the end makes SelectionColor and SelectionFont apply to
            ' what is appended next, not to existing text.
            box.Select(box.TextLength, 0)

            If _useCustomFonts Then
                box.SelectionFont = newFont
            End If
            box.SelectionColor = type.Color
            box.ResumeLayout()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A Nothing type falls back to a plain append, empty text only sets formatting, and otherwise
    ''' the text is formatted, appended and echoed to the console.
    ''' </summary>
    Private Sub DoDisplay(ByVal type As IMessageType, ByVal msg As String)
        If type Is Nothing Then
            DoDisplay(msg)
            Return
        End If

        If msg = "" Then
            DoSetMessageType(type)
            Return
        End If

        ' A disposed box stops here before the console fallback, so its text goes nowhere; only a
        ' Nothing box goes to the console.
        If _box IsNot Nothing AndAlso _box.IsDisposed() Then
            Return
        End If

        Dim doEcho As Boolean = True
        If TypeOf type Is IEchoableMessage Then
            doEcho = CType(type, IEchoableMessage).Echo
        End If
        If Not doEcho Then
            Return
        End If

        ' Unlike DisplayInternal, this console path writes text without tab alignment; the idle
        ' queue reaches it when the box was set to Nothing through the property.
        If _box Is Nothing Then
            Console.Write(msg)
            Return
        End If

        Dim newFont As Font = Nothing

        If _useCustomFonts Then
            If type.Font Is Nothing Then
                ' use box's current font
                type.SetFont(_box.Font)
            End If
            newFont = type.Font
        End If

        Dim guard As New Object
        SyncLock guard
            Dim box = _box
            box.SuspendLayout()
            box.SelectionLength = 0
            box.Select(box.TextLength, 0)

            If _useCustomFonts Then
                box.SelectionFont = newFont
            End If
            box.SelectionColor = type.Color
            box.AppendText(msg)
            box.ResumeLayout()
        End SyncLock
        ' Text appended to the box is also copied to the console.
        Console.Write(msg)
    End Sub

    Private Sub DoBoxMessage(ByVal m As BoxMessage)
        If _box.IsDisposed() Then
            Return
        End If
        If _box Is Nothing Then
            Return
        End If

        ' The action runs first; for action items the message is empty, so DoDisplay then only
        ' reapplies the item's type formatting, while for text items it appends.
        If m.Action <> MessageAction.None Then
            DoAction(m)
        End If

        DoDisplay(m.MessageType, m.Message)
    End Sub

#End Region

#Region "Action handler" ' ---------------------------------------------------
    Private Sub DoAction(ByVal m As BoxMessage)
        If _box.IsDisposed() Then
            Return
        End If
        If _box Is Nothing Then
            Return
        End If

        ' Bullet and indent settings apply to the selection, which the formatting handlers move to
        ' the end of the text, so they affect paragraphs written afterward.
        Select Case m.Action
            Case MessageAction.Clear
                Dim guard As New Object
                SyncLock guard
                    _box.Clear()
                End SyncLock


            Case MessageAction.StartBulletPoints
                Dim guard As New Object
                SyncLock guard
                    _box.SelectionBullet = True
                    ' SelectionIndent and BulletIndent are in pixels, giving a 10-pixel indent for
                    ' the bullet and its text.
                    _box.SelectionIndent = 10
                    _box.BulletIndent = 10
                End SyncLock


            Case MessageAction.EndBulletPoints
                Dim guard As New Object
                SyncLock guard
                    ' BulletIndent is left at 10; only the bullet and the indent are turned off.
                    _box.SelectionBullet = False
                    _box.SelectionIndent = 0
                End SyncLock

            Case MessageAction.StartIndent
                Dim guard As New Object
                SyncLock guard
                    _box.SelectionIndent = 10
                End SyncLock

            Case MessageAction.EndIndent
                Dim guard As New Object
                SyncLock guard
                    _box.SelectionIndent = 0
                End SyncLock

        End Select
    End Sub
#End Region

#Region "Display queue" ' ----------------------------------------------------
    Private Sub Display_ApplicationIdle(ByVal sender As Object, ByVal e As EventArgs)
        ' Drains every queued item in one idle event, so a burst of OnIdle calls shows together
        ' once the UI thread is free.
        While _q.Count > 0
            Dim m As BoxMessage
            SyncLock _q
                m = _q.Dequeue()
            End SyncLock

            Select Case m.Action
                Case MessageAction.None
                    DoDisplay(m.MessageType, m.Message)

                Case MessageAction.DisplayLineIfNeeded
                    DoDisplayLineIfNeeded(0)

                Case MessageAction.DisplayLinesIfNeeded
                    DoDisplayLineIfNeeded(1)

                Case MessageAction.Clear
                    ' PerformAction runs synchronously on this thread and, through DoBoxMessage,
                    ' also reapplies the Normal type's formatting after each action.
                    PerformAction(MessageAction.Clear)

                Case MessageAction.StartBulletPoints
                    PerformAction(MessageAction.StartBulletPoints)

                Case MessageAction.EndBulletPoints
                    PerformAction(MessageAction.EndBulletPoints)

                Case MessageAction.StartIndent
                    PerformAction(MessageAction.StartIndent)

                Case MessageAction.EndIndent
                    PerformAction(MessageAction.EndIndent)

                Case MessageAction.SetDefaultMessageType
                    ' The cast holds because SetDefaultMessageType accepts only MessageType.
                    _defaultMessageType = CType(m.MessageType, MessageType)

            End Select
        End While
    End Sub
#End Region

    Public Enum MessageAction
        ''' <summary>
        ''' None must stay 0: the text constructor of BoxMessage leaves Action at its default, and
        ''' Display_ApplicationIdle treats None as plain text.
        ''' </summary>
        None = 0
        Clear = 1
        DisplayLineIfNeeded = 2
        DisplayLinesIfNeeded = 3
        StartBulletPoints = 4
        EndBulletPoints = 5
        StartIndent = 6
        EndIndent = 7
        SetDefaultMessageType = 8
    End Enum

    Public Delegate Sub MessageBoxActionDelegate(ByVal action As MessageAction)

End Class
