' Shows an account's custom color schemes through a filtered collection view and lets the user add
' new custom schemes to that account. Init must run first, because it stores the account and
' builds the view over the account's own ColorSchemes collection. The New button adds to that same
' collection, so the filtered view sees the addition when the collection raises change
' notifications.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports Telvolia.SeltaVia.App.Core.Model

Partial Public Class ColorSchemes
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each setter raises PropertyChanged with the property's name, so XAML bindings on Account,
    ''' App and ColorSchemes refresh after assignment.
    ''' </summary>
    Public Property Account As Account
        Set(value As Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
        Get
            Return _account
        End Get
    End Property
    Private _account As Account
    Public Property App As WorkflowAppDesigner
        Set(value As WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
        Get
            Return _app
        End Get
    End Property
    Private _app As WorkflowAppDesigner

    Public Property ColorSchemes As ListCollectionView
        Set(value As ListCollectionView)
            _color_schemes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ColorSchemes"))
        End Set
        Get
            Return _color_schemes
        End Get
    End Property
    Private _color_schemes As ListCollectionView

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Account must not be Nothing here, since the view source reads Me.Account.ColorSchemes right
    ''' away.
    ''' </summary>
    Public Sub Init(ByRef account As Account, ByRef app As WorkflowAppDesigner)
        Me.Account = account
        Me.App = app
        Dim color_schemes_view_src As New CollectionViewSource() With {
                .Source = Me.Account.ColorSchemes
            }
        ' A CollectionViewSource over an IList source yields a ListCollectionView, so this cast
        ' holds only while Account.ColorSchemes is a list.
        ColorSchemes = CType(color_schemes_view_src.View, ListCollectionView)
        ColorSchemes.Filter = AddressOf ColorSchemesFilter
    End Sub

    ''' <summary>
    ''' Each item is cast to ColorScheme, so any other item type in the collection would throw here;
    ''' the view keeps only items whose IsCustomScheme is True.
    ''' </summary>
    Private Function ColorSchemesFilter(item As Object) As Boolean
        Return CType(item, ColorScheme).IsCustomScheme
    End Function

    ''' <summary>
    ''' One new Guid serves as both Id and Title, so each added scheme gets a unique placeholder
    ''' title, and its first color is taken from a fresh ColorSchemeBlue.
    ''' </summary>
    Private Sub Button_Click_New(sender As Object, e As RoutedEventArgs)
        Dim new_guid As Guid = System.Guid.NewGuid()
        Dim scheme_blue As New ColorSchemeBlue
        Account.ColorSchemes.Add(New ColorSchemeCustom() With {.Title = new_guid.ToString, .Id = new_guid, .SchemaColor1 = scheme_blue.SchemaColor1})
    End Sub

    Private Sub ColorPicker_SelectedColorChangedH1(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color?))
        e.Handled = True
    End Sub
End Class
