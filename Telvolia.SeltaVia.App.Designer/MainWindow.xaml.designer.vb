Option Strict Off
Option Explicit On

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements System.Windows.Markup.IComponentConnector
    
    
    #ExternalSource("..\..\MainWindow.xaml",561)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents tabOneSiteMultipleQuestions As System.Windows.Controls.TabItem
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",589)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents pListViewControl1 As Telvolia.SeltaVia.App.Core.UI.OnePageMultipleQuestionsPagesListViewControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",595)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents peProperties As Telvolia.SeltaVia.App.Core.UI.PageElementPropertiesV2Control
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",602)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents previewControl As Telvolia.SeltaVia.App.Core.UI.OneSiteOneQuestionPreviewControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",607)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents previewControl2 As Telvolia.SeltaVia.App.Core.UI.SingeSitePreviewControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",612)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents previewControl3 As Telvolia.SeltaVia.App.Core.UI.GroupedAppPreviewControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",617)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents loginWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",619)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents loginControl As Telvolia.SeltaVia.App.Core.UI.LoginControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",624)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents publishWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",626)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents publishControl As Telvolia.SeltaVia.App.Core.UI.PublishControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",631)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents deleteWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",633)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents deleteControl As Telvolia.SeltaVia.App.Core.UI.DeleteControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",638)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents newAppWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",640)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents newAppControl As Telvolia.SeltaVia.App.Core.UI.NewAppControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",645)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents newMappingWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",647)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents newMappingControl As Telvolia.SeltaVia.App.Core.UI.NewMappingControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",652)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents settingsWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",654)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents settingsControl As Telvolia.SeltaVia.App.Core.UI.AppSettingsControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",659)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents settingsMappingWindow As Telvolia.SeltaVia.App.Core.UI.MyChildWindow
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\MainWindow.xaml",661)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents settingsMappingControl As Telvolia.SeltaVia.App.Core.UI.MappingSettingsControl
    
    #End ExternalSource
    
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/Telvolia.App.Designer;component/mainwindow.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\MainWindow.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            
            #ExternalSource("..\..\MainWindow.xaml",42)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_New)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",43)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_New)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 2) Then
            
            #ExternalSource("..\..\MainWindow.xaml",46)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Save)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",47)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Save)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 3) Then
            
            #ExternalSource("..\..\MainWindow.xaml",48)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Login)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",49)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Login)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 4) Then
            
            #ExternalSource("..\..\MainWindow.xaml",50)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Settings)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",51)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Settings)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 5) Then
            
            #ExternalSource("..\..\MainWindow.xaml",52)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Cancel)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",53)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Cancel)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 6) Then
            
            #ExternalSource("..\..\MainWindow.xaml",54)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Local)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",55)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Local)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 7) Then
            
            #ExternalSource("..\..\MainWindow.xaml",56)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Load)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",57)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Load)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 8) Then
            
            #ExternalSource("..\..\MainWindow.xaml",58)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Undo)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",59)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Undo)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 9) Then
            
            #ExternalSource("..\..\MainWindow.xaml",60)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Refresh)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",61)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Refresh)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 10) Then
            
            #ExternalSource("..\..\MainWindow.xaml",62)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_DataLists)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",63)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_DataLists)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 11) Then
            
            #ExternalSource("..\..\MainWindow.xaml",64)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Users)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",65)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Users)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 12) Then
            
            #ExternalSource("..\..\MainWindow.xaml",66)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Account)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",67)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Account)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 13) Then
            
            #ExternalSource("..\..\MainWindow.xaml",68)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_ElementDelete)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",69)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_ElementDelete)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 14) Then
            
            #ExternalSource("..\..\MainWindow.xaml",70)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_ElementDuplicate)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",71)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_ElementDuplicate)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 15) Then
            
            #ExternalSource("..\..\MainWindow.xaml",78)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).CanExecute, New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CommandBinding_CanExecute_Transformer)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",79)
            AddHandler DirectCast(target,System.Windows.Input.CommandBinding).Executed, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.CommandBinding_Executed_Transformer)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 16) Then
            
            #ExternalSource("..\..\MainWindow.xaml",169)
            Me.mainGrid = CType(target,System.Windows.Controls.Grid)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 17) Then
            
            #ExternalSource("..\..\MainWindow.xaml",307)
            AddHandler DirectCast(target,System.Windows.Controls.StackPanel).MouseDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.StackPanel_MouseDown)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 18) Then
            
            #ExternalSource("..\..\MainWindow.xaml",319)
            Me.configControlNew = CType(target,Telvolia.SeltaVia.App.Core.UI.FluentRibbonMenu)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 19) Then
            
            #ExternalSource("..\..\MainWindow.xaml",425)
            Me.subGrid = CType(target,System.Windows.Controls.Grid)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 20) Then
            
            #ExternalSource("..\..\MainWindow.xaml",449)
            Me.colFormControls = CType(target,System.Windows.Controls.ColumnDefinition)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 21) Then
            
            #ExternalSource("..\..\MainWindow.xaml",469)
            Me.colMain = CType(target,System.Windows.Controls.ColumnDefinition)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 22) Then
            
            #ExternalSource("..\..\MainWindow.xaml",471)
            Me.colMapping = CType(target,System.Windows.Controls.ColumnDefinition)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 23) Then
            
            #ExternalSource("..\..\MainWindow.xaml",477)
            Me.colTransformer = CType(target,System.Windows.Controls.ColumnDefinition)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 24) Then
            
            #ExternalSource("..\..\MainWindow.xaml",503)
            Me.colProperties = CType(target,System.Windows.Controls.ColumnDefinition)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 25) Then
            
            #ExternalSource("..\..\MainWindow.xaml",505)
            Me.colPreview = CType(target,System.Windows.Controls.ColumnDefinition)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 26) Then
            
            #ExternalSource("..\..\MainWindow.xaml",508)
            Me.peListViewControl = CType(target,Telvolia.SeltaVia.App.Core.UI.PageElementsListViewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 27) Then
            
            #ExternalSource("..\..\MainWindow.xaml",551)
            Me.mappingControl = CType(target,MappingGUI_UserControl.MapGUI_UserControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 28) Then
            
            #ExternalSource("..\..\MainWindow.xaml",555)
            Me.transformerControl = CType(target,DalnoFen.AppTransformer.Usercontrol.Control)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",556)
            AddHandler Me.transformerControl.IxtaToCreated, New System.Windows.RoutedEventHandler(AddressOf Me.Control_IxtaToCreated)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",557)
            AddHandler Me.transformerControl.PrisMappingCreated, New System.Windows.RoutedEventHandler(AddressOf Me.Control_PrisMappingCreated)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 29) Then
            
            #ExternalSource("..\..\MainWindow.xaml",560)
            Me.tabContent = CType(target,System.Windows.Controls.TabControl)
            
            #End ExternalSource
            
            #ExternalSource("..\..\MainWindow.xaml",561)
            AddHandler Me.tabContent.SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.TabControl_SelectionChanged)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 30) Then
            
            #ExternalSource("..\..\MainWindow.xaml",563)
            Me.tabOneSiteOneQuestion = CType(target,System.Windows.Controls.TabItem)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 31) Then
            
            #ExternalSource("..\..\MainWindow.xaml",589)
            Me.pListViewControl = CType(target,Telvolia.SeltaVia.App.Core.UI.PagesListViewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 32) Then
            
            #ExternalSource("..\..\MainWindow.xaml",590)
            Me.tabSingleSite = CType(target,System.Windows.Controls.TabItem)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 33) Then
            
            #ExternalSource("..\..\MainWindow.xaml",593)
            Me.pListViewControl2 = CType(target,Telvolia.SeltaVia.App.Core.UI.SingleSitePagesListViewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 34) Then
            
            #ExternalSource("..\..\MainWindow.xaml",601)
            Me.tabOneSiteMultipleQuestions = CType(target,System.Windows.Controls.TabItem)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 35) Then
            
            #ExternalSource("..\..\MainWindow.xaml",602)
            Me.pListViewControl1 = CType(target,Telvolia.SeltaVia.App.Core.UI.OnePageMultipleQuestionsPagesListViewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 36) Then
            
            #ExternalSource("..\..\MainWindow.xaml",611)
            Me.peProperties = CType(target,Telvolia.SeltaVia.App.Core.UI.PageElementPropertiesV2Control)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 37) Then
            
            #ExternalSource("..\..\MainWindow.xaml",642)
            Me.previewControl = CType(target,Telvolia.SeltaVia.App.Core.UI.OneSiteOneQuestionPreviewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 38) Then
            
            #ExternalSource("..\..\MainWindow.xaml",643)
            Me.previewControl2 = CType(target,Telvolia.SeltaVia.App.Core.UI.SingeSitePreviewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 39) Then
            
            #ExternalSource("..\..\MainWindow.xaml",644)
            Me.previewControl3 = CType(target,Telvolia.SeltaVia.App.Core.UI.GroupedAppPreviewControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 40) Then
            
            #ExternalSource("..\..\MainWindow.xaml",681)
            Me.loginWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 41) Then
            
            #ExternalSource("..\..\MainWindow.xaml",682)
            Me.loginControl = CType(target,Telvolia.SeltaVia.App.Core.UI.LoginControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 42) Then
            
            #ExternalSource("..\..\MainWindow.xaml",694)
            Me.publishWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 43) Then
            
            #ExternalSource("..\..\MainWindow.xaml",695)
            Me.publishControl = CType(target,Telvolia.SeltaVia.App.Core.UI.PublishControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 44) Then
            
            #ExternalSource("..\..\MainWindow.xaml",703)
            Me.deleteWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 45) Then
            
            #ExternalSource("..\..\MainWindow.xaml",704)
            Me.deleteControl = CType(target,Telvolia.SeltaVia.App.Core.UI.DeleteControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 46) Then
            
            #ExternalSource("..\..\MainWindow.xaml",711)
            Me.newAppWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 47) Then
            
            #ExternalSource("..\..\MainWindow.xaml",712)
            Me.newAppControl = CType(target,Telvolia.SeltaVia.App.Core.UI.NewAppControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 48) Then
            
            #ExternalSource("..\..\MainWindow.xaml",721)
            Me.newMappingWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 49) Then
            
            #ExternalSource("..\..\MainWindow.xaml",722)
            Me.newMappingControl = CType(target,Telvolia.SeltaVia.App.Core.UI.NewMappingControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 50) Then
            
            #ExternalSource("..\..\MainWindow.xaml",729)
            Me.settingsWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 51) Then
            
            #ExternalSource("..\..\MainWindow.xaml",730)
            Me.settingsControl = CType(target,Telvolia.SeltaVia.App.Core.UI.AppSettingsControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 52) Then
            
            #ExternalSource("..\..\MainWindow.xaml",743)
            Me.settingsMappingWindow = CType(target,Telvolia.SeltaVia.App.Core.UI.MyChildWindow)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 53) Then
            
            #ExternalSource("..\..\MainWindow.xaml",744)
            Me.settingsMappingControl = CType(target,Telvolia.SeltaVia.App.Core.UI.MappingSettingsControl)
            
            #End ExternalSource
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
End Class
