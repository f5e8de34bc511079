Namespace IntelHexRecords
''' <summary>
''' Record types as the two hex digits written in each record, compared as strings, not numbers.
''' </summary>
Public Class RecordTypes
    ''' <summary>
    ''' Record contains data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const Data As String = "00"

    ''' <summary>
    ''' Record is the end of the file.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const EOF As String = "01"

    ''' <summary>
    ''' Record contains extended 16 bit address.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const Extended16Bit As String = "02"
    Public Const ChangeBank As String = "04"
End Class
End Namespace
