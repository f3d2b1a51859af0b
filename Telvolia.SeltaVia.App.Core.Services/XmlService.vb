Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces

Public Module XmlService

    ''' <summary>
    ''' Uses an override that ignores the Content member declared on BriteNex.IFormControl, so that
    ''' member is left out of the XML. The output is written without indentation.
    ''' </summary>
    Public Function XMLSerialize(obj As Object) As String

        Dim override As New XmlAttributeOverrides()
        Dim attrs As New XmlAttributes()
        attrs.XmlIgnore = True
        attrs.XmlElements.Add(New XmlElementAttribute("Content"))
        override.Add(GetType(BriteNex.IFormControl), "Content", attrs)

        Dim serializer As XmlSerializer = New XmlSerializer(obj.GetType(), override)
        Dim settings As New XmlWriterSettings
        settings.Indent = False
        Dim ms As New IO.MemoryStream
        Dim writer As Xml.XmlWriter = Xml.XmlWriter.Create(ms, settings)
        serializer.Serialize(writer, obj)
        Dim reader As New IO.StreamReader(ms)
        ' The writer leaves the stream positioned at its end, so it must be rewound or ReadToEnd
        ' returns an empty string.
        reader.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        Return reader.ReadToEnd
    End Function

    ''' <summary>
    ''' Applies the same Content override as XMLSerialize so the type mapping matches on the way
    ''' back. The result is returned as Object, so callers must cast it.
    ''' </summary>
    Public Function XMLDeSerialize(Of t)(s As String) As Object
        Dim r As New IO.MemoryStream

        Dim w As New IO.StreamWriter(r)
        w.BaseStream.Seek(0, IO.SeekOrigin.End)
        w.WriteLine(s)
        w.Close()

        ' Closing the writer also closed the stream, so its bytes are copied into a new readable
        ' stream; ToArray still works on a closed MemoryStream.
        r = New IO.MemoryStream(r.ToArray)

        Dim override As New XmlAttributeOverrides()
        Dim attrs As New XmlAttributes()
        attrs.XmlIgnore = True
        attrs.XmlElements.Add(New XmlElementAttribute("Content"))
        override.Add(GetType(BriteNex.IFormControl), "Content", attrs)

        Dim serializer As XmlSerializer = New XmlSerializer(GetType(t), override)
        Dim result As Object = serializer.Deserialize(r)
        r.Close()
        Return result

    End Function
End Module
