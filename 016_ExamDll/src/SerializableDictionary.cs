/*
 * Lets XmlSerializer write and read a Dictionary through IXmlSerializable. WriteXml writes each
 * entry as item, key and value elements, using serializers for TKey and TValue. ReadXml walks that
 * shape back and adds each pair. Exceptions in either direction go to the handler delegate held by
 * Exam, if one is set, and are not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Xml;
using ExamDll;

[XmlRoot("dictionary")]
public class SerializableDictionary<TKey, TValue>
: Dictionary<TKey, TValue>, IXmlSerializable
{
  public XmlSchema GetSchema() { return (null); }

  public void ReadXml(XmlReader reader)
  {
    try
    {
      XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
      XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

      // Checked before Read() moves on, because an empty element has no end tag to consume.
      bool wasEmpty = reader.IsEmptyElement;
      reader.Read();

      if (wasEmpty)
        return;

      while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
      {
        reader.ReadStartElement("item");

        reader.ReadStartElement("key");
        TKey key = (TKey)keySerializer.Deserialize(reader);
        reader.ReadEndElement();

        reader.ReadStartElement("value");
        TValue value = (TValue)valueSerializer.Deserialize(reader);
        reader.ReadEndElement();

        // A duplicate key throws here and ends reading.
        this.Add(key, value);

        reader.ReadEndElement();
        // Skips whitespace so the loop test sees the next item or the closing tag.
        reader.MoveToContent();
      }
      reader.ReadEndElement();
    }
    catch( Exception e)
    {
      ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
      if (del != null)
        del(e);
    }
  }

  public void WriteXml(XmlWriter writer)
  {
    try
    {
      XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
      XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

      foreach (TKey key in this.Keys)
      {
        writer.WriteStartElement("item");

        writer.WriteStartElement("key");
        keySerializer.Serialize(writer, key);
        writer.WriteEndElement();

        writer.WriteStartElement("value");
        TValue value = this[key];
        valueSerializer.Serialize(writer, value);
        writer.WriteEndElement();

        writer.WriteEndElement();
      }
    }
    catch (Exception e)
    {
      ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
      if (del != null)
        del(e);
    }
  }
}
