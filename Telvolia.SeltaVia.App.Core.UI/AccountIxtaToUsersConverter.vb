' Builds a line-per-user list of the users linked to a Guid, reading the candidate users from the
' Content of a Label passed as the converter parameter. Any failure, such as a value that is not a
' Guid or a Label whose Content is not an IList(Of User), is swallowed and yields an empty string.
Imports System.Windows.Controls
Imports Telvolia.SeltaVia.App.Core.Model

Public NotInheritable Class AccountIxtaToUsersConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Dim currentIxtaToId As Guid = DirectCast(value, Guid)
            Dim users As IList(Of User) = DirectCast(DirectCast(parameter, Label).Content, IList(Of User))
            Dim stringBuilder As New System.Text.StringBuilder()
            For Each user As User In users.Where(Function(f) f.UserId <> "1000" AndAlso f.BriteNex.Contains(currentIxtaToId)).OrderBy(Function(f) f.UserId)
                stringBuilder.AppendLine(user.Firstname & " " & user.Name & " (" & user.UserId & ")")
            Next

            ' Trim drops the line break that AppendLine leaves after the last user.
            Return stringBuilder.ToString().Trim()


        Catch ex As Exception

        End Try
        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
