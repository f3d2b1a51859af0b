Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute("Result", [Namespace]:="https://devteam.example/MetaApp/Results"),  _
 System.Xml.Serialization.XmlRootAttribute("Result", [Namespace]:="https://devteam.example/MetaApp/Results", IsNullable:=false)>  _
Public Class IXTATOResult
    Inherits Object
    
    Private _inputField As System.Collections.Generic.List(Of InputField)
    
    Private _id As String
    
    Private _appName As String
    
    Private _appId As String
    
    Private _appVersion As Single
    
    Private _creatorAppVersion As String
    
    Private _doneStamp As Date
    
    Private _doneUserId As String
    
    Private _stateOfTask As StateOfTask
    
    Private _taskId As String
    
    Private _timeStamp As Date
    
    Private _xMLVersion As String
    
    Public Sub New()
        MyBase.New
        Me._inputField = New System.Collections.Generic.List(Of InputField)
    End Sub
    
    <System.Xml.Serialization.XmlElementAttribute("InputField")>  _
    Public Property InputField() As System.Collections.Generic.List(Of InputField)
        Get
            Return Me._inputField
        End Get
        Set
            Me._inputField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Id() As String
        Get
            Return Me._id
        End Get
        Set
            Me._id = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property AppName() As String
        Get
            Return Me._appName
        End Get
        Set
            Me._appName = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property AppId() As String
        Get
            Return Me._appId
        End Get
        Set
            Me._appId = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property AppVersion() As Single
        Get
            Return Me._appVersion
        End Get
        Set
            Me._appVersion = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CreatorAppVersion() As String
        Get
            Return Me._creatorAppVersion
        End Get
        Set
            Me._creatorAppVersion = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property DoneStamp() As Date
        Get
            Return Me._doneStamp
        End Get
        Set
            Me._doneStamp = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="nonNegativeInteger")>  _
    Public Property DoneUserId() As String
        Get
            Return Me._doneUserId
        End Get
        Set
            Me._doneUserId = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property StateOfTask() As StateOfTask
        Get
            Return Me._stateOfTask
        End Get
        Set
            Me._stateOfTask = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TaskId() As String
        Get
            Return Me._taskId
        End Get
        Set
            Me._taskId = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TimeStamp() As Date
        Get
            Return Me._timeStamp
        End Get
        Set
            Me._timeStamp = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property XMLVersion() As String
        Get
            Return Me._xMLVersion
        End Get
        Set
            Me._xMLVersion = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://devteam.example/MetaApp/Results")>  _
Public Class InputField
    Inherits Object
    
    Private _item As System.Collections.Generic.List(Of Item)
    
    Private _value As System.Collections.Generic.List(Of Value)
    
    Private _id As String
    
    Private _inputFieldName As String
    
    Private _dataType As String
    
    Private _timeStamp As String
    
    Public Sub New()
        MyBase.New
        Me._value = New System.Collections.Generic.List(Of Value)
        Me._item = New System.Collections.Generic.List(Of Item)
    End Sub
    
    <System.Xml.Serialization.XmlElementAttribute("Item", IsNullable:=true)>  _
    Public Property Item() As System.Collections.Generic.List(Of Item)
        Get
            Return Me._item
        End Get
        Set
            Me._item = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute("Value", IsNullable:=true)>  _
    Public Property Value() As System.Collections.Generic.List(Of Value)
        Get
            Return Me._value
        End Get
        Set
            Me._value = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Id() As String
        Get
            Return Me._id
        End Get
        Set
            Me._id = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property InputFieldName() As String
        Get
            Return Me._inputFieldName
        End Get
        Set
            Me._inputFieldName = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property DataType() As String
        Get
            Return Me._dataType
        End Get
        Set
            Me._dataType = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TimeStamp() As String
        Get
            Return Me._timeStamp
        End Get
        Set
            Me._timeStamp = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://devteam.example/MetaApp/Results")>  _
Public Class Item
    Inherits Object
    
    Private _inputField As System.Collections.Generic.List(Of InputField)
    
    Private _id As String
    
    Private _timeStamp As String
    
    Public Sub New()
        MyBase.New
        Me._inputField = New System.Collections.Generic.List(Of InputField)
    End Sub
    
    <System.Xml.Serialization.XmlElementAttribute("InputField")>  _
    Public Property InputField() As System.Collections.Generic.List(Of InputField)
        Get
            Return Me._inputField
        End Get
        Set
            Me._inputField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Id() As String
        Get
            Return Me._id
        End Get
        Set
            Me._id = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TimeStamp() As String
        Get
            Return Me._timeStamp
        End Get
        Set
            Me._timeStamp = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://devteam.example/MetaApp/Results")>  _
Public Class Value
    Inherits Object
    
    Private _dataType As String
    
    Private _fileFormat As String
    
    Private _value1 As String
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property DataType() As String
        Get
            Return Me._dataType
        End Get
        Set
            Me._dataType = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property FileFormat() As String
        Get
            Return Me._fileFormat
        End Get
        Set
            Me._fileFormat = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Property Value1() As String
        Get
            Return Me._value1
        End Get
        Set
            Me._value1 = value
        End Set
    End Property
End Class
