#Region " IMPORTS "

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports Transitions
Imports ELLARIO.Utility.Extensions

#End Region

''' <summary>
''' A continuously animated and extended progress bar.
''' </summary>
Public Class ProgressBarEx
    Inherits ProgressBar

#Region " DECLARATIONS "

    ' Default colors:
    Public DefaultRed As Color = Color.FromArgb(220, 20, 20)
    Public DefaultGreen As Color = Color.FromArgb(20, 205, 20)
    Public DefaultYellow As Color = Color.FromArgb(240, 240, 0)

    ' Other vars:
    Private _softValue As Double
    Private _animationTimer As Timer
    Private _peakDecayTimer As Timer

    ' Global Private Members:
    Private _peakValue As Double
    Private _peakDecay As Double
    Private _Debug As Boolean

#End Region


#Region " PROPERTIES "

    ''' <summary>
    ''' Records the pulse / peak logic for every new value.
    ''' </summary>
    Public Property Debug() As Boolean
        Get
            Return _Debug
        End Get
        Set(ByVal value As Boolean)
            _Debug = value
        End Set
    End Property

    ''' <summary>
    ''' Direct access to progressbar color proeprty. Use SetColor() for safe type setting.
    ''' </summary>
    <DefaultValue(GetType(System.Drawing.Color), "20,205,20")> _
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property
    ''' <summary>
    ''' Direct access to progressbar color proeprty. Use SetColor() for safe type setting.
    ''' </summary>
    <DefaultValue(GetType(System.Drawing.Color), "20,205,20")> _
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Private _SoftDecreaseTransitionTime As Integer
    ''' <summary>
    ''' The amount of time in milliseconds allotted for the value to complete it's change.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(0)> _
    <Browsable(True)> _
    <Description("The amount of time in milliseconds allotted for the value to complete it's change.")> _
    Public Overridable Property SoftDecreaseTransitionTime() As Integer
        Get
            Return _SoftDecreaseTransitionTime
        End Get
        Set(ByVal value As Integer)
            _SoftDecreaseTransitionTime = value
        End Set
    End Property

    Private _SoftDecreaseTransition As TransitionTypes
    ''' <summary>
    ''' The type of transition used when the value is decreases.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(TransitionTypes.Linear)> _
    <Browsable(True)> _
    <Description("The type of transition used when the value is decreases.")> _
    Public Overridable Property SoftDecreaseTransition() As TransitionTypes
        Get
            Return Me._SoftDecreaseTransition
        End Get
        Set(ByVal value As TransitionTypes)
            Me._SoftDecreaseTransition = value
        End Set
    End Property

    Private _SoftIncreaseTransition As TransitionTypes
    ''' <summary>
    ''' The type of transition used when the value increases.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(TransitionTypes.Linear)> _
    <Browsable(True)> _
    <Description("The type of transition used when the value increases.")> _
    Public Overridable Property SoftIncreaseTransition() As TransitionTypes
        Get
            Return Me._SoftIncreaseTransition
        End Get
        Set(ByVal value As TransitionTypes)
            Me._SoftIncreaseTransition = value
        End Set
    End Property
    Private _SoftIncreaseTransitionTime As Integer

    ''' <summary>
    ''' The amount of time in milliseconds allotted for the value to complete it's change.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(500)> _
    <Browsable(True)> _
    <Description("The amount of time in milliseconds allotted for the value to complete it's change.")> _
    Public Overridable Property SoftIncreaseTransitionTime() As Integer
        Get
            Return _SoftIncreaseTransitionTime
        End Get
        Set(ByVal value As Integer)
            _SoftIncreaseTransitionTime = value
        End Set
    End Property

    Private _SoftTransitionNumberOfFlashes As Integer
    ''' <summary>
    ''' When the transistion type is set to Flash, the number of flashes used.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(1)> _
    <Browsable(True)> _
    <Description("When the transistion type is set to Flash, the number of flashes used.")> _
    Public Overridable Property SoftTransitionNumberOfFlashes() As Integer
        Get
            Return _SoftTransitionNumberOfFlashes
        End Get
        Set(ByVal value As Integer)
            _SoftTransitionNumberOfFlashes = value
        End Set
    End Property

    Private _ShowPulse As Boolean
    ''' <summary>
    ''' The animated pulse that moves across the bar.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(True)> _
    <Browsable(True)> _
    <Description("The animated pulse that moves across the bar.")> _
    Public Overridable Property ShowPulse() As Boolean
        Get
            Return Me._ShowPulse
        End Get
        Set(ByVal value As Boolean)
            Me._ShowPulse = value
        End Set
    End Property

    Private _ShowPeak As Boolean
    ''' <summary>
    ''' The highest value obtained within a period of time.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(True)> _
    <Browsable(True)> _
    <Description("The highest value obtained within a period of time.")> _
    Public Overridable Property ShowPeak() As Boolean
        Get
            Return _ShowPeak
        End Get
        Set(ByVal value As Boolean)
            _ShowPeak = value
        End Set
    End Property

    Private _PeakColor As Color
    ''' <summary>
    ''' The color of the peak value.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(GetType(Color), "220,20,20")> _
    <Browsable(True)> _
    <Description("The color of the peak value.")> _
    Public Overridable Property PeakColor() As Color
        Get
            Return Me._PeakColor
        End Get
        Set(ByVal value As Color)
            Me._PeakColor = value
        End Set
    End Property

    Private _PeakDecayTime As Integer
    ''' <summary>
    ''' The amount of time allotted in which the display of the peak decays, in milliseconds.
    ''' </summary>
    <Category("ProgressBar")> _
    <DefaultValue(500)> _
    <Browsable(True)> _
    <Description("The amount of time allotted in which the display of the peak decays, in milliseconds.")> _
    Public Overridable Property PeakDecayTime() As Integer
        Get
            Return Me._PeakDecayTime
        End Get
        Set(value As Integer)
            Me._PeakDecayTime = value
        End Set
    End Property

    Private _value As Integer
    ''' <summary>
    ''' Sets the hard assignment value, which will then be handled in the soft assignment interface.
    ''' </summary>
    Public Overloads Property Value() As Integer
        Get
            Return _value
        End Get
        Set(ByVal value As Integer)
            If _value = value Then Exit Property
            _value = value
            MyBase.Value = value
            SetSoftAnimation(value)
        End Set
    End Property

    ''' <summary>
    ''' The soft assignment value.  The soft assignment can be performed in one of two ways:
    ''' instantly, on top of any other soft assignments currently running, or, smoothly
    ''' as an extension from the expected value.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property SoftValue() As Double
        Get
            Return _softValue
        End Get
        Set(ByVal value As Double)
            SetSoftValue(value, False)
        End Set
    End Property

