' Shows the current operations in a grid by serializing the OperationManager to XML in memory,
' loading that XML into a DataSet and binding the grid to one of the inferred tables.
Imports System.IO
Imports System.Xml.Serialization

Namespace Actions
Public Class OperationManagerResultsBox

    Private Sub OperationManagerResultsBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '--> Serialize to MemoryStream.
        Dim ser As New XmlSerializer(GetType(OperationManager))
        Dim stream As New MemoryStream
        ser.Serialize(stream, OperationManager.GetInstance)

        '--> Create new DataSet.
        Dim ds As New DataSet("Root")
        ' Rewinds the stream after writing so ReadXml parses from the first byte.
        stream.Position = 0
        ds.ReadXml(stream)
        stream.Close()

        '--> Add DataSource Settings To DataBindings.
        BindingSource1.DataSource = ds
        ' Binds the fourth table that ReadXml inferred from the serialized structure.
        BindingSource1.DataMember = ds.Tables(3).TableName
        DataGridView1.DataSource = BindingSource1
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub
End Class
End Namespace
