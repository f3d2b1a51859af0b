' Plain address record holding street, street number, zip, city and country text, plus the id,
' reference id and timestamps that IAddress requires. Setters store values without validation.
Imports System.ComponentModel
Imports DalnoFen.Interfaces.Portal

Public Class Address
    Implements IAddress


#Region "Properties"

    Public Property Country As String Implements IAddress.Country

    Public Property StreetNumber As String Implements IAddress.StreetNumber

    Public Property Zip As String Implements IAddress.Zip

    Public Property City As String Implements IAddress.City

    Public Property Street As String Implements IAddress.Street

    Public Property CreatedAt As DateTimeOffset Implements IAddress.CreatedAt

    ''' <summary>
    ''' Nullable, so an address without a deletion time holds Nothing rather than a default date.
    ''' </summary>
    Public Property DeletedAt As DateTimeOffset? Implements IAddress.DeletedAt

    Public Property Id As Guid? Implements IAddress.Id

    Public Property ModifiedAt As DateTimeOffset Implements IAddress.ModifiedAt

    Public Property ReferenceId As Guid Implements IAddress.ReferenceId

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
