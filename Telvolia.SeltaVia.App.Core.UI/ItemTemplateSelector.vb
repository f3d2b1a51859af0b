' Chooses the data template for list items, looking up resources from the container. Repeat
' controls get RepeatItemTemplate, other form controls get FormControlItemTemplate, and anything
' else gets DefaultItemTemplate, which is also the fallback when a resource is missing. A page is
' judged by the first control of its first group.
Imports System.Windows
Imports System.Windows.Controls
Imports DalnoFen.Interfaces
Public Class ItemTemplateSelector
    Inherits DataTemplateSelector

 
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate

        If item Is Nothing Then
            Return Nothing
        End If
        Dim template As String = "DefaultItemTemplate"

        Dim element As FrameworkElement = CType(container, FrameworkElement)
        If Not element Is Nothing Then
            ' This is captured before a page is replaced by its control, so a page whose control
            ' isn't Repeat keeps DefaultItemTemplate.
            Dim isFormControl As Boolean = TypeOf item Is BriteNex.IFormControl
            If TypeOf item Is BriteNex.IPage Then
                ' Assumes the page is a PageDesigner with at least one content item, since First
                ' throws on empty content. A group with no controls yields Nothing, and then no
                ' template is returned.
                item = CType(CType(item, Model.PageDesigner).Content, IEnumerable(Of BriteNex.IFormControl)).First().FormControls.FirstOrDefault()
            End If
            If item Is Nothing Then Return Nothing
            Dim fc As DalnoFen.Types.FormControlType = CType(item, BriteNex.IFormControl).Type

            Select Case fc
                Case DalnoFen.Types.FormControlType.Repeat
                    template = "RepeatItemTemplate"
                 
                Case Else
                    If isFormControl Then
                        template = "FormControlItemTemplate"
                    End If

            End Select
            Dim newTemplate = element.TryFindResource(template)
            If newTemplate Is Nothing Then Return element.TryFindResource("DefaultItemTemplate")
            Return CType(newTemplate, DataTemplate)
        End If
        ' Reached only when container is Nothing, because casting any other non-FrameworkElement
        ' throws.
        Return MyBase.SelectTemplate(item, container)
    End Function
End Class
