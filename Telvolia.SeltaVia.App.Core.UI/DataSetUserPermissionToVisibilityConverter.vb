' Decides visibility for a DataSet form control from two bound values: the control type and its
' value collection. The element is shown only when one of those values targets "Rows" and has
' non-blank custom data. A null array, a length other than two or any other type combination
' collapses it.
Imports DalnoFen.Types
Imports DalnoFen.Interfaces.BriteNex
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class DataSetUserPermissionToVisibilityConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If values Is Nothing Then
            Return Visibility.Collapsed
        End If

        SyncLock values
            If values.Length <> 2 Then
                Return Visibility.Collapsed
            End If
            'Control Type
            If TypeOf (values(0)) Is FormControlType AndAlso values(0) = FormControlType.DataSet AndAlso TypeOf (values(1)) Is ObservableCollection(Of IValue) Then
                ' ToList takes a snapshot, so the query below runs over a copy and not over the
                ' live collection.
                Dim vv = CType(values(1), ObservableCollection(Of IValue)).ToList
                If vv.Where(Function(f) f.Target = "Rows" AndAlso Not String.IsNullOrWhiteSpace(f.CustomData)).Any Then
                    Return Visibility.Visible
                End If
            End If

        End SyncLock

        Return Visibility.Collapsed
    End Function


    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
