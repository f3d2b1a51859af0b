Imports System.ComponentModel
Imports DalnoFen.Interfaces.Portal

''' <summary>
''' This class is the connection between the E-business website and the app
''' </summary>
Public Class Contract
    Implements IContract
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Features starts as an empty list, so a contract built here, or loaded from JSON without a
    ''' features array, never has it as Nothing. With Json.NET's default object creation handling,
    ''' the existing list is reused and loaded items are added to it.
    ''' </summary>
    Public Sub New()
        Features = New List(Of String)()
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    '''How many custom apps are currently active?
    ''' </summary>
    Public Property BriteNex As Integer Implements IContract.BriteNex
    ''' <summary>
    ''' How many data lists are currently active?
    ''' </summary>
    Public Property DataLists As Integer Implements IContract.DataLists
    ''' <summary>
    ''' The custom app limit.
    ''' </summary>
    Public Property MaxBriteNex As Integer Implements IContract.MaxBriteNex
    ''' <summary>
    ''' Data list limit
    ''' </summary>
    Public Property MaxDataLists As Integer Implements IContract.MaxDataLists
    ''' <summary>
    '''  The maximum amount of space allowed, in bytes.
    ''' </summary>
    Public Property MaxSpace As Double Implements IContract.MaxSpace
    ''' <summary>
    ''' How many users can be active at the same time?
    ''' </summary>
    Public Property MaxUsers As Integer Implements IContract.MaxUsers
    ''' <summary>
    ''' What is the date for the next renewal, if any?
    ''' </summary>
    ''' <remarks>Annual contracts only</remarks>
    Public Property NextPeriodDate As DateTimeOffset Implements IContract.NextPeriodDate
    ''' <summary>
    ''' The package. Small Medium BIG and so forth
    ''' </summary>
    Public Property PackageName As String Implements IContract.PackageName
    ''' <summary>
    ''' Does the contract renew every month?
    ''' </summary>
    Public Property Period As String Implements IContract.Period
    ''' <summary>
    ''' Days of retention of data. Contract termination will cease this period
    ''' </summary>
    Public Property Retention As Integer Implements IContract.Retention
    ''' <summary>
    '''How much space is have we been using so far, in bytes.
    ''' </summary>
    Public Property [Space] As Double Implements IContract.Space
    ''' <summary>
    ''' When was the contract starting date
    ''' </summary>
    Public Property StartDate As DateTimeOffset Implements IContract.StartDate
    ''' <summary>
    ''' How many users are currently active?
    ''' </summary>
    Public Property Users As Integer Implements IContract.Users
    Public Property [Groups] As Integer Implements IContract.Groups
    Public Property MaxGroups As Integer Implements IContract.MaxGroups
    Public Property MaxReports As Integer Implements IContract.MaxReports
    Public Property [Reports] As Integer Implements IContract.Reports
    Public Property [CreatedAt] As DateTimeOffset Implements IContract.CreatedAt
    ''' <summary>
    ''' Nullable, so it stays Nothing when never set, while CreatedAt and ModifiedAt fall back to
    ''' DateTimeOffset.MinValue.
    ''' </summary>
    Public Property [DeletedAt] As DateTimeOffset? Implements IContract.DeletedAt
    ''' <summary>
    ''' Also nullable, so an unset Id is Nothing, unlike ReferenceId, which defaults to Guid.Empty.
    ''' </summary>
    Public Property [Id] As Guid? Implements IContract.Id
    Public Property [ModifiedAt] As DateTimeOffset Implements IContract.ModifiedAt
    Public Property ReferenceId As Guid Implements IContract.ReferenceId

    Public Property Features As IList(Of String) Implements IContract.Features

    Public Property IsTestPackage As Boolean Implements IContract.IsTestPackage

    Public Property TemplateId As String Implements IContract.TemplateId
End Class


''' <summary>
''' Lets the serializer fill an IContract member with a Contract, ignoring objectType.
''' CustomCreationConverter does not write, so saving uses the runtime type's default serialization.
''' </summary>
Public Class DalnoFenContractConverter
    Inherits Newtonsoft.Json.Converters.CustomCreationConverter(Of IContract)
    Public Overrides Function Create(objectType As Type) As IContract
        Return New Contract()

    End Function
End Class
