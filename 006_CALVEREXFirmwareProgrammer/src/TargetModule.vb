Imports System.Text.RegularExpressions

''' <summary>
''' Represents a target module.
''' </summary>
''' <remarks>Can be used to break down the part number and revision into a description of a target.</remarks>
Public Class TargetModule
    ''' <summary>
    ''' One module type: how its reply is recognised, which chip and bootloader chip it uses, and
    ''' its baud rate.
    ''' </summary>
    Public Description As String
    Public TargetChip As TargetChips
    ''' <summary>
    ''' Defaults to Header when the shorter constructors are used.
    ''' </summary>
    Public BootloaderTargetChip As TargetChips
    Public Identifiers As List(Of String)
    Public BootloaderIdentifier As String
    Public Bootloader As IntelHexRecords.clsIntelHexFile
    Public BootloaderDetected As Boolean
    Public DiagnosticBaudRate As DiagnosticBaudRates

    ''' <summary>
    ''' Instantiates a new TargetModule.
    ''' </summary>
    ''' <param name="description">The name of the module.</param>
    ''' <param name="identifiers">A list of other ways to identify this target.  Can be regular expressions.</param>
    ''' <param name="target">The target to load by default.</param>
    ''' <param name="bootloaderTarget">The target for the bootloader.</param>
    ''' <param name="baud">The serial baud rate to use when communicating with this target.</param>
    Public Sub New(ByVal description As String, ByVal identifiers As String(), ByVal target As TargetChips, ByVal bootloaderTarget As TargetChips, ByVal baud As DiagnosticBaudRates)
        Me.Description = description
        TargetChip = target
        BootloaderTargetChip = bootloaderTarget

        ' With no identifiers, the description becomes the only identifier. An empty first entry
        ' is replaced by the description, which also changes the caller's array.
        If identifiers Is Nothing OrElse identifiers.Length = 0 Then
            Dim list() As String = {description}
            identifiers = list
        ElseIf identifiers(0) = "" Then
            identifiers(0) = description
        End If

        Me.Identifiers = New List(Of String)
        Me.Identifiers.AddRange(identifiers)

        DiagnosticBaudRate = baud
    End Sub

    Public Sub New(ByVal description As String, ByVal identifiers As String(), ByVal target As TargetChips, ByVal baud As DiagnosticBaudRates)
        Me.New(description, identifiers, target, TargetChips.Header, baud)
    End Sub

    Public Sub New(ByVal description As String, ByVal target As TargetChips, ByVal baud As DiagnosticBaudRates)
        Me.New(description, Nothing, target, baud)
    End Sub

    Public Function CreateChipMemory(ByVal description As String, ByVal version As String) As ChipMemory
        Return CreateTarget(description, version).Chip
    End Function

    Public Function CreateTarget(ByVal description As String, ByVal version As String) As ITarget
        ' Uses the bootloader chip when the description matches BootloaderIdentifier, and the main
        ' chip otherwise.
        If IsBootloader(description) Then
            Return CreateBootloaderTarget(version)
        Else
            ' New Version throws on Nothing or a malformed string such as "1" or "a.b".
            Return TargetFactory.CreateTarget(TargetChip, New Version(version))
        End If
    End Function

    Public Function CreateBootloaderChipByVal(ByVal version As String) As ChipMemory
        Return CreateBootloaderTarget(version).Chip
    End Function

    Public Function CreateBootloaderTarget(ByVal version As String) As ITarget
        ' Throws when BootloaderTargetChip is Header, because the factory has no case for it.
        Return TargetFactory.CreateTarget(BootloaderTargetChip, New Version(version))
    End Function

    ''' <summary>
    ''' Determines if a given description matches with this module.
    ''' </summary>
    ''' <param name="description">The target information, as returned by the target.</param>
    ''' <returns>True if the TargetModule matches the target with the given description.</returns>
    Public Function IsMatch(ByVal description As String, ByVal version As String) As Boolean
        For Each identifier As String In Identifiers
            ' Each identifier must be bounded by the start or end of the text, whitespace or a
            ' non-word character. So "MC" matches "MC 2.1" but not "MCC". Identifiers are regex
            ' patterns and are inserted unescaped.
            Dim regex As New Regex(String.Format("(^|\s|\W)+{0}(\s|\W|$)+", identifier))
            If regex.IsMatch(description) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' True only when a bootloader identifier is set and found with the same boundary rule as
    ''' IsMatch.
    ''' </summary>
    Public Function IsBootloader(ByVal description As String) As Boolean
        If BootloaderIdentifier Is Nothing Then Return False
        If BootloaderIdentifier = "" Then Return False

        Dim regex As New Regex(String.Format("(^|\s|\W)+{0}(\s|\W|$)+", BootloaderIdentifier))

        If regex.IsMatch(description) Then
            ' Side effect: once set, this flag is never cleared here.
            BootloaderDetected = True
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsPic() As Boolean
        ' Decided by the chip enum name alone, ignoring case.
        Return TargetChip.ToString.ToUpper.Contains("PIC")
    End Function

