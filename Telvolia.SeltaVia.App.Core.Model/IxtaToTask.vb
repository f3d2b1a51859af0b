' Defines the XML shape of a task record and its nested parts for XmlSerializer. A task root
' element carries scalar attributes, a wrapped list of form data entries, an empty type element
' and a GPX 1.1 waypoint as its location. Task and data-entry types use one namespace, while the
' waypoint, link and extension types use the GPX namespace, so a serialized task mixes both.
' Collection and child-object getters create an empty instance on first read, so callers and the
' serializer can add to them without null checks. Because the serializer reads those getters too,
' the child elements then appear in the output. Scalar properties are plain field wrappers with no
' validation.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization

''' <summary>
''' The task element's members marked XmlAttribute become attributes. Type, Data and Location become
''' child elements in declaration order.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
System.SerializableAttribute(),
System.Diagnostics.DebuggerStepThroughAttribute(),
System.ComponentModel.DesignerCategoryAttribute("code"),
System.Xml.Serialization.XmlTypeAttribute("Task", [Namespace]:="https://devops-portal.example/MetaApp"),
System.Xml.Serialization.XmlRootAttribute("Task", [Namespace]:="https://devops-portal.example/MetaApp", IsNullable:=False)>
Public Class IxtaToTask

    Private _type As TypeOfTask

    Private _data As List(Of DataEntry)

    Private _location As wptType

    Private _name As String

    Private _id As String

    Private _foreignKey As String

    Private _appId As String

    ''' <summary>
    ''' Single is a value type, so Version is always written as an attribute, as 0 when never set,
    ''' in invariant number format (1.5 becomes "1.5") whatever the UI culture.
    ''' </summary>
    Private _version As [Single]

    Private _parentId As String

    Private _status As StateOfTask

    ''' <summary>
    ''' Date is a value type, so an unset deadline stays at Date's default value and is still
    ''' written.
    ''' </summary>
    Private _deadLine As Date

    ''' <summary>
    ''' XmlSerializer builds the object with its constructor and sets only the attributes it finds,
    ''' so this initializer supplies Normal when the Priority attribute is absent.
    ''' </summary>
    Private _priority As Prio = Prio.Normal

    Private _user As String

    Private _info As String

    '''<remarks/>
    Public Property Type() As TypeOfTask
        Get
            ' A task built in code or read without a Type element still returns an object here.
            ' Setting Nothing only defers a fresh empty instance to the next read.
            If (Me._type Is Nothing) Then
                Me._type = New TypeOfTask()
            End If

            Return Me._type
        End Get

        Set

            Me._type = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>
    Public Property Data() As List(Of DataEntry)
        Get
            ' The serializer can fill the returned list directly while reading. On write the list
            ' becomes a Data wrapper element with one DataEntry element per item, and IsNullable
            ' False means no element is written for a Nothing item.
            If (Me._data Is Nothing) Then
                Me._data = New List(Of DataEntry)()
            End If

            Return Me._data
        End Get

        Set

            Me._data = value
        End Set
    End Property

    '''<remarks/>
    Public Property Location() As wptType
        Get
            ' Reading Location on a task that never had one stores a new waypoint with lat, lon
            ' and every decimal at 0. Since serialization reads it too, the task is then written
            ' with a Location element holding those zero coordinates.
            If (Me._location Is Nothing) Then
                Me._location = New wptType()
            End If

            Return Me._location
        End Get

        Set

            Me._location = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Name() As String
        Get

            Return Me._name
        End Get

        Set

            Me._name = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Id() As String
        Get

            ' Id, ForeignKey, AppId and ParentId are free strings with no format or uniqueness
            ' check here, and a Nothing value is simply left off as an attribute.
            Return Me._id
        End Get

        Set

            Me._id = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ForeignKey() As String
        Get

            Return Me._foreignKey
        End Get

        Set

            Me._foreignKey = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AppId() As String
        Get

            Return Me._appId
        End Get

        Set

            Me._appId = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Version() As [Single]
        Get

            Return Me._version
        End Get

        Set

            Me._version = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ParentId() As String
        Get

            Return Me._parentId
        End Get

        Set

            Me._parentId = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Status() As StateOfTask
        Get

            Return Me._status
        End Get

        Set

            Me._status = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DeadLine() As Date
        Get

            ' The value is written as XML dateTime text, and the Date's Kind decides whether a Z
            ' or offset suffix appears.
            Return Me._deadLine
        End Get

        Set

            Me._deadLine = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(1)>
    Public Property Priority() As Prio
        Get

            ' The DefaultValue of 1 is what XmlSerializer compares against when deciding whether
            ' it may leave the attribute out.
            Return Me._priority
        End Get

        Set

            Me._priority = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property User() As String
        Get

            Return Me._user
        End Get

        Set

            Me._user = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Info() As String
        Get

            Return Me._info
        End Get

        Set

            Me._info = value
        End Set
    End Property


End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
System.SerializableAttribute(),
System.Diagnostics.DebuggerStepThroughAttribute(),
System.ComponentModel.DesignerCategoryAttribute("code"),
System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://devops-portal.example/MetaApp")>
Public Class TypeOfTask

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
System.SerializableAttribute(),
System.Diagnostics.DebuggerStepThroughAttribute(),
System.ComponentModel.DesignerCategoryAttribute("code"),
System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://devops-portal.example/MetaApp")>
Public Class DataEntry
    ''' <summary>
    ''' Holds one form value in a task's Data list, for example &lt;DataEntry FormControl="x"
    ''' ItemIndex="2"&gt;abc&lt;/DataEntry&gt;. Every member except Value is an attribute.
    ''' </summary>
    Private _formControl As String
    Private _formControlId As String
    Private _parentId As String

    ''' <summary>
    ''' The index is held as a string even though it is declared XML integer, so consumers must
    ''' parse it and allow Nothing when the attribute is absent.
    ''' </summary>
    Private _itemIndex As String
    Private _value As String

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property FormControl() As String
        Get

            Return Me._formControl
        End Get

        Set

            Me._formControl = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property FormControlId() As String
        Get

            Return Me._formControlId
        End Get

        Set

            Me._formControlId = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ParentId() As String
        Get

            Return Me._parentId
        End Get

        Set

            Me._parentId = value
        End Set
    End Property


    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>
    Public Property ItemIndex() As String
        Get

            Return Me._itemIndex
        End Get

        Set

            Me._itemIndex = value
        End Set
    End Property

    ''' <summary>
    ''' This is the element's text content, so an entry whose Value is Nothing serializes as an
    ''' empty element.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As String
        Get

            Return Me._value
        End Get

        Set

            Me._value = value
        End Set
    End Property


