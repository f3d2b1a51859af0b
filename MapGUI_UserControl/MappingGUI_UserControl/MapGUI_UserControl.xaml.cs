using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using MapGUI_UserControl.Properties;
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace MappingGUI_UserControl
{
    /// <summary>
    /// Interaction logic for MapGUI_UserControl.xaml
    /// </summary>
    public partial class MapGUI_UserControl : UserControl
    {
        // Using a DependencyProperty as the backing store for IxtaToModel.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ixtaToModelProperty =
            DependencyProperty.Register("IxtaToModel", typeof(ICApp), typeof(MapGUI_UserControl), new PropertyMetadata(new PropertyChangedCallback(OnIxtaToModelChanged)));
        /// <summary>
        /// Pushes the new value into the view model, so the callback relies on DataContext still
        /// being the MapGUI_UserControl_ViewModel set in the constructor. Replacing DataContext
        /// from outside makes this cast throw.
        /// </summary>
        private static void OnIxtaToModelChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            MapGUI_UserControl MapGUI_UserControl_Instance = (MapGUI_UserControl)d;
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)MapGUI_UserControl_Instance.DataContext;

            // The value is cast to the concrete IxtaTo. An ICApp of any other type throws
            // InvalidCastException here, while a null value passes through as null.
            MapGUI_UserControl_ViewModel_Instance.IxtaToModel = (IxtaTo)d.GetValue(ixtaToModelProperty);
        }
        public ICApp IxtaToModel
        {
            get { return GetValue(ixtaToModelProperty) as ICApp; }
            set { SetValue(ixtaToModelProperty, value); }
        }

        // Using a DependencyProperty as the backing store for PrisIMapping.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty prisIMappingProperty =
            DependencyProperty.Register("PrisIMapping", typeof(IMapping), typeof(MapGUI_UserControl), new PropertyMetadata(new PropertyChangedCallback(OnPrisIMappingChanged)));
        /// <summary>
        /// PrisIMapping and PrisMapping both write the same view model PRIS_Mapping, so whichever
        /// was set last wins.
        /// </summary>
        private static void OnPrisIMappingChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            MapGUI_UserControl MapGUI_UserControl_Instance = (MapGUI_UserControl)d;
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)MapGUI_UserControl_Instance.DataContext;

            // Only a concrete Mapping is accepted here; any other IMapping implementation throws
            // on the cast.
            MapGUI_UserControl_ViewModel_Instance.PRIS_Mapping = (Mapping)d.GetValue(prisIMappingProperty);

        }
        public IMapping PrisIMapping
        {
            get { return GetValue(prisIMappingProperty) as IMapping; }
            set { SetValue(prisIMappingProperty, value); }
        }

        // Using a DependencyProperty as the backing store for PrisMapping.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty prisMappingProperty =
            DependencyProperty.Register("PrisMapping", typeof(Mapping), typeof(MapGUI_UserControl), new PropertyMetadata(new PropertyChangedCallback(OnPrisMappingChanged)));
        private static void OnPrisMappingChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            MapGUI_UserControl MapGUI_UserControl_Instance = (MapGUI_UserControl)d;
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)MapGUI_UserControl_Instance.DataContext;

            MapGUI_UserControl_ViewModel_Instance.PRIS_Mapping = (Mapping)d.GetValue(prisMappingProperty);
        }
        public Mapping PrisMapping
        {
            get { return GetValue(prisMappingProperty) as Mapping;  }
            set { SetValue(prisMappingProperty, value); }
        }

        // Using a DependencyProperty as the backing store for CCAccountUserNames.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty cCAccountUserNamesProperty =
            DependencyProperty.Register("CCAccountUserNames", typeof(List<string>), typeof(MapGUI_UserControl), new PropertyMetadata(new PropertyChangedCallback(OnCCAccountUserNamesChanged)));
        /// <summary>
        /// The list is handed to the view model and then sorted in place. The caller's own
        /// List&lt;string&gt; therefore ends up reordered as well.
        /// </summary>
        private static void OnCCAccountUserNamesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            MapGUI_UserControl MapGUI_UserControl_Instance = (MapGUI_UserControl)d;
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)MapGUI_UserControl_Instance.DataContext;

            MapGUI_UserControl_ViewModel_Instance.CCAccountUserNames = (List<string>)d.GetValue(cCAccountUserNamesProperty);
            // A null list assigned to CCAccountUserNames throws NullReferenceException here,
            // because Sort is called without a check.
            MapGUI_UserControl_ViewModel_Instance.CCAccountUserNames.Sort();
        }
        public List<string> CCAccountUserNames
        {
            get { return GetValue(cCAccountUserNamesProperty) as List<string>; }
            set { SetValue(cCAccountUserNamesProperty, value); }
        }


        /// <summary>
        /// The view model is created before anything else can touch DataContext, since every
        /// property callback and handler below casts DataContext to it.
        /// </summary>
        public MapGUI_UserControl()
        {
            InitializeComponent();

            DataContext = new MapGUI_UserControl_ViewModel(this);
            // The field type converter finds the app through this control.
            ((System.Windows.Data.Binding)FieldsTypeColumn.Binding).ConverterParameter = this;

            Loaded += MapGUI_UserControl_Loaded;
        }


        //*******************************************************************************************
        // Private functions
        //*******************************************************************************************

        private void MapGUI_UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)DataContext;

            // Pushes IxtaToModel again once the control is loaded, so a value set before this point
            // still reaches the view model. A null IxtaToModel is passed on as null.
            MapGUI_UserControl_ViewModel_Instance.IxtaToModel = (IxtaTo)IxtaToModel;
        }

        /// <summary>
        /// Editing the server or database text makes the previous connection test stale, so it is
        /// marked invalid and the connection string is rebuilt. While OnMappingLoadedIsActive is
        /// set, the text is being filled in by the view model and nothing is reset.
        /// </summary>
        private void EditableCmbBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)DataContext;

            if (!MapGUI_UserControl_ViewModel_Instance.OnMappingLoadedIsActive)
            {
                MapGUI_UserControl_ViewModel_Instance.ConnectionStringIsValid = false;

                MapGUI_UserControl_ViewModel_Instance.DatabaseHelper.UpdateSqlConnectionString();
            }
        }

        /// <summary>
        /// One double-click puts the clicked cell straight into edit mode and moves keyboard focus
        /// into its editor.
        /// </summary>
        private void DataGridCell_PreviewMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e) 
        {
            DataGridCell dataGridCell = sender as DataGridCell;

            // This the datagrid as the cell's parent.
            DependencyObject parent = VisualTreeHelper.GetParent(dataGridCell);

            // At this point, the visual tree is look at until
            // a System.Windows.Controls.DataGrid has been found to serve as the cell's parent.
            // If none exists, then likely this cell does not exist within a panel that is a child of a DataGrid.
            while (parent != null && parent.GetType() != typeof(System.Windows.Controls.DataGrid))
            {
                parent = VisualTreeHelper.GetParent(parent);
            }

            System.Windows.Controls.DataGrid dataGrid = parent as System.Windows.Controls.DataGrid;

            // Cells already in editing are left alone, so a double-click inside an open editor
            // keeps its normal text behaviour.
            if (!dataGridCell.IsEditing && dataGrid != null)
            {
                // Set focus to the cell first.
                // If this code is not included, that is if the current cell is not specifically set beforehand to the cell the user double-clicked on,
                // the DataGrid's BeginEdit() method will simply go to whatever cell happens to have the focus currently, and update that cell's style to include our specific editing scheme.
                dataGridCell.Focus();

                // Set the current cell to the cell that got clicked on.
                dataGrid.CurrentCell = new DataGridCellInfo(dataGridCell);

                // Begin editing of the cell. This will update the style of the current cell to match the definition within CellStyle.
                dataGrid.BeginEdit();

                //set focus into the cell's content
                ContentPresenter cellContentPresenter = (ContentPresenter)dataGridCell.Content;
                // Only the first visual child of the presenter is looked at; if that child is not
                // a Control, the cell stays in edit mode without focus moving into it.
                if (cellContentPresenter != null && VisualTreeHelper.GetChildrenCount(cellContentPresenter) > 0)
                {
                    System.Windows.Controls.Control editingControl = VisualTreeHelper.GetChild(cellContentPresenter, 0) as System.Windows.Controls.Control;
                    if (editingControl != null)
                    {
                        editingControl.Focus();
                    }
                }
            }
        }

        private void UserControlMainWindow_Error(object sender, ValidationErrorEventArgs e)
        {

        }

        /// <summary>
        /// The mapping is passed by ref but only read, never reassigned. It must be a concrete
        /// Mapping, or the cast throws.
        /// </summary>
        public void SetMappingObject(ref IMapping pRIS_Mapping, List<string> cCAccountUserNames)
        {
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)DataContext;

            // Unlike the CCAccountUserNames property setter, this path does not sort the list.
            // The users are set first, because loading the mapping matches its user entries to them.
            MapGUI_UserControl_ViewModel_Instance.CCAccountUserNames = cCAccountUserNames;
            // The setter loads only another object; the same one, refilled from the server copy,
            // is loaded again here.
            if (ReferenceEquals(MapGUI_UserControl_ViewModel_Instance.PRIS_Mapping, pRIS_Mapping))
                MapGUI_UserControl_ViewModel_Instance.CommonHelper.OnMappingLoaded();
            else
                MapGUI_UserControl_ViewModel_Instance.PRIS_Mapping = (Mapping)pRIS_Mapping;
        }

        /// <summary>
        /// Returns the view model's mapping object itself, not a copy, so edits made in the grids
        /// show up in it.
        /// </summary>
        public IMapping GetMappingObject()
        {
            MapGUI_UserControl_ViewModel MapGUI_UserControl_ViewModel_Instance = (MapGUI_UserControl_ViewModel)DataContext;

            return MapGUI_UserControl_ViewModel_Instance.PRIS_Mapping;
        }

    }
}
