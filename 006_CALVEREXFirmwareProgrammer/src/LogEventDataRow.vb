' A DataRow that keeps the original NLog event and its coloring rule beside its column values;
' LogEventDataTable creates it through NewRowFromBuilder.
Imports System
Imports System.Data

Public Class LogEventDataRow
   Inherits DataRow

   Public LogEventInfo As NLog.LogEventInfo
   Public ColoringRule As DataGridViewRowColoringRule
   Public Properties As SerializableDictionary(Of Object, Object)
   Private _table As LogEventDataTable

   Public Sub New(ByVal rowbuilder As DataRowBuilder)
       MyBase.New(rowbuilder)
       Me._table = CType(MyBase.Table, LogEventDataTable)
   End Sub
End Class