End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
System.SerializableAttribute(),
System.Diagnostics.DebuggerStepThroughAttribute(),
System.ComponentModel.DesignerCategoryAttribute("code"),
System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.topografix.com/GPX/1/1")>
Public Class wptType

    ''' <summary>
    ''' The decimal and Date members have no presence flags, so each is written on every
    ''' serialization, as 0 or Date's minimum when never set. Only string or list members that are
    ''' Nothing get left out.
    ''' </summary>
    Private _ele As Decimal

    Private _time As Date

    Private _magvar As Decimal

    Private _geoidheight As Decimal

    Private _name As String

    Private _cmt As String

    Private _desc As String

    Private _src As String

    Private _link As List(Of linkType)

    Private _sym As String

    Private _type As String

    Private _fix As fixType

    ''' <summary>
    ''' The satellite count is kept as text typed nonNegativeInteger, and a Nothing value omits the
    ''' element.
    ''' </summary>
    Private _sat As String

    Private _hdop As Decimal

    Private _vdop As Decimal

    Private _pdop As Decimal

    Private _ageofdgpsdata As Decimal

    ''' <summary>
    ''' Kept as text typed XML integer like sat, so callers must parse it themselves.
    ''' </summary>
    Private _dgpsid As String

    Private _extensions As extensionsType

    ''' <summary>
    ''' Only lat and lon are written as attributes of the waypoint; every other member becomes a
    ''' child element.
    ''' </summary>
    Private _lat As Decimal

    Private _lon As Decimal

    '''<remarks/>
    Public Property ele() As Decimal
        Get

            Return Me._ele
        End Get

        Set

            Me._ele = value
        End Set
    End Property

    '''<remarks/>
    Public Property time() As Date
        Get

            Return Me._time
        End Get

        Set

            Me._time = value
        End Set
    End Property

    '''<remarks/>
    Public Property magvar() As Decimal
        Get

            Return Me._magvar
        End Get

        Set

            Me._magvar = value
        End Set
    End Property

    '''<remarks/>
    Public Property geoidheight() As Decimal
        Get

            Return Me._geoidheight
        End Get

        Set

            Me._geoidheight = value
        End Set
    End Property

    '''<remarks/>
    Public Property name() As String
        Get

            Return Me._name
        End Get

        Set

            Me._name = value
        End Set
    End Property

    '''<remarks/>
    Public Property cmt() As String
        Get

            Return Me._cmt
        End Get

        Set

            Me._cmt = value
        End Set
    End Property

    '''<remarks/>
    Public Property desc() As String
        Get

            Return Me._desc
        End Get

        Set

            Me._desc = value
        End Set
    End Property

    '''<remarks/>
    Public Property src() As String
        Get

            Return Me._src
        End Get

        Set

            Me._src = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("link")>
    Public Property link() As List(Of linkType)
        Get
            ' Each linkType is written as its own repeated link element directly under the
            ' waypoint, with no wrapper, unlike Data on the task.
            If (Me._link Is Nothing) Then
                Me._link = New List(Of linkType)()
            End If

            Return Me._link
        End Get

        Set

            Me._link = value
        End Set
    End Property

    '''<remarks/>
    Public Property sym() As String
        Get

            Return Me._sym
        End Get

        Set

            Me._sym = value
        End Set
    End Property

    '''<remarks/>
    Public Property type() As String
        Get

            Return Me._type
        End Get

        Set

            Me._type = value
        End Set
    End Property

    '''<remarks/>
    Public Property fix() As fixType
        Get

            Return Me._fix
        End Get

        Set

            Me._fix = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="nonNegativeInteger")>
    Public Property sat() As String
        Get

            Return Me._sat
        End Get

        Set

            Me._sat = value
        End Set
    End Property

    '''<remarks/>
    Public Property hdop() As Decimal
        Get

            Return Me._hdop
        End Get

        Set

            Me._hdop = value
        End Set
    End Property

    '''<remarks/>
    Public Property vdop() As Decimal
        Get

            Return Me._vdop
        End Get

        Set

            Me._vdop = value
        End Set
    End Property

    '''<remarks/>
    Public Property pdop() As Decimal
        Get

            Return Me._pdop
        End Get

        Set

            Me._pdop = value
        End Set
    End Property

    '''<remarks/>
    Public Property ageofdgpsdata() As Decimal
        Get

            Return Me._ageofdgpsdata
        End Get

        Set

            Me._ageofdgpsdata = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>
    Public Property dgpsid() As String
        Get

            Return Me._dgpsid
        End Get

        Set

            Me._dgpsid = value
        End Set
    End Property

    '''<remarks/>
    Public Property extensions() As extensionsType
        Get
            ' Like Location, once this getter has been read, an empty extensions element is
            ' written even if no extension was added.
            If (Me._extensions Is Nothing) Then
                Me._extensions = New extensionsType()
            End If

            Return Me._extensions
        End Get

        Set

            Me._extensions = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property lat() As Decimal
        Get

            Return Me._lat
        End Get

        Set

            Me._lat = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property lon() As Decimal
        Get

            Return Me._lon
        End Get

        Set

            Me._lon = value
        End Set
    End Property


