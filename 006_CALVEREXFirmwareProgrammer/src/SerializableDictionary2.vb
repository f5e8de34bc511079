#If Not SerializableDictionary Then
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Xml

''' <summary>
''' Dictionary that writes itself as a flat list of Entry elements. Keys and values of the listed
''' simple types go into attributes; any other type is nested as an element through XmlSerializer.
''' </summary>
<Global.System.Serializable()>
Public Class SerializableDictionary2(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable

#Region "Constants"
    ''' <summary>
    ''' These names are in every written document, so renaming them stops older XML from being read.
    ''' </summary>
    Private Const EntryString As String = "Entry"
    Private Const KeyString As String = "key"
    Private Const ValueString As String = "value"

#End Region

#Region "Static Fields"
    'Key / value types which are directly converted to string can be added here.
    'Constraints: the type must be a value type, or supports static Parse() and static ToString(type) methods

    Private Shared ReadOnly AttributableTypes As Type() = {GetType(Boolean), _
    GetType(Byte), _
    GetType(Char), _
    GetType(DateTime), _
    GetType(Decimal), _
    GetType(Double), _
    GetType(System.Enum), _
    GetType(Guid), _
    GetType(Short), _
    GetType(Integer), _
    GetType(Long), _
    GetType(SByte), _
    GetType(Single), _
    GetType(String), _
    GetType(TimeSpan), _
    GetType(UShort), _
    GetType(UInteger), _
    GetType(ULong)}

    'Check if the specified type can be parsed directly (this is somewhat crude: an Exception can still be thrown)
    Private Shared ReadOnly GetIsAttributable As Predicate(Of Type) = Function(t As Type) DirectCast(AttributableTypes, IList).Contains(t)
    ''' <summary>
    ''' Worked out once for each TKey and TValue pair, because shared fields in a generic class are
    ''' kept per constructed type.
    ''' </summary>
    Private Shared ReadOnly IsKeyAttributable As Boolean = GetIsAttributable(GetType(TKey))
    Private Shared ReadOnly IsValueAttributable As Boolean = GetIsAttributable(GetType(TValue))
    Private Shared ReadOnly GetElementName As Func(Of Boolean, String) = Function(isKey As Boolean) If(isKey, KeyString, ValueString)

#End Region

#Region "IXmlSerializable Members"
    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
        'write each entry
        For Each keyValuePair As KeyValuePair(Of TKey, TValue) In Me
            writer.WriteStartElement(EntryString)

            'write the key and value into their elements/attributes
            WriteData(IsKeyAttributable, writer, True, keyValuePair.Key)
            ' A value goes into an attribute only when its key does too. ReadData at the read side
            ' uses the same condition, so both must change together.
            WriteData(IsValueAttributable AndAlso IsKeyAttributable, writer, False, keyValuePair.Value)

            writer.WriteEndElement()
        Next
    End Sub

    ''' <summary>
    ''' Attribute text comes from ToString and is read back with Convert.ChangeType, so the text
    ''' must parse back into the same type.
    ''' </summary>
    Private Sub WriteData(Of T)(attributable As Boolean, writer As XmlWriter, isKey As Boolean, value As T)
        Dim elementName As String = GetElementName(isKey)
        If attributable Then
            'directly serializable
            writer.WriteAttributeString(elementName, value.ToString())
        Else
            'need to do some xml magic
            Dim serializer As New XmlSerializer(GetType(T))
            writer.WriteStartElement(elementName)
            serializer.Serialize(writer, value)
            writer.WriteEndElement()
        End If
    End Sub

    Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
        ' This must be read before the reader moves. For an empty element the method returns
        ' early, so the entries already held are kept and nothing is cleared.
        Dim wasEmpty As Boolean = reader.IsEmptyElement
        'move to the first element
        reader.Read()

        'Was the XML empty?
        If wasEmpty Then
            Return
        End If

        Clear()

        'read each entry into the dictionary
        While reader.NodeType <> XmlNodeType.EndElement
            reader.MoveToContent()
            While reader.NodeType = XmlNodeType.Element
                'move into the entry, unless the key is read from its attributes
                If Not IsKeyAttributable Then reader.Read()

                'read the values from their elements/attributes
                Dim key As TKey = ReadData(Of TKey)(IsKeyAttributable, reader, True)
                Dim value As TValue = ReadData(Of TValue)(IsValueAttributable AndAlso IsKeyAttributable, reader, False)
                'add the read values to this dictionary
                Add(key, value)

                If IsKeyAttributable AndAlso IsValueAttributable Then
                    'leave the entry node
                    reader.Read()
                Else
                    reader.ReadEndElement()
                End If

                'skip whitespace
                While reader.NodeType = XmlNodeType.Whitespace
                    reader.Read()
                End While
            End While
            reader.ReadEndElement()
            Exit While
        End While
    End Sub

    Private Function ReadData(Of T)(attributable As Boolean, reader As XmlReader, isKey As Boolean) As T
        'get type
        Dim elementName As String = ""
        elementName = GetElementName(isKey)
        Dim dataType As Type = GetType(T)

        ' If the attribute is missing, GetAttribute gives Nothing. For a value type ChangeType
        ' then throws InvalidCastException; for String the result is Nothing. Guid and TimeSpan
        ' take their own parsers, which ChangeType lacks.
        If attributable Then
            'parse the text of the attribute to get the serialized value
            Dim text As String = reader.GetAttribute(elementName)
            If dataType Is GetType(Guid) Then Return CType(CObj(New Guid(text)), T)
            If dataType Is GetType(TimeSpan) Then Return CType(CObj(TimeSpan.Parse(text)), T)
            Return CType(Convert.ChangeType(text, dataType), T)
        Else
            Dim serializer As New XmlSerializer(dataType)

            'move into the first element node if not there yet
            Do While (reader.Name <> elementName)
                reader.Read()
            Loop
            reader.ReadStartElement(elementName) 'recognize the element as "start"

            ' The serializer consumes the nested type's own root element, leaving the reader on
            ' the closing key or value tag.
            Dim data As T = CType(serializer.Deserialize(reader), T)
            reader.ReadEndElement() 'recognize the element as "end" to proceed with the outer element 

            Return data
        End If
    End Function

#End Region

#Region "Serialization"
    ''' <summary>
    ''' Serializes a dictionary to XML.
    ''' </summary>
    ''' <param name="dictionary">The dictionary to serialize</param>
    ''' <returns>XML string</returns>
    Public Shared Function Serialize(dictionary As SerializableDictionary2(Of TKey, TValue)) As String
        ' 1024 is only the starting capacity; the builder grows as needed.
        Dim builder As New System.Text.StringBuilder(1024)
        Dim writer As New System.IO.StringWriter(builder)

        ' The serializer calls WriteXml through IXmlSerializable and wraps the entries in a root
        ' element for this type.
        Dim xml As New XmlSerializer(GetType(SerializableDictionary2(Of TKey, TValue)))
        xml.Serialize(writer, dictionary)
        writer.Dispose()

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Deserializes XML data to a dictionary.
    ''' </summary>
    ''' <param name="xml">The XML to deserialize</param>
    ''' <returns>The resulting dictionary</returns>
    Public Shared Function Deserialize(xml As String) As SerializableDictionary2(Of TKey, TValue)
        Dim xmlSerializer As New XmlSerializer(GetType(SerializableDictionary2(Of TKey, TValue)))
        Dim xmlTextReader As New Global.System.Xml.XmlTextReader(xml, Global.System.Xml.XmlNodeType.Document, Nothing)
        ' Without a resolver, external entities and DTD references in the input are not fetched.
        xmlTextReader.XmlResolver = Nothing
        Dim result As SerializableDictionary2(Of TKey, TValue) = CType(xmlSerializer.Deserialize(xmlTextReader), SerializableDictionary2(Of TKey, TValue))
        xmlTextReader.Close()

        Return result
    End Function
#End Region

#Region "Convenience Methods"
    ''' <summary>
    ''' Serializes the current dictionary to XML.
    ''' </summary>
    ''' <returns>An XML serialization of the current dictionary.</returns>
    Public Function Serialize() As String
        Dim builder As New System.Text.StringBuilder
        ' Fragment conformance is needed because WriteXml writes sibling Entry elements with no
        ' enclosing root.
        Dim writer As XmlWriter = XmlWriter.Create(builder, New XmlWriterSettings With {.ConformanceLevel = ConformanceLevel.Fragment})

        Me.WriteXml(writer)
        writer.Close()

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Loads the existing dictionary from the specified XML.
    ''' This keeps currently held references to the dictionary valid.
    ''' </summary>
    ''' <param name="xml">XML containing the new dictionary to hydrate from.</param>
    Public Sub Parse(xml As String)
        ' This reads into the current instance rather than creating a new one. The Entry elements
        ' that Serialize writes have no root, so they are read inside one.
        Dim xmlTextReader As New Global.System.Xml.XmlTextReader("<root>" & xml & "</root>", Global.System.Xml.XmlNodeType.Document, Nothing)
        xmlTextReader.XmlResolver = Nothing
        xmlTextReader.MoveToContent()

        Me.ReadXml(xmlTextReader)
        xmlTextReader.Close()
    End Sub

#End Region

End Class
#End If