#End Region

#Region " CONSTRUCTOR / DESTRUCTOR "

    ''' <summary>
    ''' Initializes a new instance of the ProgressBarEx class.
    ''' </summary>
    Public Sub New()

        ' These must match the DefaultValue attributes so the designer does not serialize the
        ' defaults. BackColor is the edge colour of the bar gradient; the empty area is always
        ' drawn light grey.
        ForeColor = Color.FromArgb(20, 205, 20)
        BackColor = Color.FromArgb(20, 205, 20)
        PeakColor = Color.FromArgb(220, 20, 20)
        _softValue = 0
        ' UserPaint is turned on only when visual styles can draw the bar frame. Otherwise
        ' OnPaint is not called and the native control paints itself.
        If ProgressBarRenderer.IsSupported Then
            Me.SetStyle(ControlStyles.UserPaint, True)
        End If

        ' Set up the marquee animation:
        Me._animationTimer = New Timer
        Me._animationTimer.Interval = Me.MarqueeAnimationSpeed
        AddHandler Me._animationTimer.Tick, AddressOf pulseTimer_Tick
        ' Runs for the life of the control, driving the pulse, the peak fade and a repaint on
        ' every tick.
        Me._animationTimer.Enabled = True

        ' Configure transitions...
        SoftDecreaseTransitionTime = 0
        SoftIncreaseTransitionTime = 500
        SoftDecreaseTransition = TransitionTypes.Linear
        SoftIncreaseTransition = TransitionTypes.Linear
        SoftTransitionNumberOfFlashes = 1

        ' Configure peaking...
        ShowPeak = True
        _peakValue = 0
        _peakDecay = 0
        PeakDecayTime = 500
        ' Created disabled; ShowPeakMarker starts it. PeakDecayTime is set above first because
        ' it becomes the interval here.
        Me._peakDecayTimer = New Timer
        _peakDecayTimer.Interval = PeakDecayTime
        AddHandler Me._peakDecayTimer.Tick, AddressOf peakDecayTimer_Tick

    End Sub

#End Region

#Region " PUBLIC METHODS "

    ''' <summary>
    ''' Allows color setting via standard color property (to the progress color)
    ''' </summary>
    Public Sub SetColor(ByVal col As Color)
        ' Giving both properties the same colour makes the main gradient uniform.
        Me.ForeColor = col
        Me.BackColor = col
    End Sub
    ''' <summary>
    ''' Allows color setting via standard color property (to the progress color)
    ''' </summary>
    Public Sub SetColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        Me.ForeColor = System.Drawing.Color.FromArgb(r, g, b)
        Me.BackColor = System.Drawing.Color.FromArgb(r, g, b)
    End Sub

#End Region

#Region " PRIVATE METHODS "

    Private _transitionType As TransitionTypes
    Private _pulsePos As Integer
    Private _ignoreSoftTransition As Boolean
    ''' <summary>
    ''' Every soft update, whether from a transition or a direct jump, passes through here.
    ''' While _ignoreSoftTransition is set, only forced calls get through, so late writes from a
    ''' stopped transition cannot move the bar or the peak.
    ''' </summary>
    Private Sub SetSoftValue(ByVal value As Double, ByVal force As Boolean)
        If Not _ignoreSoftTransition OrElse force Then
            Me._softValue = value
            SetPeak(value)
            Me.Invalidate()
        End If
    End Sub

    Private Sub SetSoftAnimation(ByVal value As Integer)

        ' If the value changed before completion, stop the transition:
        If Me._softValueTransition IsNot Nothing Then
            RemoveTransition()
        End If

        ' Show animation:
        Dim min As Double = SoftValue
        Dim max As Double = value
        ' Compares against the displayed value, not the previous target, so a new target equal
        ' to where the bar currently sits needs no animation.
        If min = max Then Exit Sub
        _softValueIsIncreasing = _softValue < value

        ' A zero time for the current direction jumps straight to the target. force gets past
        ' the ignore flag that RemoveTransition may have just set.
        If _softValueIsIncreasing AndAlso SoftIncreaseTransitionTime = 0 Then
            RemoveTransition()
            SetSoftValue(value, True)
        ElseIf Not _softValueIsIncreasing AndAlso SoftDecreaseTransitionTime = 0 Then
            RemoveTransition()
            SetSoftValue(value, True)
        Else
            Dim changeTransition As Transition = Nothing
            If _softValueIsIncreasing Then

                ' Value is increasing... ignore tansition change...
                ' Perform increase transition:
                changeTransition = GetTransition(Me.SoftIncreaseTransition, Me.SoftIncreaseTransitionTime)
                _transitionType = Me.SoftIncreaseTransition
                ' This branch is reached only when the time for this direction is nonzero. The
                ' interval set here is replaced by PeakDecayTime whenever ShowPeakMarker runs.
                _peakDecayTimer.Interval = SoftIncreaseTransitionTime

            Else

                ' Perform decrease transition:
                changeTransition = GetTransition(Me.SoftDecreaseTransition, Me.SoftDecreaseTransitionTime)
                _transitionType = Me.SoftDecreaseTransition
                _peakDecayTimer.Interval = SoftDecreaseTransitionTime

            End If

            ' Add newly defined transition:
            changeTransition.add(Me, "SoftValue", CDbl(Me.Value))
            changeTransition.run()
            AddHandler changeTransition.TransitionCompletedEvent, AddressOf SoftValueChangeCompleted
            Me._softValueTransition = changeTransition
            ' This flag is cleared only here, once a new transition owns SoftValue. After a
            ' zero-time jump the flag stays set from RemoveTransition, so outside SoftValue
            ' assignments are dropped until the next animated change.
            _ignoreSoftTransition = False
        End If

    End Sub
    Private _softValueTransition As Transition
    Private _softValueIsIncreasing As Boolean
    ''' <summary>
    ''' Sets _ignoreSoftTransition so that any write still arriving from the stopped transition
    ''' is discarded by SetSoftValue.
    ''' </summary>
    Private Sub RemoveTransition()
        If Me._softValueTransition Is Nothing Then Exit Sub
        Me._softValueTransition.stop()
        RemoveHandler Me._softValueTransition.TransitionCompletedEvent, AddressOf SoftValueChangeCompleted
        Me._softValueTransition = Nothing
        _ignoreSoftTransition = True
    End Sub
    Private Function GetTransition(ByVal type As TransitionTypes, ByVal time As Integer) As Transition
        Dim transition As ITransitionType = Nothing

        Select Case type

            Case TransitionTypes.Acceleration
                transition = New TransitionType_Acceleration(time)

            Case TransitionTypes.Bounce
                transition = New TransitionType_Bounce(time)

            Case TransitionTypes.CriticalDamping
                transition = New TransitionType_CriticalDamping(time)

            Case TransitionTypes.Deceleration
                transition = New TransitionType_Deceleration(time)

            Case TransitionTypes.EaseInEaseOut
                transition = New TransitionType_EaseInEaseOut(time)

            Case TransitionTypes.Flash
                ' Flash is the only style that takes the flash count.
                transition = New TransitionType_Flash(SoftTransitionNumberOfFlashes, time)

            Case TransitionTypes.Linear
                transition = New TransitionType_Linear(time)

            Case TransitionTypes.ThrowAndCatch
                transition = New TransitionType_ThrowAndCatch(time)

            ' UserDefined has no settings here and falls back to linear easing.
            Case TransitionTypes.UserDefined
                transition = New TransitionType_Linear(time)

        End Select

        Return New Transition(transition)

    End Function
    ''' <summary>
    ''' Clears the reference without touching _ignoreSoftTransition, so SoftValue assignments
    ''' are still accepted after a normal finish.
    ''' </summary>
    Private Sub SoftValueChangeCompleted()
        If Me._softValueTransition Is Nothing Then Exit Sub
        RemoveHandler Me._softValueTransition.TransitionCompletedEvent, AddressOf SoftValueChangeCompleted
        Me._softValueTransition = Nothing
    End Sub

    ''' <summary>
    ''' Restarts the fade at full strength. pulseTimer_Tick counts _peakDecay down to drive the
    ''' alpha, and the one-shot tick of this timer removes the marker after PeakDecayTime.
    ''' </summary>
    Private Sub ShowPeakMarker()
        _peakDecay = PeakDecayTime
        _peakDecayTimer.Interval = PeakDecayTime
        _peakDecayTimer.Enabled = True
    End Sub

    Private Sub HidePeakMarker()
        _peakDecay = 0
        _peakDecayTimer.Enabled = False
    End Sub

    Private _lastValue As Double = 0
    Private _lastTargetValue As Double
    Private _lastPeakLogic As String = ""
    ''' <summary>
    ''' Tracks the peak marker from successive soft values. _lastValue and _lastTargetValue are
    ''' updated only after every early exit passes, so with ShowPeak off or PeakDecayTime at
    ''' zero they keep their old values.
    ''' </summary>
    Private Sub SetPeak(ByVal value As Double)
        If Not ShowPeak Then Exit Sub

        ' Validate settings:
        If PeakDecayTime = 0 Then Exit Sub

        ' Validate last added value:
        If value = _lastValue Then Exit Sub  ' Nothing changed...

        ' Process new value:
        Dim peakLogic As String = ""

        ' SCENARIO A:  Decreasing Value...
        If value < _lastValue AndAlso value <= _peakValue Then
            If _peakDecayTimer.Enabled Then
                ' A1.  

            Else
                If _value < _lastTargetValue Then
                    ' A2a.
                    ' The current targeted value is less-than the previously targeted value,
                    ' meaning that the previous value has been displaced and we need to 
                    ' show the previous value as a peak.
                    ShowPeakMarker()
                    peakLogic = "A2a- show"
                    _peakValue = _lastValue
                ElseIf _value = _lastTargetValue AndAlso _
                    (_transitionType = TransitionTypes.Bounce _
                    Or _transitionType = TransitionTypes.CriticalDamping _
                    Or _transitionType = TransitionTypes.Flash _
                    Or _transitionType = TransitionTypes.ThrowAndCatch) _
                Then
                    ' A2b.
                    ' Show peak anyways because transitions may pass current value.
                    ShowPeakMarker()
                    _peakValue = _lastValue
                    peakLogic = "A2b- show"
                End If

                ' else, A2c. The target value has been reached and overshoot should not be displayed...

            End If

            ' SCENARIO B:  Increasing value...
        ElseIf value > _peakValue Then
            If _peakDecayTimer.Enabled Then
                HidePeakMarker()
                _peakValue = value
                peakLogic = "B1 hide"
            Else
                _peakValue = value
                peakLogic = "B2+"
            End If

            ' SCENARIO C:  Value is currently increasing or constant...
        ElseIf value >= _lastValue AndAlso value >= _peakValue Then
            If _peakDecayTimer.Enabled Then
                ' C1.  We were last decreasing, but are now increasing; 
                ' we already have a highest peak that is larger than this value...

                ' However, as this goes up and then back down again; after it decends,
                ' scenario (A2b) will create the effect that we want...
                peakLogic = "C1+"
            Else
                ' C2.  We have not started to do behind-transitions, or the peak display
                ' has decayed to the point of not being visible; regardless; handle it
                ' like scenario (B) and display the new highest peak...
                _peakValue = value
                peakLogic = "C2+"
            End If
        End If

        ' Record debug information...
        If Me.Debug Then
            _lastPeakLogic = peakLogic
        End If

        ' Cache the last value assigned so we can compare for changes...
        _lastValue = value
        _lastTargetValue = _value
    End Sub

    Private Sub DrawPeak(ByRef g As System.Drawing.Graphics, ByVal rectMain As Rectangle, ByVal rectBar As Rectangle)
        If Not Me._peakDecayTimer.Enabled Then Exit Sub
        ' Fraction of the fade left: 1 when the marker appears and 0 when it is spent. With
        ' PeakDecayTime at 500 and 15 ms animation ticks, it reaches 0 after about 34 ticks.
        Dim alpha As Double = _peakDecay / PeakDecayTime
        alpha = alpha.LimitTo(0, 1)

        Dim rectPeak As Rectangle
        ' A tenth of the control width, never under 30 px. A 200 px control gives 30 and a 500
        ' px control gives 50.
        Dim peakWidth As Integer = Math.Max(Me.Width \ 10, 30)
        rectPeak = New Rectangle(rectMain.X, rectBar.Y, peakWidth, rectBar.Height)

        ' Places the marker's right edge at the peak position. For Width 400, rectMain.Width
        ' is 398 and peakWidth is 40, so a peak of 50 out of 100 gives X = 199 - 40 = 159.
        ' Scales by Maximum only and ignores Minimum.
        rectPeak.X = CInt(Math.Floor(rectMain.Width * (_peakValue / Me.Maximum))) - peakWidth

        ' Opacity rises from 0 at the left to alpha at the right, so the marker is strongest
        ' at the peak edge and fades overall as alpha drops.
        Dim gradientBlendPeak As ColorBlend = Me.GetGradientBlend3( _
            New Single() {0.0!, 0.8!, 1.0!}, _
            New Single() {0.0!, 0.5! * alpha, 1.0! * alpha}, _
            Me.PeakColor)

        Using brushPeak As LinearGradientBrush = Me.GetHorizBrush(rectPeak, gradientBlendPeak)
            g.FillRectangle(brushPeak, rectPeak)
        End Using

        Dim penPeak As Pen = New Pen(Color.FromArgb(80, Color.White))
        g.DrawLine(penPeak, rectPeak.Right, rectPeak.Top, rectPeak.Right, rectPeak.Bottom)
        penPeak.Dispose()

        Dim rectPeakCap As Rectangle = _
            New Rectangle(rectPeak.X, rectPeak.Y, rectPeak.Width, Math.Truncate(rectPeak.Height * 0.45))
        Dim gradientBlendPeakCap As ColorBlend = Me.GetGradientBlend3( _
            New Single() {0.0!, 0.3!, 1.0!}, _
            New Single() {0.0!, 0.4! * alpha, 0.5! * alpha}, _
            Color.White)
        Using brushPeakCap As LinearGradientBrush = Me.GetHorizBrush(rectPeakCap, gradientBlendPeakCap)
            g.FillRectangle(brushPeakCap, rectPeakCap)
        End Using

    End Sub

    Private Sub pulseTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Switches the timer to 15 percent of MarqueeAnimationSpeed. At the default of 100
        ' that is 15 ms after the first 100 ms tick. The Double result is rounded to the
        ' Integer interval.
        _animationTimer.Interval = Math.Max(1, CInt(Me.MarqueeAnimationSpeed * 0.15))
        ' 4 px per tick, about 267 px per second at 15 ms.
        _pulsePos += 4
        If _peakDecayTimer.Enabled Then
            ' Decays by the timer interval rather than measured time, so the fade speed
            ' follows the tick rate.
            _peakDecay -= _animationTimer.Interval
            If _peakDecay < 0 Then
                _peakDecay = 0
            End If
        End If
        Me.Invalidate()
    End Sub

    Private Sub peakDecayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' One-shot: the first tick ends the marker, and DrawPeak draws nothing once this timer
        ' is disabled.
        _peakDecayTimer.Enabled = False
    End Sub

#End Region

#Region " DRAWING "

    ''' <summary>
    ''' Erasing is skipped because OnPaint builds the whole control in a bitmap and copies it in
    ''' one call.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        ' Remove base method call to control transparency drawing...
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        Using bmpMain As Image = New Bitmap(Me.Width, Me.Height)
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpMain)

                Dim rectMain As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)

                ' Draw the default renderer...
                If ProgressBarRenderer.IsSupported Then
                    ProgressBarRenderer.DrawHorizontalBar(g, rectMain)
                End If

                ' Draw the "white-ish" background...
                rectMain.Inflate(-1, -1)
                Dim rectBackground As Rectangle = New Rectangle(rectMain.Location, rectMain.Size)
                rectBackground.Inflate(-1, -1)

                Dim brushBackground As SolidBrush = New SolidBrush(Color.FromArgb(251, 251, 251))
                g.FillRectangle(brushBackground, rectBackground)
                brushBackground.Dispose()

                ' Draw the mask to enable both peak highlighting outside the rect, as wel as peak decay highlight:
                Dim rectBar As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)
                rectBar.Inflate(New Size(-1, -1))
                ' The filled width scales by Maximum only. For Width 202, rectBar starts at X
                ' 1 with width 200, and a soft value of 25 out of 100 gives 50 px.
                rectBar.Width = Math.Truncate(rectBar.Width * (_softValue / Me.Maximum))

                ' Drawn before the clip is set so the marker can show beyond the filled bar
                ' after the value has dropped. Everything after this is clipped to the filled
                ' width.
                Me.DrawPeak(g, rectMain, rectBar)
                g.SetClip(rectBar, CombineMode.Replace)

                ' Draw progress bar on top of peak highlights:
                If rectBar.Width > 0 Then

                    ' Standard & peak gradient blend arrays:
                    Dim gradientBlendMain As ColorBlend = Me.GetGradientBlend3( _
                        New Single() {0.0!, 0.55!, 1.0!}, _
                        New Single() {1.0!, 1.0!, 1.0!}, _
                        New Color() {Me.BackColor, Me.ForeColor, Me.BackColor})

                    ' Horizontal overlay that is more opaque at both ends than in the middle.
                    Dim gradientBlendCap As ColorBlend = Me.GetGradientBlend4( _
                        New Single() {0.0!, 0.35!, 0.65!, 1.0!}, _
                        New Single() {0.75!, 0.4!, 0.4!, 0.75!}, _
                        New Color() {Me.ForeColor, Me.BackColor, Me.BackColor, Me.ForeColor})

                    ' Draw bottom background:
                    Using brushMain As LinearGradientBrush = Me.GetVertBrush(rectBar, gradientBlendMain)
                        g.FillRectangle(brushMain, rectBar)
                    End Using

                    Using brushCap As LinearGradientBrush = Me.GetHorizBrush(rectBar, gradientBlendCap)
                        g.FillRectangle(brushCap, rectBar)
                    End Using

                    DrawHighlights(g, rectBar, True, True, True, True)

                    ' Draw pulse...
                    If Me.ShowPulse Then
                        ' The pulse shows only while the bar is partly filled, never when it
                        ' is empty or full.
                        If Me.SoftValue < Me.Maximum AndAlso Me.SoftValue > Me.Minimum Then
                            ' Once past the filled end, the pulse restarts a full control
                            ' width to the left, leaving a gap before it reappears. The clip
                            ' hides the part outside the bar.
                            If _pulsePos > rectBar.Right Then
                                _pulsePos = -Me.Width
                            End If
                            Dim pulseWidth As Integer = 50
                            Dim rectPulse As Rectangle = New Rectangle(rectBar.X + _pulsePos, rectBar.Y, pulseWidth, rectBar.Height)

                            Dim gradientBlendPulse As ColorBlend = Me.GetGradientBlend4( _
                                New Single() {0.0!, 0.35!, 0.65!, 1.0!}, _
                                New Single() {0.0!, 0.35!, 0.35!, 0.0!}, _
                                New Color() {Color.White, Color.White, Color.White, Color.White})

                            Using brushPulse As LinearGradientBrush = Me.GetHorizBrush(rectPulse, gradientBlendPulse)
                                g.FillRectangle(brushPulse, rectPulse)
                            End Using
                        End If
                    End If

                End If

                e.Graphics.DrawImage(bmpMain, 0, 0)
                bmpMain.Dispose()

            End Using
        End Using

    End Sub

