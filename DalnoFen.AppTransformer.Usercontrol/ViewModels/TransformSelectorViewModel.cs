/*
 * Offers the three transformation modes as display strings and keeps the chosen one in two forms.
 * The string itself is copied to DisplaySelectedTransformDataModeType on this object and on eight
 * sibling view models reached through MainViewModel. The matching TransformDataModeTypes value is
 * what TransformerViewModel's filter switches on. The constructor selects the first mode, so the
 * full setter already runs during construction.
 */
using System.Collections.Generic;
using System.Linq;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class TransformSelectorViewModel : ViewModelBase
    {
        private List<string> _transformDataModeTypes;

        private string _selectedTransformDataModeType;

        private TransformDataModeTypes _selectedTransformDataModeEnumType;

        public TransformSelectorViewModel(MainViewModel mainViewModel)
            : base(mainViewModel)
        {
            // The list order sets the default, because First() below picks the SQL-to-app mode.
            // The same strings serve as the case labels in the setter's switch.
            TransformDataModeTypes = new List<string>
            {
                "SQL-Tabelle zu App",
                "App zu SQL-Tabelle",
                "HTML-Seite zu App"
            };
            // This runs the full setter, which dereferences eight view models on MainViewModel.
            // They must already be assigned when this object is constructed, or the setter throws
            // a NullReferenceException.
            SelectedTransformDataModeType = TransformDataModeTypes.First();
        }

        public List<string> TransformDataModeTypes
        {
            get
            {
                return _transformDataModeTypes;
            }
            set
            {
                _transformDataModeTypes = value;
                OnPropertyChanged("TransformDataModeTypes");
            }
        }

        public string SelectedTransformDataModeType
        {
            get
            {
                return _selectedTransformDataModeType;
            }
            set
            {
                _selectedTransformDataModeType = value;
                // The label is broadcast before the enum is derived, so any sibling that reads
                // SelectedTransformDataModeEnumType while its own setter runs still gets the
                // previous mode.
                DisplaySelectedTransformDataModeType = value;
                MainViewModel.DatabaseViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.PrisMappingSelectorViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.TablesViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.HtmlSourceSelectorViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.TransformerViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.CreatorViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.NavigationControllerViewModel.DisplaySelectedTransformDataModeType = value;
                MainViewModel.RelationsViewModel.DisplaySelectedTransformDataModeType = value;

                // The cases must match the strings in the list exactly; any other string falls
                // back to SqlTable_To_IxtaTo.
                switch (value)
                {
                    case "SQL-Tabelle zu App":
                        SelectedTransformDataModeEnumType = Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo;
                        break;

                    case "App zu SQL-Tabelle":
                        SelectedTransformDataModeEnumType = Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable;
                        break;

                    case "HTML-Seite zu App":
                        SelectedTransformDataModeEnumType = Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo;
                        break;

                    default:
                        SelectedTransformDataModeEnumType = Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo;
                        break;
                }
                // These notifications are raised after the enum is updated, so listeners of
                // SelectedTransformDataModeType read the matching enum. The second notification
                // tells bindings on DummyTextDescriptionProp to re-read it.
                OnPropertyChanged("SelectedTransformDataModeType");
                OnPropertyChanged("DummyTextDescriptionProp");
            }
        }

        public TransformDataModeTypes SelectedTransformDataModeEnumType
        {
            get
            {
                return _selectedTransformDataModeEnumType;
            }
            set
            {
                _selectedTransformDataModeEnumType = value;
                OnPropertyChanged("SelectedTransformDataModeEnumType");
            }
        }
    }
}
