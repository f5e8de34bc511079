Namespace Extensions
Public Module StringExtensions
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Ellipsize(ByVal text As String, _
ByVal width As Integer, ByVal font As System.Drawing.Font, _
ByVal formatflags As System.Windows.Forms.TextFormatFlags) As String
        ' Assume ToString() uses “...” and store its width. 
        Dim ws1 As Integer, ws2 As Integer, es As Integer
        ' ModifyString writes the cut text into the string's own buffer. The copies keep the
        ' caller's string unchanged.
        Dim t1 As String = String.Copy(text)
        Dim t2 As String = String.Copy(text)

        Dim ellipsisSize As System.Drawing.Size = _
TextRenderer.MeasureText("...", font)
        ws1 = ellipsisSize.Width

        ellipsisSize = TextRenderer.MeasureText("…", font)
        ws2 = ellipsisSize.Width

        ' Extra width "..." needs over "…". For example, 15 and 9 give 6, so the second pass is
        ' allowed 6 more.
        es = ws1 - ws2
        ' If either measurement is zero, no extra width is given.
        If ws1 = 0 Or ws2 = 0 Then es = 0

        ' Draw a regular ellipsized string to t1‘s value 
        ' while modifying the string itself so it fits on width 
        TextRenderer.MeasureText(t1, font, New System.Drawing.Size(width, 0), _
formatflags Or Windows.Forms.TextFormatFlags.ModifyString)

        ' Where TextRenderer leaves the string unchanged (Mono), cut it by hand until it fits.
        If t1 = text AndAlso TextRenderer.MeasureText(text, font).Width > width Then
            Do While t1.Length > 0 AndAlso TextRenderer.MeasureText(t1 & "...", font).Width > width
                t1 = t1.Substring(0, t1.Length - 1)
            Loop
            t1 &= "..."
        End If

        ' If TextRenderer replaced the string with “...” then 
        ' draw the string with “…” as well to t2‘s value 
        ' then compare. If t1=t2 then return t2 (a string with “…”) to target. 
        ' Otherwise, return t1 (string with “...”, which should show nothing). 
        If ws2 > 0 AndAlso t1.Contains("...") Then
            ' The wider limit makes up for the narrower "…" that replaces "..." after measuring.
            TextRenderer.MeasureText(t2, font, New System.Drawing.Size(width + es, 0), _
 formatflags Or TextFormatFlags.ModifyString)

            'fix width bug when forced ellipsizing
            If ws2 <> 0 Then
                ' Matching "..." followed by a null char targets only the ellipsis TextRenderer
                ' wrote at the cut point. A literal "..." inside the text is left alone.
                t2 = t2.Replace("..." & vbNullChar, "…" & vbNullChar)
            End If

            ' t2 is used only when the swap happened. Otherwise the "..." result in t1 is kept.
            If t2.Contains("…" & vbNullChar) Then t1 = t2
        End If

        Return t1
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Ellipsize(ByVal text As String, _
ByVal width As Integer, ByVal font As System.Drawing.Font) As String
        Return Ellipsize(text, width, font, TextFormatFlags.EndEllipsis)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Ellipsize(ByVal text As String, _
ByVal ctl As System.Windows.Forms.Control) As String
        ' Uses the control's full Width and Font with an end ellipsis.
        Return Ellipsize(text, ctl.Width, ctl.Font, TextFormatFlags.EndEllipsis)
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Ellipsize(ByVal text As String, _
ByVal ctl As System.Windows.Forms.Control, _
ByVal formatflags As System.Windows.Forms.TextFormatFlags) As String
        Return Ellipsize(text, ctl.Width, ctl.Font, formatflags)
    End Function

End Module
End Namespace
