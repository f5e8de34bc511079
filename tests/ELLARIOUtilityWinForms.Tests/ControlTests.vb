Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports ELLARIO.Utility.ApplicationUtility
Imports ELLARIO.Utility.WinForms
Imports ELLARIO.Utility.WinForms.Extensions
Imports ELLARIO.Utility.WinForms.FormsUtility
Imports ELLARIO.Utility.WinForms.Settings

''' <summary>
''' Exercises the WinForms controls inside Ui.Run's shown form on an STA thread, pumping messages
''' between steps so that timers and layout run.
''' </summary>
Public Class ControlTests

    <Fact>
    Public Sub ProgressBarEx_ShowsTheValueAndAnimatesTowardsIt()
        Ui.Run(
            Sub(form)
                Dim bar As New ProgressBarEx With {.Width = 400, .Height = 30}
                form.Controls.Add(bar)
                ' Value sets the underlying ProgressBar at once, while SoftValue animates towards
                ' it.
                bar.Value = 60
                Assert.Equal(60, CType(bar, ProgressBar).Value)
                Ui.Pump(150)
                ' After 150 ms the soft value is expected partway between 0 and 60; after a
                ' further 600 ms it must have arrived at 60.
                Assert.InRange(bar.SoftValue, 1, 59)
                Ui.Pump(600)
                Assert.Equal(60, bar.SoftValue)

                ' With the Bounce transition the animation must still settle on exactly 80 within
                ' 700 ms.
                bar.SoftIncreaseTransition = TransitionTypes.Bounce
                bar.Value = 80
                Ui.Pump(700)
                Assert.Equal(80, bar.SoftValue)
                ' Decreases jump at once by default (no decrease time).
                bar.Value = 10
                Assert.Equal(10, bar.SoftValue)
                ' A slow marquee still gets a timer interval of at least 1 ms.
                bar.MarqueeAnimationSpeed = 3
                ' Pumping lets the marquee timer tick; any exception it raised would fail the test
                ' through Ui.Run.
                Ui.Pump(300)
            End Sub)
    End Sub

    <Fact>
    Public Sub UnTabControl_HidesAndRestoresTabHeaders()
        Ui.Run(
            Sub(form)
                Dim tabs As New UnTabControl With {.Size = New Size(300, 200)}
                tabs.TabPages.Add("One")
                tabs.TabPages.Add("Two")
                form.Controls.Add(tabs)
                ' Hiding the headers is done by switching the control to Multiline.
                tabs.ShowTabHeaders = False
                Assert.True(tabs.Multiline)
                tabs.SelectedTab = tabs.TabPages(1)
                Assert.Equal(1, tabs.SelectedIndex)
                Ui.Pump(100)
                ' After layout, the selected page covers the whole client rectangle, leaving no
                ' room for headers.
                Assert.Equal(tabs.ClientRectangle, tabs.TabPages(1).Bounds)
                tabs.ShowTabHeaders = True
                Assert.False(tabs.Multiline)
                Ui.Pump(100)
                ' With the headers back, the page starts below the header strip, 10 to 40 pixels
                ' from the top.
                Assert.InRange(tabs.TabPages(1).Top, 10, 40)
                ' Hiding twice, or hiding at the start, keeps the Multiline the headers come back with.
                tabs.ShowTabHeaders = False
                tabs.ShowTabHeaders = False
                tabs.ShowTabHeaders = True
                Assert.False(tabs.Multiline)
                ' A control that starts as Multiline keeps that setting after a hide-and-show
                ' round trip.
                Dim multi As New UnTabControl With {.Multiline = True}
                form.Controls.Add(multi)
                multi.ShowTabHeaders = False
                multi.ShowTabHeaders = True
                Assert.True(multi.Multiline)
            End Sub)
    End Sub

    ''' <summary>
    ''' The object handed to the editor through the descriptor context.
    ''' </summary>
    Private Class Holder
        Public Property Moment As DateTime
    End Class

    ''' <summary>
    ''' Stands for the PropertyGrid: drops the editor's control down and lets the user act on it.
    ''' </summary>
    Private Class GridService
        Implements IWindowsFormsEditorService, IServiceProvider, ITypeDescriptorContext
        ''' <summary>
        ''' Set for each case; DropDownControl calls it directly, so EditValue returns only after
        ''' the simulated user has acted.
        ''' </summary>
        Public UserAction As Action(Of Control)
        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
        End Sub
        Public Sub DropDownControl(control As Control) Implements IWindowsFormsEditorService.DropDownControl
            UserAction(control)
        End Sub
        Public Function ShowDialog(dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
            ' Only drop-down editing is tested, so no dialog is ever shown.
            Return DialogResult.None
        End Function
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            ' Only the editor service is offered; a request for any other service gets Nothing.
            Return If(serviceType Is GetType(IWindowsFormsEditorService), Me, Nothing)
        End Function
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        ''' <summary>
        ''' Instance is a new Holder, while PropertyDescriptor and Container stay Nothing.
        ''' </summary>
        Public ReadOnly Property Instance As Object = New Holder() Implements ITypeDescriptorContext.Instance
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
    End Class

    ''' <summary>
    ''' Depth-first search of all descendants, each parent before its children, matching by runtime
    ''' type.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(CType(child, T))
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    <Fact>
    Public Sub DateTimePickerEditor_EditsDateAndTime_OkKeepsCancelDiscards()
        Ui.Run(
            Sub(form)
                Dim editor As New DateTimePickerEditor()
                Dim grid As New GridService()
                Dim start As New DateTime(2020, 1, 15, 10, 0, 0)
                Dim picked As New DateTime(2021, 6, 30, 14, 45, 0)
                ' The editor must ask the grid for a drop-down, not a modal dialog.
                Assert.Equal(UITypeEditorEditStyle.DropDown, editor.GetEditStyle(grid))

                For Each buttonText In New String() {"OK", "Cancel"}
                    grid.UserAction =
                        Sub(ctl)
                            ' The time picker is set 29 days off, so the right date can only come
                            ' from the calendar pick that follows.
                            Find(Of DateTimePicker)(ctl)(0).Value = picked.AddDays(-29)
                            ' A day picked in the calendar keeps the time of day.
                            Dim cal = Find(Of MonthCalendar)(ctl)(0)
                            cal.SetDate(picked.Date)
                            ' The protected OnDateSelected is invoked by reflection to raise
                            ' DateSelected, as a user's pick in the calendar would.
                            GetType(MonthCalendar).GetMethod("OnDateSelected", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(cal, New Object() {New DateRangeEventArgs(picked.Date, picked.Date)})
                            ' Button texts are compared without "&", so mnemonic markers do not
                            ' matter.
                            Find(Of Button)(ctl).Find(Function(b) b.Text.Replace("&", "") = buttonText).PerformClick()
                        End Sub
                    Dim result = editor.EditValue(grid, grid, start)
                    ' OK must return the calendar's date with the picker's time of day, which
                    ' together make picked; Cancel must hand back start unchanged.
                    Assert.Equal(If(buttonText = "OK", picked, start), result)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub EnumLib_BindsTheEnumToAListAndSelects()
        Ui.Run(
            Sub(form)
                Dim combo As New ComboBox()
                form.Controls.Add(combo)
                ' The third argument chooses the selected item, given here as an enum value.
                EnumLib.FillListControl(GetType(UpdateFrequency), combo, UpdateFrequency.Weekly)
                Assert.Equal(5, combo.Items.Count)
                Assert.Equal(UpdateFrequency.Weekly, combo.SelectedValue)
                Assert.Equal("Weekly", combo.Text)
                ' The selection can also be given as a name string, which is mapped to the enum
                ' value.
                EnumLib.FillListControl(GetType(UpdateFrequency), combo, "Daily")
                Assert.Equal(UpdateFrequency.Daily, combo.SelectedValue)
            End Sub)
    End Sub

    <Fact>
    Public Sub FormSettingsManager_SavesAndRestoresSizeAndPlace()
        ApplicationInfo.ProductName = "ELLARIOUtilityWinForms.Tests"
        ' A GUID-based form name gives a settings entry that no earlier run can have written.
        Dim name = "Form" & Guid.NewGuid().ToString("N")
        Ui.Run(
            Sub(form)
                ' A Manual start position keeps the given Location, and the form is shown and
                ' pumped so its bounds are real before saving.
                Using saved As New Form With {.Name = name, .StartPosition = FormStartPosition.Manual, .Location = New Point(40, 30), .Size = New Size(320, 240)}
                    saved.Show()
                    Ui.Pump(30)
                    FormSettingsManager.SaveSettings(saved)
                End Using
                ' A second form with the same Name must take on the saved size and position.
                Using restored As New Form With {.Name = name, .StartPosition = FormStartPosition.Manual}
                    FormSettingsManager.ApplySettings(restored)
                    Assert.Equal(New Size(320, 240), restored.Size)
                    Assert.Equal(New Point(40, 30), restored.Location)
                End Using
                ' A form whose name has no saved entry keeps its own size.
                Using unknown As New Form With {.Name = "Other" & name, .Size = New Size(123, 111)}
                    FormSettingsManager.ApplySettings(unknown)
                    Assert.Equal(New Size(123, 111), unknown.Size)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Ellipsize_ShortensTextToTheWidth()
        Ui.Run(
            Sub(form)
                Dim text = "A long piece of text that does not fit"
                ' The text is shortened to fit 80 pixels in the form's font.
                Dim shortened = text.Ellipsize(80, form.Font)
                Assert.True(shortened.Length < text.Length)
                ' Either three dots or an ellipsis character is accepted; NUL characters at the
                ' end are trimmed before checking.
                Assert.True(shortened.EndsWith("...") OrElse shortened.TrimEnd(ChrW(0)).EndsWith("…"))
                ' Text that already fits comes back unchanged.
                Assert.Equal("Fits", "Fits".Ellipsize(200, form.Font))
                Dim withEllipsis = "Wait… a long piece of text that does not fit".Ellipsize(80, form.Font)
                ' Text that already contains an ellipsis must still be cut to fit; only the part
                ' before the first NUL is measured.
                Assert.True(TextRenderer.MeasureText(withEllipsis.Split(ChrW(0))(0), form.Font).Width <= 80)
            End Sub)
    End Sub

End Class
