Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
''' <summary>
''' Customizes the template cycling.
''' </summary>
Public Class RadioButtonItemsSelector
    Inherits System.Windows.Controls.DataTemplateSelector

    ''' <summary>
    ''' The odd template.
    ''' </summary>
    Public Property OddTemplate As DataTemplate

    ''' <summary>
    ''' The own template.
    ''' </summary>
    Public Property OwnTemplate As DataTemplate

    Private _name As String = "RadioButtonsPreviewTemplate"
    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String)
        _name = name
    End Sub

    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate

        If item Is Nothing Then
            Return MyBase.SelectTemplate(item, container)
        End If

        ' The type must match exactly, so subclasses of ValueJson fall through to the base
        ' selector.
        If item.[GetType]() Is GetType(ValueJson) Then
            ' Needs Application.Current.MainWindow to be set. FindResource throws if no
            ' resource has the key _name.
            Return (CType(System.Windows.Application.Current.MainWindow.FindResource(_name), DataTemplate))
        End If

        If item Is CollectionView.NewItemPlaceholder Then
            ' an empty data templates ensures that the placeholder will not be shown
            Return New DataTemplate()
        End If

        ' Every other item gets the base result.
        Return MyBase.SelectTemplate(item, container)
    End Function
End Class
