Imports System.ComponentModel

''' <summary>
''' Provides a control for setting a Boolean value.
''' </summary>
''' <remarks>
''' Note: Do not set the Appearance property to Classic. Some display problems occur due the to control's transparency.
''' </remarks>
Public Class ToggleButton
	Inherits CheckBox

	''' <summary>
	''' Holds only what the Appearance property below was given. The base control keeps the
	''' Button appearance set in the constructor.
	''' </summary>
	Private _Appearance As Appearance

	Public Sub New()
		MyBase.New()
		' The toggle is always drawn as a push button. The Appearance property below never
		' passes a value to the base control.
		MyBase.Appearance = Appearance.Button
		' These defaults must match the DefaultValue attributes below, or the designer
		' serializes values that equal the defaults.
		_CheckedText = "Checked"
		_UncheckedText = "Unchecked"
		_IndeterminateText = "Unknown"
		_CheckedBackColor = SystemColors.GradientInactiveCaption
		_UncheckedBackColor = SystemColors.Control
		_IndeterminateBackColor = SystemColors.Control
		_CheckedForeColor = SystemColors.HotTrack
		_UncheckedForeColor = SystemColors.ControlText
		_IndeterminateForeColor = SystemColors.ActiveCaption
		' Called after the defaults are set, so a new control already shows the Unchecked text
		' and colors.
		UpdateAppearance()
	End Sub

	''' <summary>
	''' Gets or sets the text associated with this control when the CheckState is Checked
	''' </summary>
	<DefaultValue("Checked")> <Category("Toggle")> Public Property CheckedText() As String

	''' <summary>
	''' Gets or sets the ForeColor of this control when the CheckState is Checked 
	''' </summary>
	<DefaultValue(GetType(Color), "HotTrack"), Category("Toggle")> Public Property CheckedForeColor() As Color

	''' <summary>
	''' Gets or sets the BackColor of this control when the CheckState is Checked
	''' </summary>
	<DefaultValue(GetType(Color), "GradientInactiveCaption"), Category("Toggle")> Public Property CheckedBackColor() As Color

	''' <summary>
	''' Gets or sets the text associated with this control when the CheckState is Unchecked.
	''' </summary>
	<DefaultValue("Unchecked"), Category("Toggle")> Public Property UncheckedText() As String

	''' <summary>
	''' Gets or sets the BackColor of this control when the CheckState is Unchecked
	''' </summary>
	<DefaultValue(GetType(Color), "Control"), Category("Toggle")> Public Property UncheckedBackColor() As Color

	''' <summary>
	''' Gets or sets the ForeColor of this control when the CheckState is Unchecked
	''' </summary>
	<DefaultValue(GetType(Color), "ControlText"), Category("Toggle")> Public Property UncheckedForeColor() As Color

	''' <summary>
	''' Gets or sets the Text for this control when the CheckState is Indeterminate
	''' </summary>
	<DefaultValue(GetType(String), "Unknown"), Category("Toggle")> Public Property IndeterminateText() As String

	''' <summary>
	''' Gets or sets the BackColor of this control when the CheckState is Indeterminate
	''' </summary>
	<DefaultValue(GetType(Color), "Control"), Category("Toggle")> Public Property IndeterminateBackColor() As Color

	''' <summary>
	''' Gets or sets the ForeColor of this control when the CheckState is Indeterminate
	''' </summary>
	<DefaultValue(GetType(Color), "ActiveCaption"), Category("Toggle")> Public Property IndeterminateForeColor() As Color

	''' <summary>
	''' Hidden from the designer because UpdateAppearance overwrites Text on every check-state
	''' change.
	''' </summary>
	<Browsable(False)> Public Overrides Property Text() As String
		Get
			Return (MyBase.Text)
		End Get
		Set(ByVal Value As String)
			MyBase.Text = Value
		End Set
	End Property

	''' <summary>
	''' Hidden for the same reason as Text: each state sets its own ForeColor.
	''' </summary>
	<Browsable(False)> Public Overrides Property ForeColor() As Color
		Set(ByVal Value As Color)
			MyBase.ForeColor = Value
		End Set
		Get
			Return (MyBase.ForeColor)
		End Get
	End Property

	''' <summary>
	''' Hidden for the same reason as Text: each state sets its own BackColor.
	''' </summary>
	<Browsable(False)> Public Overrides Property BackColor() As Color
		Set(ByVal Value As Color)
			MyBase.BackColor = Value
		End Set
		Get
			Return (MyBase.BackColor)
		End Get
	End Property

	''' <summary>
	''' Overloads hides the base property by signature, so a call through a CheckBox reference
	''' reaches the base Appearance instead.
	''' </summary>
	<Browsable(False)> Public Overloads Property Appearance() As Appearance
		Get
			Return _Appearance
		End Get
		Set(ByVal value As Appearance)
			_Appearance = value
		End Set
	End Property

	''' <summary>
	''' The look is updated before base raises CheckStateChanged, so handlers already see the
	''' new text and colors.
	''' </summary>
	Protected Overrides Sub OnCheckStateChanged(ByVal e As System.EventArgs)
		UpdateAppearance()
		MyBase.OnCheckStateChanged(e)
	End Sub

	''' <summary>
	''' The text and color properties are plain auto-properties. Changing one shows only at the
	''' next check-state change.
	''' </summary>
	Private Sub UpdateAppearance()

		Select Case CheckState
			Case CheckState.Checked
				Me.Text = CheckedText
				Me.ForeColor = CheckedForeColor
				Me.BackColor = CheckedBackColor
			Case CheckState.Unchecked
				Me.Text = UncheckedText
				Me.ForeColor = UncheckedForeColor
				Me.BackColor = UncheckedBackColor
			Case CheckState.Indeterminate
				Me.Text = IndeterminateText
				Me.ForeColor = IndeterminateForeColor
				Me.BackColor = IndeterminateBackColor
		End Select
	End Sub
End Class
