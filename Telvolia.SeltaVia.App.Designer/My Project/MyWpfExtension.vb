Namespace My
    ''' <summary>
    ''' My.Application of a WPF program: the running Application (Application.xaml.vb, which holds Info).
    ''' </summary>
    <HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application() As Global.Telvolia.SeltaVia.App.Designer.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.Telvolia.SeltaVia.App.Designer.Application)
            End Get
        End Property
    End Module
End Namespace
