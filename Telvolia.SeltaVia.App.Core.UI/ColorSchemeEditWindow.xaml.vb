Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' Interaction logic for ColorSchemeEditWindow.xaml
''' </summary>
Partial Public Class ColorSchemeEditWindow
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Nothing is kept here. Both arguments go straight to the embedded clrScheme control.
    ''' </summary>
    Public Sub Init(ByRef account As Account, ByRef app As WorkflowAppDesigner)
        Me.clrScheme.Init(account, app)
    End Sub
End Class
