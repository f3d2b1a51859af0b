using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;

namespace DalnoFen.AppTransformer.Usercontrol
{
    /// <summary>
    /// The Auto-Creator: a wizard that turns SQL tables or an HTML form into parts of an app, or an
    /// app into SQL tables, and raises IxtaToCreated / PrisMappingCreated when it has written them.
    /// </summary>
    public partial class Control : UserControl
    {
        public static readonly RoutedEvent IxtaToCreatedEvent = EventManager.RegisterRoutedEvent("IxtaToCreated", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Control));

        public static readonly RoutedEvent PrisMappingCreatedEvent = EventManager.RegisterRoutedEvent("PrisMappingCreated", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(Control));

        /// <summary>
        /// The app the wizard works on; the wizard restarts when an app with another Id is set.
        /// </summary>
        public static readonly DependencyProperty IxtaToModelProperty = DependencyProperty.Register("IxtaToModel", typeof(ICApp), typeof(Control), new PropertyMetadata(null, OnIxtaToModelChanged));

        /// <summary>
        /// The mappings of the app, offered on the PRIS mapping step.
        /// </summary>
        public static readonly DependencyProperty PrisMappingsProperty = DependencyProperty.Register("PrisMappings", typeof(ObservableCollection<Mapping>), typeof(Control), new PropertyMetadata(null, OnPrisMappingsChanged));

        /// <summary>
        /// The mapping the wizard builds; read by the host after PrisMappingCreated.
        /// </summary>
        public static readonly DependencyProperty PrisMappingProperty = DependencyProperty.Register("PrisMapping", typeof(Mapping), typeof(Control));

        public static readonly DependencyProperty HasUserInputProperty = DependencyProperty.Register("HasUserInput", typeof(bool), typeof(Control));

        private readonly MainViewModel mainViewModel;

        public Control()
        {
            InitializeComponent();
            mainViewModel = new MainViewModel(this);
            // Set on the root panel, not on the control, so bindings the host sets on the control
            // keep the host's data context.
            LayoutRoot.DataContext = mainViewModel;
            mainViewModel.PropertyChanged += MainViewModel_PropertyChanged;
        }

        public event RoutedEventHandler IxtaToCreated
        {
            add => AddHandler(IxtaToCreatedEvent, value);
            remove => RemoveHandler(IxtaToCreatedEvent, value);
        }

        public event RoutedEventHandler PrisMappingCreated
        {
            add => AddHandler(PrisMappingCreatedEvent, value);
            remove => RemoveHandler(PrisMappingCreatedEvent, value);
        }

        public ICApp IxtaToModel
        {
            get => (ICApp)GetValue(IxtaToModelProperty);
            set => SetValue(IxtaToModelProperty, value);
        }

        public ObservableCollection<Mapping> PrisMappings
        {
            get => (ObservableCollection<Mapping>)GetValue(PrisMappingsProperty);
            set => SetValue(PrisMappingsProperty, value);
        }

        public Mapping PrisMapping
        {
            get => (Mapping)GetValue(PrisMappingProperty);
            set => SetValue(PrisMappingProperty, value);
        }

        /// <summary>
        /// True once the user has changed something in the wizard that is not yet created.
        /// </summary>
        public bool HasUserInput
        {
            get => (bool)GetValue(HasUserInputProperty);
            set => SetValue(HasUserInputProperty, value);
        }

        /// <summary>
        /// Starts the wizard over with a new basic mapping.
        /// </summary>
        public void Reset()
        {
            mainViewModel.CommonHelper.Reset();
        }

        public void OnIxtaToCreated()
        {
            RaiseEvent(new RoutedEventArgs(IxtaToCreatedEvent, this));
        }

        public void OnPrisMappingCreated()
        {
            RaiseEvent(new RoutedEventArgs(PrisMappingCreatedEvent, this));
        }

        private static void OnIxtaToModelChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((Control)d).mainViewModel.IxtaToModel = e.NewValue as IxtaTo;
        }

        private static void OnPrisMappingsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((Control)d).mainViewModel.PrisMappings = e.NewValue as ObservableCollection<Mapping>;
        }

        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            mainViewModel.ControlWindowLoadedCommand.Execute(null);
        }

        /// <summary>
        /// Shows the database panel while the database step is the current one.
        /// </summary>
        private void MainViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "DisplayViewModel")
            {
                DbConnectionDataView.Visibility = mainViewModel.DisplayViewModel is DatabaseViewModel ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// The password box has no bindable password, so it is copied into the mapping's database
        /// settings, which rebuilds the connection string.
        /// </summary>
        private void SqlPasswordTxtBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (mainViewModel.PRIS_Mapping?.Database != null)
            {
                mainViewModel.PRIS_Mapping.Database.Password = SqlPasswordTxtBox.Password;
            }
        }
    }
}
