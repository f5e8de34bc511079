Namespace IntelHexRecords
Partial Public Class DefaultHexRecordStatusCollection
    Inherits HexRecordStatusCollection

    ''' <summary>
    ''' Maps the single-letter response codes to a status and message; only "G" means success.
    ''' </summary>
    Public Sub New()
        BuildDefaultList()
    End Sub

    ''' <summary>
    ''' Collects every code in a temporary list first, then copies them into the inherited Responses
    ''' collection, so adding a code means adding one AddResponse line here.
    ''' </summary>
    Private Sub BuildDefaultList()
        Dim list = New List(Of HexRecordResponseCode)()
        ' Of the ten entries, this one alone maps to HexRecordStatus.Ok; each other code, the
        ' empty fallback included, maps to Error.
        AddResponse(list, "G", HexRecordStatus.Ok, "Record ok")
        AddResponse(list, "A", HexRecordStatus.Error, "Invalid address in record")
        AddResponse(list, "F", HexRecordStatus.Error, "Flash controller error")
        AddResponse(list, "H", HexRecordStatus.Error, "Invalid record format")
        AddResponse(list, "L", HexRecordStatus.Error, "Invalid record length")
        AddResponse(list, "P", HexRecordStatus.Error, "Failure to write to memory")
        AddResponse(list, "R", HexRecordStatus.Error, "Invalid record type")
        AddResponse(list, "S", HexRecordStatus.Error, "Invalid record checksum")
        AddResponse(list, "V", HexRecordStatus.Error, "Verify error")
        ' The empty code carries the message for an unrecognised response.
        AddResponse(list, "", HexRecordStatus.Error, "Invalid response code")
        ' Each entry is keyed by its own response string, so the empty string also becomes a key,
        ' and every code letter must appear only once.
        For Each item As HexRecordResponseCode In list
            Responses.Add(item.Response, item)
        Next
    End Sub

    ''' <summary>
    ''' Wraps the three values in one HexRecordResponseCode and appends it to the list it is given;
    ''' Responses is filled only later by BuildDefaultList.
    ''' </summary>
    Private Sub AddResponse(ByVal list As List(Of HexRecordResponseCode), ByVal response As String, ByVal status As HexRecordStatus, ByVal message As String)
        list.Add(New HexRecordResponseCode(response, status, message))
    End Sub
End Class
End Namespace
