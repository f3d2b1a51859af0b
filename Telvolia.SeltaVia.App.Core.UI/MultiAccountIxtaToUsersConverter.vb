' Checks the Guid in values(0) against the user collection in values(1). It returns "1" on a match
' and an empty string otherwise, and ConvertBack returns Nothing.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Telvolia.SeltaVia.App.Core.Model

Public NotInheritable Class MultiAccountIxtaToUsersConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' Both values must already be set, and no cast is tried while either is still UnsetValue.
        ' And evaluates both sides, unlike AndAlso.
        If Not values(0) Is DependencyProperty.UnsetValue And Not values(1) Is DependencyProperty.UnsetValue Then
            ' A value of the wrong type, or a null collection, throws into the empty Catch and
            ' ends in "".
            Try
                Dim _ixtaToId As Guid = CType(values(0), Guid)
                ' User "1000" never counts. "1" means at least one other user has this app ID in
                ' BriteNex.
                If CType(values(1), ObservableCollection(Of User)).Where(Function(f) f.UserId <> "1000" AndAlso f.BriteNex.Contains(_ixtaToId)).Any Then
                    Return "1"
                End If

            Catch ex As Exception

            End Try

        End If

        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