#Region " DRAWING HELPERS "

    ''' <summary>
    ''' transparencies run from 0 to 1 and become alpha 0 to 255, so 0.5 gives 128 after
    ''' rounding. Values outside that range make FromArgb throw. Positions must start at 0.0 and
    ''' end at 1.0, as GDI+ requires for InterpolationColors.
    ''' </summary>
    Private Function GetGradientBlend3(ByVal positions As Single(), ByVal transparencies As Single(), ByVal color As Color) As ColorBlend
        Return Me.GetGradientBlend3(positions, transparencies, New Color() {color, color, color})
    End Function

    Private Function GetGradientBlend3(ByVal positions As Single(), ByVal transparencies As Single(), ByVal colors As Color()) As ColorBlend
        Return New ColorBlend() With { _
                .Positions = positions, _
                .Colors = New Color() { _
                        Color.FromArgb(transparencies(0) * 255, colors(0)), _
                        Color.FromArgb(transparencies(1) * 255, colors(1)), _
                        Color.FromArgb(transparencies(2) * 255, colors(2)) _
                    } _
            }
    End Function

    Private Function GetGradientBlend4(ByVal positions As Single(), ByVal transparencies As Single(), ByVal colors As Color()) As ColorBlend
        Return New ColorBlend() With { _
                .Positions = positions, _
                .Colors = New Color() { _
                        Color.FromArgb(transparencies(0) * 255, colors(0)), _
                        Color.FromArgb(transparencies(1) * 255, colors(1)), _
                        Color.FromArgb(transparencies(2) * 255, colors(2)), _
                        Color.FromArgb(transparencies(3) * 255, colors(3)) _
                    } _
           }
    End Function

    Private Sub DrawHighlights(ByVal g As System.Drawing.Graphics, ByVal rect As Rectangle, ByVal left As Boolean, ByVal right As Boolean, ByVal top As Boolean, ByVal bottom As Boolean)

        Dim pen As Pen = New Pen(Color.FromArgb(80, Color.White))
        If left Then g.DrawLine(pen, rect.Left, rect.Top, rect.Left, rect.Bottom)
        If right Then g.DrawLine(pen, rect.Right, rect.Top, rect.Right, rect.Bottom)
        pen.Dispose()
        If top Then
            ' The gloss covers the top 45 percent, so a 20 px bar gets a 9 px strip.
            Dim rectGloss As Rectangle = New Rectangle(rect.X, rect.Y, rect.Width, Math.Truncate(rect.Height * 0.45))
            Dim gradientBlendGloss As ColorBlend = GetGradientBlend3( _
                New Single() {0.0!, 0.3!, 1.0!}, _
                New Single() {0.5!, 0.4!, 0.3!}, _
                Color.White)
            Using brushGloss As LinearGradientBrush = Me.GetHorizBrush(rectGloss, gradientBlendGloss)
                g.FillRectangle(brushGloss, rectGloss)
            End Using
        End If

    End Sub

    ''' <summary>
    '''  Gets the linear gradient brush using the given rectangle and blend.
    ''' </summary>
    Private Function GetHorizBrush(ByVal rect As Rectangle, ByVal blend As ColorBlend) As LinearGradientBrush
        ' The two colours passed here are replaced by InterpolationColors, so only the
        ' rectangle and direction matter.
        Dim brush As LinearGradientBrush = New LinearGradientBrush(rect, Color.White, Color.White, LinearGradientMode.Horizontal)
        brush.GammaCorrection = True
        brush.InterpolationColors = blend
        Return brush
    End Function

    ''' <summary>
    '''  Gets the linear gradient brush using the given rectangle and blend.
    ''' </summary>
    Private Function GetVertBrush(ByVal rect As Rectangle, ByVal blend As ColorBlend) As LinearGradientBrush
        Dim brush As LinearGradientBrush = New LinearGradientBrush(rect, Color.White, Color.White, LinearGradientMode.Vertical)
        brush.GammaCorrection = True
        brush.InterpolationColors = blend
        Return brush
    End Function

#End Region

#End Region

End Class
