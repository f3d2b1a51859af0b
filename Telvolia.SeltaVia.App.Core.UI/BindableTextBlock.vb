' A TextBlock whose inline content can be set through a bound collection. Assigning
' BindableInlines runs a callback that clears the current inlines and adds every item of the new
' collection.
Imports System.Windows.Controls
Imports System.Windows
Imports DalnoFen.Interfaces
Imports System.Collections.ObjectModel
Imports System.Windows.Documents
Public Class BindableTextBlock
    Inherits TextBlock
    Public Shared ReadOnly BindableInlinesProperty As DependencyProperty = DependencyProperty.Register("BindableInlines", GetType(ObservableCollection(Of Inline)), GetType(BindableTextBlock), New UIPropertyMetadata(Nothing, AddressOf OnInlinesPropertyChanged))

    Public Property BindableInlines() As ObservableCollection(Of Inline)

        Get

            Return GetValue(BindableInlinesProperty)

        End Get

        set


            SetValue(BindableInlinesProperty, Value)

        End Set

    End Property



    Private Shared Sub OnInlinesPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim source = CType(sender, BindableTextBlock)

        source.Inlines.Clear()

        ' Only assigning a whole new collection runs this. Items added later to the same
        ' ObservableCollection are not shown, because no CollectionChanged handler is attached.
        source.Inlines.AddRange(CType(e.NewValue, ObservableCollection(Of Inline)))

    End Sub


End Class