End Class

''' <summary>
''' A collection of target modules, containing prefixes and targets.
''' </summary>
Public Class TargetModuleCollection

#Region " Private Fields "

    ''' <summary>
    ''' Shared list, replaced whenever New runs.
    ''' </summary>
    Private Shared _list As List(Of TargetModule)
    Private Shared _instance As TargetModuleCollection

#End Region

#Region " Constructors "

    Public Sub New()
        _list = New List(Of TargetModule)

        'Add main programmers.
        AddTarget("MCC/MCCLC", TargetChips.C8051F130, DiagnosticBaudRates.B38400, New String() {"MCC"})
        AddTarget("LCU", TargetChips.C8051F130, DiagnosticBaudRates.B19200, New String() {"ULC"})
        AddTarget("UDACT", TargetChips.DS89C450, DiagnosticBaudRates.B19200)
        AddTarget("NCA/NTWK", TargetChips.C8051F130, DiagnosticBaudRates.B115000, New String() {"Network"})
        ' The only module with a bootloader. A reply naming C8051F130 also selects it.
        AddTarget("MC", TargetChips.C8051F130, DiagnosticBaudRates.B38400, New String() {"MC"}, TargetChips.C8051F130Bootloader, "C8051F130")

        'Add Versa Control targets (non-header).
        AddTarget("PDC", TargetChips.W78E54, DiagnosticBaudRates.B19200)
        AddTarget("PC", TargetChips.W78E54, DiagnosticBaudRates.B19200)

        AddTarget("SRM", TargetChips.W78E58, DiagnosticBaudRates.B19200)

        AddTarget("FDM", TargetChips.W77E516, DiagnosticBaudRates.B19200, New String() {"FDM", "FDC"})

        AddTarget("PTUM", TargetChips.PIC16F883, DiagnosticBaudRates.B19200)
    End Sub

    Private Sub AddTarget(ByVal description As String, ByVal target As TargetChips, ByVal baud As DiagnosticBaudRates)
        _list.Add(New TargetModule(description, target, baud))
    End Sub

    Private Sub AddTarget(ByVal description As String, ByVal target As TargetChips, ByVal baud As DiagnosticBaudRates, ByVal identifiers As String())
        _list.Add(New TargetModule(description, identifiers, target, baud))
    End Sub

    Private Sub AddTarget(ByVal description As String, ByVal target As TargetChips, ByVal baud As DiagnosticBaudRates, ByVal identifiers As String(), ByVal bootloaderTarget As TargetChips, ByVal bootloaderIdentifier As String)
        Dim module1 As New TargetModule(description, identifiers, target, bootloaderTarget, baud)
        module1.BootloaderIdentifier = bootloaderIdentifier
        _list.Add(module1)
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Gets the TargetModule which matches a given description and version.
    ''' </summary>
    ''' <param name="description">The target information, as returned by the target.</param>
    ''' <returns>The TargetModule which matches the target with the given information.</returns>
    Public Shared Function GetModule(ByVal description As String, ByVal version As String) As TargetModule
        ' The list is built on first use.
        If _instance Is Nothing Then _instance = New TargetModuleCollection
        Dim result As TargetModule = Nothing

        ' Returns the first match in list order, or Nothing when no module matches. A module also
        ' matches on its bootloader identifier.
        For Each module1 As TargetModule In _list
            If module1.IsMatch(description, version) OrElse module1.IsBootloader(description) Then
                result = module1
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Gets a string of descriptions for the given target chip.
    ''' </summary>
    ''' <param name="target">The target to evaluate.</param>
    ''' <returns>A string of descriptions for the given target chip.</returns>
    Public Shared Function GetModulesForTarget(ByVal target As TargetChips) As String
        'Get the number of descriptions.
        Dim results As New List(Of String)
        ' The list is built on first use.
        If _instance Is Nothing Then _instance = New TargetModuleCollection
        For Each module1 As TargetModule In _list
            If module1.TargetChip = target Then
                ' Duplicate descriptions are listed once.
                If Not results.Contains(module1.Description) Then results.Add(module1.Description)
            End If
        Next

        ' C8051F130 gives "MCC/MCCLC, LCU, NCA/NTWK or MC", and a chip with no modules gives
        ' "(none)".
        Select Case results.Count
            Case 0
                Return "(none)"
            Case 1
                Return results(0)
            Case Else
                Dim sb As String = ""
                For i As Integer = 0 To results.Count - 1
                    If i = 0 Then
                        'Do nothing.
                    ElseIf i = results.Count - 1 Then
                        sb += " or "
                    Else
                        sb += ", "
                    End If

                    sb += results(i)
                Next
                Return sb
        End Select
    End Function

#End Region

End Class
