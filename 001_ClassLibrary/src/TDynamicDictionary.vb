' A sorted dictionary whose default indexer creates, stores and returns a new v for a missing key,
' with a second indexer that can skip that creation. It also reads and writes itself as XML:
' WriteXml emits one item element per entry, each holding a key and a value element serialized by
' an XmlSerializer for k and v, and ReadXml consumes the same layout and adds the entries to the
' dictionary.
Imports System.Xml.Serialization
Imports System.Xml

Public Class TDynamicDictionary(Of k, v As New)
    Inherits SortedDictionary(Of k, v)
    Implements IXmlSerializable
    ''' <summary>
    ''' Reading a missing key never fails: a new v is built with its parameterless constructor and
    ''' added, so a plain read can grow the dictionary.
    ''' </summary>
    Default Public Overloads Property Item(key As k) As v
        Get
            Dim value As v = Nothing
            If (Me.TryGetValue(key, value) = False) Then
                value = New v
                Me.Add(key, value)
            End If
            Return value
        End Get
        Set(value As v)
            MyBase.Item(key) = value
        End Set
    End Property

    ''' <summary>
    ''' With AutoCreateItem False, a missing key returns the default of v and adds nothing.
    ''' </summary>
    Default Public Overloads Property Item(key As k, AutoCreateItem As Boolean) As v
        Get
            Dim value As v = Nothing
            If (AutoCreateItem = True) Then
                value = Item(key)
            Else
                Me.TryGetValue(key, value)
            End If

            Return value
        End Get
        Set(value As v)
            MyBase.Item(key) = value
        End Set
    End Property

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim keySerializer = New XmlSerializer(GetType(k))
        Dim valueSerializer = New XmlSerializer(GetType(v))

        Dim wasEmpty As Boolean = reader.IsEmptyElement
        reader.Read()

        ' An empty element has no children and no separate end tag, so the method stops after
        ' moving past it.
        If wasEmpty Then Exit Sub

        While (reader.NodeType <> System.Xml.XmlNodeType.EndElement)
            reader.ReadStartElement("item")

            reader.ReadStartElement("key")
            Dim key = CType(keySerializer.Deserialize(reader), k)
            reader.ReadEndElement()

            reader.ReadStartElement("value")
            Dim value = CType(valueSerializer.Deserialize(reader), v)
            reader.ReadEndElement()

            ' Add throws on a key that is already present, including keys held before ReadXml was
            ' called.
            Me.Add(key, value)

            reader.ReadEndElement()
            reader.MoveToContent()
        End While
        reader.ReadEndElement()
    End Sub

    ''' <summary>
    ''' Writes only the item elements; the enclosing element is written by the caller.
    ''' </summary>
    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml

        Dim keySerializer = New XmlSerializer(GetType(k))
        Dim valueSerializer = New XmlSerializer(GetType(v))

        For Each key In Me.Keys
            writer.WriteStartElement("item")

            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("value")
            ' The key comes from the current enumeration, so this read finds it and does not add
            ' an entry while the keys are being enumerated.
            Dim value = Me(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub
End Class
