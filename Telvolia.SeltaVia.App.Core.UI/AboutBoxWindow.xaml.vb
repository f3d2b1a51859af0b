Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Navigation
Imports Telvolia.SeltaVia.App.Core.Definitions
''' <summary>
''' Interaction logic for AboutBoxWindow.xaml
''' </summary>
Partial Public Class AboutBoxWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set only in Init. Each getter checks its own field and returns an empty string while that
    ''' field is Nothing.
    ''' </summary>
    Private _app As Assembly
    Private _mapping As Assembly
    Private _transformer As Assembly

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

    End Sub

    Public ReadOnly Property AppTitle() As String
        Get
            If _app Is Nothing Then Return String.Empty
            Dim at As AssemblyTitleAttribute = _app.GetCustomAttribute(Of AssemblyTitleAttribute)()
            Return at.Title
        End Get
    End Property

    Public ReadOnly Property AppVersion() As String
        Get
            If _app Is Nothing Then Return String.Empty
            Return _app.GetName().Version.ToString()
        End Get
    End Property

    Public ReadOnly Property MappingVersion() As String
        Get
            If _mapping Is Nothing Then Return String.Empty
            Return _mapping.GetName().Version.ToString()
        End Get
    End Property

    Public ReadOnly Property TransformerVersion() As String
        Get
            If _transformer Is Nothing Then Return String.Empty
            Return _transformer.GetName().Version.ToString()
        End Get
    End Property


    Public ReadOnly Property AppCopyright() As String
        Get
            If _app Is Nothing Then Return String.Empty
            Dim at As AssemblyCopyrightAttribute = _app.GetCustomAttribute(Of AssemblyCopyrightAttribute)()
            Dim ac As AssemblyCompanyAttribute = _app.GetCustomAttribute(Of AssemblyCompanyAttribute)()
            Return at.Copyright & " " & ac.Company
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Public Sub Init(app As Reflection.Assembly, mapping As Assembly, transformer As Assembly, theme As ThemeEnum)
        ' A null app leaves all fields, the title and the theme untouched. The other two
        ' assemblies may be Nothing, and their version properties then stay empty.
        If app Is Nothing Then Return
        _app = app
        _mapping = mapping
        _transformer = transformer
        ' Bindings made before Init have already read empty strings, so these events make them
        ' fetch the new values.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AppTitle"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AppVersion"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AppCopyright"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MappingVersion"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TransformerVersion"))
        Me.Title = Me.AppTitle

        If theme = ThemeEnum.Dark Then
            ' Replaces the third merged resource dictionary by index, so the window's XAML must
            ' declare at least three. A non-dark theme keeps the XAML default.
            Me.Resources.MergedDictionaries(2).Source = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Assets/Themes/Dark.xaml")
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
        ' Marks the navigation as handled after the process starts for the link's absolute URI.
        e.Handled = True
    End Sub

    Private Sub Hyperlink_RequestNavigate_1(sender As Object, e As RequestNavigateEventArgs)
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)

        ' ShowDialog blocks until the licences window closes. The owner keeps it centred over, and
        ' in front of, this window.
        Dim dlg As New ThirdPartyLicencesWindow()
        dlg.Owner = Me
        dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
        dlg.ShowDialog()

    End Sub
End Class
