' A control exposes a form control designer and a workflow app as two dependency properties, so
' XAML can bind to them and a template can reach the edited element and its app. Both properties
' default to Nothing until they are bound.
Imports System.Windows
Imports System.Windows.Controls
Imports Telvolia.SeltaVia.App.Core.Model

Public Class StandardBaseFormControl
    Inherits UserControl

    Public Sub New()



        InitializeComponent()
    End Sub

    Public Shared ReadOnly formControlProperty As DependencyProperty = DependencyProperty.Register("FormControl", GetType(FormControlDesigner), GetType(StandardBaseFormControl), New FrameworkPropertyMetadata(Nothing))


    Public Shared ReadOnly appProperty As DependencyProperty = DependencyProperty.Register("App", GetType(WorkflowAppDesigner), GetType(StandardBaseFormControl), New FrameworkPropertyMetadata(Nothing))

    Public Property FormControl As FormControlDesigner
        Get
            Return GetValue(formControlProperty)
        End Get
        Set(value As FormControlDesigner)
            SetValue(formControlProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' Reads and writes go straight through GetValue and SetValue, so bindings and local sets stay
    ''' in step.
    ''' </summary>
    Public Property App As WorkflowAppDesigner
        Get
            Return GetValue(appproperty)
        End Get
        Set(value As WorkflowAppDesigner)
            SetValue(appProperty, value)
        End Set
    End Property

End Class
