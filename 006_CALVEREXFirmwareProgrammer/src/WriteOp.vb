' Describes one record to be written: its source line, its record address, the address it maps to
' in memory, its bytes, and running counts of successes and failures. MemoryBank and MemoryRegion
' report into it through Successes and AddError, and Merge folds another op's counts and sample
' ops into this one. GetErrorAddressString turns the stored sample ops for a code into report
' text.
Imports System.Text
Imports CALVEREX.FirmwareProgrammer.Conversions
Public Class WriteOp
    ''' <summary>
    ''' The line of the source text that the record came from, as printed by GetErrorAddressString.
    ''' </summary>
    Public LineNumber As Integer
    ''' <summary>
    ''' The record address as given; MappedAddress is the bank location that MemoryBank.WriteOp
    ''' starts from.
    ''' </summary>
    Public StartAddress32 As Integer
    Public MappedAddress As Integer
    Public Data As Byte()
    ''' <summary>
    ''' Counts stored bytes, since MemoryRegion.WriteOp adds numBytesPerLoc for each location.
    ''' </summary>
    Public Successes As Integer
    Private _errorCodes As New WriteErrorCodeCollection
    Public ReadOnly Property ErrorCodes As WriteErrorCodeCollection
        Get
            Return Me._errorCodes
        End Get
    End Property
    Public ReadOnly Property ErrorOps As Dictionary(Of WriteErrorCode, List(Of WriteOp))
        Get
            Return Me._errorCodes.ErrorOps
        End Get
    End Property
    Public ReadOnly Property NumBytes As Integer
        Get
            Return Me.Data.Length
        End Get
    End Property
    ''' <summary>
    ''' Grows by one per AddError call, by the remaining byte count in FailRemaining, and by the
    ''' merged op's failures in Merge.
    ''' </summary>
    Private _failures As Integer
    Public ReadOnly Property Failures As Integer
        Get
            Return _failures
        End Get
    End Property

    Public Sub New()
    End Sub
    Public Sub New(lineNumber As Integer, address32 As Integer, data As String)
        Me.New(lineNumber, address32, HexToBytes(data))
    End Sub
    Public Sub New(lineNumber As Integer, address32 As Integer, data As Byte())
        Me.LineNumber = lineNumber
        Me.StartAddress32 = address32
        Me.Data = data
    End Sub

    ''' <summary>
    ''' Adds the key first because WriteErrorCodeCollection.AddError increments through the base
    ''' indexer. Each call also stores Me as a sample op for code, up to the collection's cap.
    ''' </summary>
    Public Sub AddError(code As WriteErrorCode)
        If Not _errorCodes.ContainsKey(code) Then
            _errorCodes.Add(code, 0)
        End If
        Me.ErrorCodes.AddError(code, Me, 1)
        _failures += 1
    End Sub

    ''' <summary>
    ''' Adds result's count for each code and stores result itself as a sample, then adds its
    ''' successes and failures.
    ''' </summary>
    Public Sub Merge(result As WriteOp)
        If Me.ErrorCodes Is Nothing Then
            _errorCodes = New WriteErrorCodeCollection
        End If
        Me.ErrorCodes.Merge(result)
        Me.Successes += result.Successes
        _failures += result.Failures
    End Sub

    ''' <summary>
    ''' Fails every byte not yet counted as a success: 16 data bytes with 10 successes add 6
    ''' failures under code.
    ''' </summary>
    Public Sub FailRemaining(code As WriteErrorCode)
        If Not _errorCodes.ContainsKey(code) Then
            _errorCodes.Add(code, 0)
        End If
        Dim numFailures = Me.NumBytes - Me.Successes
        Me.ErrorCodes.AddError(code, Me, numFailures)
        _failures += numFailures
    End Sub

    ''' <summary>
    ''' Lists at most five sample ops, each with its own count for code, its line, and its record
    ''' address in hex of at least two digits. Range errors omit the mapped address. When more than
    ''' five samples are stored, a "...(more)..." line is added.
    ''' </summary>
    Public Function GetErrorAddressString(code As WriteErrorCode) As String
        If Me.ErrorCodes Is Nothing Then Return ""
        If Not Me.ErrorCodes.ContainsKey(code) Then Return ""

        Dim rv As New StringBuilder
        Dim i = 0
        For Each op As WriteOp In Me.ErrorOps(code)
            If i > 0 Then rv.AppendLine("")
            If i < 5 Then
                rv.AppendFormat("  {0} at line {1}, ", op.ErrorCodes(code), op.LineNumber)
                rv.AppendFormat("record starting at {0:X2}", op.StartAddress32)
                If Not (code = WriteErrorCode.AddressOutOfRange Or code = WriteErrorCode.BankOutOfRange) Then
                    rv.AppendFormat(" (=> {0:X2})", op.MappedAddress)
                End If
            End If
            i += 1
        Next
        If i > 5 Then
            rv.Append("  ...(more)...")
        End If
        Return rv.ToString
    End Function

End Class