End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
System.SerializableAttribute(),
System.Diagnostics.DebuggerStepThroughAttribute(),
System.ComponentModel.DesignerCategoryAttribute("code"),
System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.topografix.com/GPX/1/1")>
Public Class linkType

    ''' <summary>
    ''' href is an attribute of the link element, while text and type are child elements.
    ''' </summary>
    Private _text As String

    Private _type As String

    Private _href As String

    '''<remarks/>
    Public Property text() As String
        Get

            Return Me._text
        End Get

        Set

            Me._text = value
        End Set
    End Property

    '''<remarks/>
    Public Property type() As String
        Get

            Return Me._type
        End Get

        Set

            Me._type = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>
    Public Property href() As String
        Get

            Return Me._href
        End Get

        Set

            Me._href = value
        End Set
    End Property


End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
System.SerializableAttribute(),
System.Diagnostics.DebuggerStepThroughAttribute(),
System.ComponentModel.DesignerCategoryAttribute("code"),
System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.topografix.com/GPX/1/1")>
Public Class extensionsType

    Private _any As List(Of System.Xml.XmlElement)

    ''' <summary>
    ''' XmlAnyElement gathers each child element of extensions, whatever its name or namespace, as
    ''' raw XmlElement nodes. They are written back as they are, so unknown extension data survives
    ''' a read and write cycle.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    Public Property Any() As List(Of System.Xml.XmlElement)
        Get
            If (Me._any Is Nothing) Then
                Me._any = New List(Of System.Xml.XmlElement)()
            End If

            Return Me._any
        End Get

        Set

            Me._any = value
        End Set
    End Property


End Class
