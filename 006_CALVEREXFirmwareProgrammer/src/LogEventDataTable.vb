' Builds a grid-ready table of NLog events, with one column for each public LogEventInfo property
' that is not excluded by name. Level and TimeStamp are stored as text, StackTrace is fed from the
' event's property bag, and Properties holds a dictionary of the remaining bag entries. Add copies
' one event into a new row, and AddProperties splits the event's properties between the StackTrace
' and Properties columns. NewRowFromBuilder and GetRowType make every row a LogEventDataRow, which
' the casts in Add and Item rely on.
Imports System
Imports System.Reflection
Imports System.Text
Imports System.ComponentModel
Imports System.Data

<Serializable(), Global.System.Xml.Serialization.XmlRootAttribute("LogEvent")> _
Public Class LogEventDataTable
   Inherits DataTable

   Private _columns As DataColumnCollection
   Private Name As String

   Public Shadows Sub ReadXml(ByVal reader As System.Xml.XmlReader)

   End Sub
   Public Shadows Sub WriteXml(ByVal writer As System.Xml.XmlWriter)

   End Sub

   Public Sub New()
       Name = "LogDataTable"
       ' The event instance is only used to read the property list of its type, so the columns
       ' follow whatever properties LogEventInfo exposes.
       Dim thisLogEvent As New NLog.LogEventInfo()
       For Each thisPropInfo In thisLogEvent.GetType().GetProperties()
           Select Case thisPropInfo.Name
               Case "Level"
                   Columns.Add(thisPropInfo.Name, GetType(String))
               Case "StackTrace"
                   ' Add never copies the StackTrace property into this column; AddProperties
                   ' fills it from a "stack" or "exception-stack" property.
                   Columns.Add(thisPropInfo.Name, GetType(String))
               Case "TimeStamp"
                   ' Add writes the time in yyyy-MM-dd HH:mm:ss.fff form, so sorting this text
                   ' column also sorts by time.
                   Columns.Add(thisPropInfo.Name, GetType(String))
               Case "FormatProvider"
                   Continue For
               Case "MessageFormatter", "MessageTemplateParameters"
                   ' NLog 4 types that the log export (DataSet.WriteXml) cannot write.
                   Continue For
               Case "Properties"
                   Columns.Add(thisPropInfo.Name, GetType(SerializableDictionary(Of Object, Object)))
               Case "Context"
                   Continue For
               Case "Message"
                   Continue For
               Case "Parameters"
                   Continue For
               Case "HasStackTrace"
                   Continue For
               Case "UserStackFrame"
                   Continue For
               Case "UserStackFrameNumber"
                   Continue For
               Case "LoggerName"
                   Continue For
               Case "LoggerShortName"
                   Continue For
               Case Else
                   ' Any property not named above gets a column of its own type, and Add copies
                   ' its raw value into it.
                   Columns.Add(thisPropInfo.Name, thisPropInfo.PropertyType)
           End Select
       Next
   End Sub
   Public Sub Add(ByVal logEvent As NLog.LogEventInfo, ByVal rule As DataGridViewRowColoringRule)
       ' The cast succeeds because NewRowFromBuilder returns a LogEventDataRow.
       Dim dataRow = DirectCast(Me.NewRow(), LogEventDataRow)
       Try
           Dim thisPropInfo As PropertyInfo
           Dim eventDateTime As Date
           Try
               dataRow.LogEventInfo = logEvent
               dataRow.ColoringRule = rule
               ' Properties without a column, such as Message, fail the Contains check and are
               ' skipped.
               For Each thisPropInfo In logEvent.GetType().GetProperties()
                   If Me.Columns.Contains(thisPropInfo.Name) Then
                       Select Case thisPropInfo.Name
                           Case "StackTrace"
                               ' The column is left to AddProperties, so the event's own
                               ' StackTrace value never overwrites it.
                               Continue For
                           Case "Properties"
                               AddProperties(dataRow, logEvent)
                           Case "Level"
                               dataRow(thisPropInfo.Name) = thisPropInfo.GetValue(logEvent, Nothing).ToString()
                           Case "TimeStamp"
                               ' DirectCast needs the property to hold a Date; any other type
                               ' throws, and the catch below wraps that error.
                               eventDateTime = DirectCast(thisPropInfo.GetValue(logEvent, Nothing), Date)
                               dataRow(thisPropInfo.Name) = eventDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff")
                           Case Else
                               dataRow(thisPropInfo.Name) = thisPropInfo.GetValue(logEvent, Nothing)
                       End Select
                   End If
               Next
           Catch ex As Exception
               Throw New InvalidOperationException("An error occurred adding an event to the grid.", ex)
           End Try
       Finally
           ' Runs even when copying fails, so a partly filled row is still added before the
           ' wrapped exception reaches the caller.
           Rows.Add(dataRow)
       End Try
   End Sub

   Public Sub AddProperties(ByVal row As LogEventDataRow, ByVal logEvent As NLog.LogEventInfo)
       Dim newDictionary As New SerializableDictionary(Of Object, Object)()
       Dim thisKvPair As KeyValuePair(Of Object, Object)
       For Each thisKvPair In logEvent.Properties
           ' The key is compared as text only; other entries keep their original key object in the
           ' dictionary.
           Dim thisKey As String = Convert.ToString(thisKvPair.Key)
           Select Case thisKey
               Case "exception-stack", "stack"
                   ' If both stack keys are present, whichever is enumerated last wins.
                   row("StackTrace") = thisKvPair.Value.ToString()
               Case Else
                   newDictionary.Add(thisKvPair.Key, thisKvPair.Value)
           End Select
       Next
       row("Properties") = newDictionary
       Dim propertyDisplay As New StringBuilder
       Dim thisDcValue As KeyValuePair(Of Object, Object)
       For Each thisDcValue In logEvent.Properties
           propertyDisplay.AppendLine(String.Format("{0}: {1}", thisDcValue.Key, thisDcValue.Value))
       Next
   End Sub

   ''' <summary>
   ''' NewRow goes through this override, so every row in the table carries the event and rule
   ''' fields.
   ''' </summary>
   Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
       Return New LogEventDataRow(builder)
   End Function
   Protected Overrides Function GetRowType() As Type
       Return GetType(LogEventDataRow)
   End Function

   Default Public ReadOnly Property Item(ByVal index As Integer) As LogEventDataRow
       Get
           ' Valid indexes run from 0 to Rows.Count - 1; with 3 rows, index 3 or -1 throws.
           If index >= 0 And index <= (Rows.Count - 1) Then
               Return CType(Rows(index), LogEventDataRow)
           Else
               Throw New ArgumentOutOfRangeException("Index '", index, "' isn't in your " & Me.TableName & " table.")
           End If
       End Get
   End Property
End Class
