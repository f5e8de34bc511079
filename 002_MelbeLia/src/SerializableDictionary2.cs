/*
 * A dictionary that writes itself to XML and reads itself back through IXmlSerializable. Each pair
 * becomes an Entry element, and a key or value whose type is in the simple-type list becomes an
 * attribute holding its ToString text; any other type is written as a child element through
 * XmlSerializer. A value is written as an attribute only when both its type and the key type are
 * simple, and ReadXml uses the same rule to know where the reader stands. The static Serialize and
 * Deserialize work on a whole XML document, while the instance Serialize and Parse work on the
 * bare Entry elements.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Xml;
using System.IO;
using System.Text;
using System.Security;

namespace MelbeLia
{
    [System.Serializable]
    public class SerializableDictionary2<TKey, TValue> 
        : Dictionary<TKey, TValue>, IXmlSerializable
    {

        /// <summary>
        /// Matching is by exact type, so a concrete enum type does not equal typeof(Enum) and is
        /// written through XmlSerializer.
        /// </summary>
        private static readonly System.Type[] AttributableTypes = new Type[] { 
            typeof(Boolean), 
            typeof(Byte), 
            typeof(Char),
            typeof(DateTime), 
            typeof(Decimal), 
            typeof(Double),
            typeof(Enum),
            typeof(Guid),
            typeof(Int16), 
            typeof(Int32), 
            typeof(Int64),
            typeof(SByte), 
            typeof(Single), 
            typeof(String),
            typeof(TimeSpan), 
            typeof(UInt16), 
            typeof(UInt32), 
            typeof(UInt64) 
        };

        private static readonly System.Predicate<System.Type> GetIsAttributable 
            = (t) => AttributableTypes.Contains(t);

        /// <summary>
        /// Worked out once for each closed generic type, because they depend only on TKey and
        /// TValue.
        /// </summary>
        private static readonly bool IsKeyAttributable = GetIsAttributable(typeof(TKey));
        private static readonly bool IsValueAttributable = GetIsAttributable(typeof(TValue));
        private const string EntryString = "Entry";

        private const string KeyString = "key";
        private const string ValueString = "value";

        private static readonly System.Func<bool, string> GetElementName 
            = (isKey) => isKey ? KeyString : ValueString;
        #region IXmlSerializable Members

        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// XmlSerializer calls this inside the dictionary's root element; each pair writes one
        /// Entry, for example Entry key="a" value="1" when both types are simple.
        /// </summary>
        public void WriteXml(System.Xml.XmlWriter writer)
        {
            foreach (var keyValue in this)
            {
                writer.WriteStartElement(EntryString);

                WriteData(IsKeyAttributable, writer, true, keyValue.Key);
                // The value is written as an attribute only if the key is one too, because ReadXml
                // reads attributes straight from the Entry start element.
                WriteData(IsValueAttributable && IsKeyAttributable, writer, false, keyValue.Value);

                writer.WriteEndElement();
            }
        }

        private void WriteData<T>(bool attributable, XmlWriter writer, bool isKey, T value)
        {
            var elementName = GetElementName(isKey);
            var result = value.ToString();
            if (attributable)
            {
                writer.WriteAttributeString(elementName, result);
            }
            else
            {
                // Non-simple data is wrapped in a key or value element with XmlSerializer's own
                // element inside it.
                var serializer = new XmlSerializer(typeof(T));
                writer.WriteStartElement(elementName);
                serializer.Serialize(writer, value);
                writer.WriteEndElement();
            }
        }
        /// <summary>
        /// Expects the reader on the wrapper element; it reads the Entry children and leaves the
        /// reader after the wrapper's end tag.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            var isEmptyElement = reader.IsEmptyElement;
            reader.Read();
            // An empty wrapper returns before Clear, so any entries already held remain.
            if (isEmptyElement) return;

            this.Clear();
            while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
            {
                reader.MoveToContent();
                while (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    // With an element key the reader steps into Entry so that the key child can be
                    // found; with an attribute key it stays on Entry so that GetAttribute can read
                    // it.
                    if (!IsKeyAttributable) reader.Read();

                    var key = ReadData<TKey>(IsKeyAttributable, reader, true);
                    var value = ReadData<TValue>(IsValueAttributable && IsKeyAttributable, reader, false);
                    // Dictionary.Add throws on a duplicate key, so XML with a repeated key fails
                    // partway through, after the earlier entries have been added.
                    this.Add(key, value);
                    // Entries that contain child elements close with an end tag, while an
                    // all-attribute Entry is a single element that Read moves past.
                    if (!(IsKeyAttributable && IsValueAttributable)) reader.ReadEndElement();
                    else reader.Read();  
                    while (reader.NodeType == System.Xml.XmlNodeType.Whitespace) 
                    {
                        reader.Read();
                    }
                }
                // The outer loop runs once: after the Entry elements the wrapper's end tag is read
                // and the loop ends.
                reader.ReadEndElement();  
                break;
            }
        }

        private T ReadData<T>(bool attributable, XmlReader reader, bool isKey)
        {
            var elementName = "";
            elementName = GetElementName(isKey);
            System.Type type = typeof(T);
            if (attributable)
            {
                // Values written with ToString are parsed back under the current culture, through
                // Convert.ChangeType or, for Guid and TimeSpan, their own parsers. Numbers and
                // dates round-trip only when writer and reader share a culture.
                var text = reader.GetAttribute(elementName);
                if (type == typeof(Guid)) return (T)(object)new Guid(text);
                if (type == typeof(TimeSpan)) return (T)(object)TimeSpan.Parse(text);
                return (T)Convert.ChangeType(text, type);
            }
            else
            {
                var serializer = new XmlSerializer(type);
                // Skips nodes until it reaches the key or value element, which also passes the
                // Entry start tag or whitespace.
                while (reader.Name != elementName)
                {
                    reader.Read();
                }
                reader.ReadStartElement(elementName);
                var result = (T)serializer.Deserialize(reader);
                reader.ReadEndElement();
                return result;
            }
        }

        #endregion
        /// <summary>
        /// XmlSerializer writes a full document with a root element and calls WriteXml for its
        /// contents; the XML declaration names UTF-16, the encoding a StringWriter reports.
        /// </summary>
        public static string Serialize(SerializableDictionary2<TKey, TValue> dictionary)
        {
            StringBuilder sb = new StringBuilder(1024);
            StringWriter writer = new StringWriter(sb);

            XmlSerializer ser = new XmlSerializer(typeof(SerializableDictionary2<TKey, TValue>));
            ser.Serialize(writer, dictionary); 
            writer.Dispose();

            return sb.ToString();
        }
        public static SerializableDictionary2<TKey, TValue> Deserialize(string xml)
        {
           XmlSerializer ser = new XmlSerializer(typeof(SerializableDictionary2<TKey, TValue>));
           XmlTextReader xmlReader = new XmlTextReader(xml, XmlNodeType.Document, null);
           // With the resolver cleared, external references in the input are not resolved.
           xmlReader.XmlResolver = null;
           var result = (SerializableDictionary2<TKey, TValue>)ser.Deserialize(xmlReader);
           xmlReader.Close();
           return result; 

        }
        public string Serialize()
        {
            StringBuilder sb = new StringBuilder();
            // Fragment conformance lets several Entry elements be written with no root element.
            XmlWriter tw = XmlWriter.Create(sb, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment });
            WriteXml(tw);
            tw.Close();
            return sb.ToString();
        }
        public void Parse(string xml)
        {
            // The Entry elements that Serialize writes have no root, so they are read inside one.
            XmlTextReader tr = new XmlTextReader("<root>" + xml + "</root>", XmlNodeType.Document, null);
            tr.XmlResolver = null;
            // Puts the reader on the added root element, which ReadXml then treats as the wrapper.
            tr.MoveToContent();
            this.ReadXml(tr);
            tr.Close();
        } 
   }
}
