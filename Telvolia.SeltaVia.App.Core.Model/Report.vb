' Report is a serializable definition of one report in an app. It records whether the report is
' enabled, which action it triggers and in what format, an XPath condition that gates the action,
' a template reference and its timestamps, including an optional deletion time. ReportList gathers
' IReport items and serializes them as Reports with Report elements.
Imports DalnoFen.Types
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports DalnoFen.Interfaces.Portal
Imports Newtonsoft.Json

<XmlRoot("Report", [Namespace]:="https://devteam.example/MetaApp/Reports"), _
XmlType("Report", [Namespace]:="https://devteam.example/MetaApp/Reports")> _
Public Class Report
    Implements IReport

    ''' <summary>
    ''' Starts out disabled, posting over HTTP with the result in its original format, with
    ''' IsDefault set to False. Every other property keeps its type default until it is set.
    ''' </summary>
    Public Sub New()
        Enabled = False
        ActionType = ReportActionTypeEnum.HttpPost
        ActionFormat = ResultFormat.Original
        Me.IsDefault = False
    End Sub
    Public Property Id As Guid? Implements IReport.Id
    Public Property AppId As Guid Implements IReport.AppId
    Public Property Name As String Implements IReport.Name
    Public Property Enabled As Boolean Implements IReport.Enabled
    Public Property ActionType As ReportActionTypeEnum Implements IReport.ActionType
    Public Property ActionFormat As ResultFormat Implements IReport.ActionFormat
    Public Property ActionValue As String Implements IReport.ActionValue
    Public Property CreatedAt As DateTimeOffset Implements IReport.CreatedAt
    Public Property ModifiedAt As DateTimeOffset Implements IReport.ModifiedAt
    Public Property DeletedAt As DateTimeOffset? Implements IReport.DeletedAt

    Public Event PropertyChanged As PropertyChangedEventHandler Implements IReport.PropertyChanged
    Private _is_default As Boolean = False
    ''' <summary>
    ''' IsDefault is left out of both JSON and XML output, so it lives only in memory and reads back
    ''' as False after deserialization.
    ''' </summary>
    <JsonIgnore>
    <XmlIgnore>
    Public Property IsDefault As Boolean
        Get
            Return _is_default
        End Get
        Set
            _is_default = Value
        End Set
    End Property
    ''' <summary>
    ''' The ActionCondition property should contain an XPath query, which evaluates to
    ''' either true or false when applied to the (result) XML document.
    ''' </summary>
    Public Property ActionCondition As String Implements IReport.ActionCondition
    Public Property ReferenceId As Guid Implements IReport.ReferenceId
    Public Property ActionValueDynamic As String Implements IReport.ActionValueDynamic

    ''' <summary>
    ''' This private explicit implementation of IReport.IsDefault uses the same field as the public
    ''' IsDefault. Reads and writes through the class or through the interface therefore always
    ''' agree.
    ''' </summary>
    Private Property IReport_IsDefault As Boolean Implements IReport.IsDefault
        Get
            Return _is_default
        End Get
        Set
            _is_default = Value
        End Set
    End Property
    Public Property TemplateId As Guid? Implements IReport.TemplateId
End Class

''' <summary>
''' The list's XML type is named Report, the same as the item class, while its root element and data
''' contract name are Reports.
''' </summary>
<XmlRoot("Reports", [Namespace]:="https://devteam.example/MetaApp/Reports"), _
XmlType("Report", [Namespace]:="https://devteam.example/MetaApp/Reports"), _
System.Runtime.Serialization.CollectionDataContract(Name:="Reports", ItemName:="Report")> _
Public Class ReportList
    Inherits List(Of IReport)
End Class
