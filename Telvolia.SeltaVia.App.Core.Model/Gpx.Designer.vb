<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://tasks.example/MetaApp")> _
Public Enum Prio

    Niedrig

    Normal

    Hoch
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://tasks.example/MetaApp/Results")> _
Public Enum StateOfTask

    Wait

    Active

    Canceled

    Done
End Enum

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.topografix.com/GPX/1/1")> _
Public Enum fixType

    none

    <System.Xml.Serialization.XmlEnumAttribute("2d")>  _
    Item2d

    <System.Xml.Serialization.XmlEnumAttribute("3d")>  _
    Item3d

    dgps

    pps
End Enum
