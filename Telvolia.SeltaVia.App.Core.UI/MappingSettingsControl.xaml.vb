' Provides a settings panel that exposes a mapping and an account as bindable properties and lets
' its host close the configuration window. Init replaces both values, and each setter raises
' PropertyChanged. The service is built only on first access. The button does not close anything
' itself; it only raises CloseConfigWindow for the host to handle.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports DalnoFen.Models

Partial Public Class MappingSettingsControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    Dim Shared _logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(AppSettingsControl))

    Event PropertyChanged As PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Event CloseConfigWindow()

    ''' <summary>
    ''' The service is built on the first read of TelvoliaService, not when the control is
    ''' constructed.
    ''' </summary>
    Private _telvolia_service As System.Lazy(Of Services.TelvoliaService) = New System.Lazy(Of Services.TelvoliaService)

    Private _mapping As DalnoFen.Models.Pris.Mapping
    ''' <summary>
    ''' Starts as an empty Account so bindings have an object before Init runs, while _mapping stays
    ''' Nothing until then.
    ''' </summary>
    Private _acc As Model.Account = New Model.Account

    Public ReadOnly Property TelvoliaService As Services.TelvoliaService
        Get
            ' The first read constructs the service, and later reads return that same instance.
            Return _telvolia_service.Value
        End Get
    End Property

    Public Property Mapping As Pris.Mapping
        Get
            Return _mapping
        End Get
        Set(value As Pris.Mapping)
            _mapping = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Mapping)))
        End Set
    End Property

    Public Property Account As Model.Account
        Get
            Return _acc
        End Get
        Set(value As Model.Account)
            _acc = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Account)))
        End Set
    End Property

    Public Sub Init(ByRef acc As Model.Account, ByRef mapping As Pris.Mapping)
        _logger.Debug("Init")
        ' Mapping is assigned before Account, so listeners receive the two change notifications in
        ' that order.
        Me.Mapping = mapping
        Me.Account = acc
    End Sub

    Private Sub Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent CloseConfigWindow()
    End Sub
End Class
