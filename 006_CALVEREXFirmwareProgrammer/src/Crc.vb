''' <summary>
''' Computes a CRC bit by bit from the usual parameter set: width, polynomial, initial register,
''' input and output reflection, and final XOR. Init loads the register with the initial value and
''' sets Initialized; without it the register starts at zero. The Add overloads feed bytes, from a
''' byte array or a hex string, through the register, and Total then applies output reflection and
''' the final XOR. MakeTable gives the table entry for one byte value under the same parameters, and
''' Test checks the setup against the ASCII digits 1 to 9. The one-argument constructor fixes
''' reflected CRC-16 parameters with polynomial &amp;H8005.
''' </summary>
Public Class Crc
    Const polycrc16 As Integer = &H8005
    Const testcrc16 As Integer = &HBB3D
    Private _width As Integer
    Private _poly As Integer
    Private _init As Integer
    Private _reflectIn As Boolean
    Private _reflectOut As Boolean
    Private _xOrOut As Integer
    Private _initialized As Boolean
    ''' <summary>
    ''' Working register; only the low _width bits are kept after each shift in Add.
    ''' </summary>
    Private _reg As Long
    Public ReadOnly Property Initialized As Boolean
        Get
            Return _initialized
        End Get
    End Property
    ' Initialize crc-16 on construction
    ' Parameters width, poly, init, refin, refot, xorout
    Public Sub New(ByVal width As Integer)
        ' With width 16 these are the well-known CRC-16/ARC parameters: polynomial &H8005, init 0,
        ' reflected input and output, no final XOR.
        _width = width
        _poly = polycrc16
        _init = 0
        _reflectIn = True
        _reflectOut = True
        _xOrOut = 0
    End Sub
    Public Sub New(ByVal width As Integer, ByVal poly As Integer, _
                                           ByVal init As Integer, _
                                           ByVal refin As Boolean, _
                                           ByVal refOut As Boolean, _
                                           ByVal xorOut As Integer)
        _width = width
        _poly = poly
        _init = init
        _reflectIn = refin
        _reflectOut = refOut
        _xOrOut = xorOut
    End Sub


    ' simple bitmask
    Private Function bitmask(ByVal pos As Integer) As Long
        Return 1 << pos
    End Function

    ' Reflect v, (b) = number of bits
    Private Function Reflect(ByVal v As Long, ByVal b As Integer) As Long
        ' Reverses the low b bits of v and leaves higher bits unchanged, e.g. Reflect(&H01, 8)
        ' gives &H80 and Reflect(&HB, 4) gives &HD.
        Dim t As Long = v
        Dim i As Integer

        For i = 0 To b - 1
            If ((t And 1) <> 0) Then
                v = v Or bitmask(b - 1 - i)
            Else
                v = v And Not bitmask(b - 1 - i)
            End If
            t >>= 1
        Next
        Return v
    End Function

    ' Return a mask for Width values
    Private Function widmask() As Long
        ' All-ones mask of _width bits built in two steps, e.g. width 16 gives &HFFFF.
        Return (((1 << (_width - 1)) - 1) << 1) Or 1
    End Function

    Public Sub Init()
        _initialized = True
        _reg = _init
    End Sub

    Public Sub Add(ByVal ch As Integer)
        Dim topbit As Long
        Dim i As Integer
        Dim lng As Long = ch
        topbit = bitmask(_width - 1)

        If _reflectIn Then
            lng = Reflect(lng, 8)
        End If
        ' The byte is XORed into the top eight bits of the register; each of the eight shifts then
        ' XORs in the polynomial when the bit leaving the top was set.
        _reg = _reg Xor (lng << (_width - 8))

        For i = 0 To 7
            If ((_reg And topbit) <> 0) Then
                _reg = (_reg << 1) Xor _poly
            Else
                _reg <<= 1
            End If
            ' Masking after each shift drops the bit pushed past the width.
            _reg = _reg And widmask()
        Next
    End Sub

    Public Sub AddBytes(ByVal bytes() As Byte)
        For Each b As Byte In bytes
            Add(b)
        Next
    End Sub
    Public Sub Add(ByVal hexString As String)
        Dim bytes() As Byte = HexToBytes(hexString)
        If bytes Is Nothing Then
            ' Odd digit counts, after spaces are removed, are rejected; "31 32" becomes bytes &H31
            ' and &H32.
            Throw New ArgumentException("Hex string must contain an even number of digits.", "hexString")
        End If
        For Each bt As Byte In bytes
            Add(bt)
        Next

    End Sub

    Public Sub Add(ByVal blk() As Byte)
        Dim i As Integer

        For i = 0 To blk.Length - 1
            Add(blk(i))
        Next
    End Sub


    Public ReadOnly Property Total() As Long
        Get
            If _reflectOut Then
                Return (_xOrOut Xor Reflect(_reg, _width))
            Else
                Return (_xOrOut Xor _reg)
            End If
        End Get
    End Property

    Public Function MakeTable(ByVal index As Integer) As Integer
        Dim i As Integer

        Dim topbit As Long
        topbit = bitmask(_width - 1)
        Dim innerbyte As Long
        innerbyte = index

        If _reflectIn Then
            innerbyte = Reflect(innerbyte, 8)
        End If
        Dim inner As Long
        ' The same eight shifts as Add, starting from a register holding only the index byte, with
        ' the mask applied once at the end.
        inner = innerbyte << (_width - 8)
        For i = 0 To 7
            If ((inner And topbit) <> 0) Then
                inner = (inner << 1) Xor _poly
            Else
                inner <<= 1
            End If
        Next


        If (_reflectIn) Then
            inner = Reflect(inner, _width)
        End If
        Return CInt(inner And widmask())
    End Function

    ''' <summary>
    ''' Runs Init on the ASCII digits "123456789" and compares result with Total, after output
    ''' reflection and the final XOR.
    ''' </summary>
    Public Function Test(ByVal result As Integer) As Boolean
        Dim bytes() As Byte = New Byte(8) {CByte(AscW("1")), _
                                               CByte(AscW("2")), _
                                               CByte(AscW("3")), _
                                               CByte(AscW("4")), _
                                               CByte(AscW("5")), _
                                               CByte(AscW("6")), _
                                               CByte(AscW("7")), _
                                               CByte(AscW("8")), _
                                               CByte(AscW("9"))}
        'Check result...
        Me.Init()
        Me.Add(bytes)
        ' Total is a Long compared with an Integer by value; with the default CRC-16 parameters
        ' and width 16 the expected value is &HBB3D, the testcrc16 constant.
        If Total = result Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function HexToBytes(ByVal sHex As String) As Byte()
        Dim s As String = sHex.Replace(" ", "")
        If (s.Length Mod 2 = 0) Then
            Dim sData(s.Length \ 2 - 1) As Byte
            ' Now fill the array
            For i As Integer = 0 To s.Length - 1 Step 2
                ' Non-hex characters make Convert.ToByte throw a FormatException.
                sData(i \ 2) = Convert.ToByte(s.Substring(i, 2), 16)
            Next
            Return sData
        End If
        Return Nothing
    End Function
End Class
