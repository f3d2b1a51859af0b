/*
 * Holds the state for choosing an HTML source: the URI text, a parsed HtmlAgilityPack document, a
 * validity flag and a collection of HtmlNode items, each setter raising OnPropertyChanged. Any
 * change to the URI clears the validity flag, so an earlier check does not carry over to a new
 * address. The constructor passes this instance to OpenUriFileCommand, giving the command access
 * to these properties.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using DalnoFen.AppTransformer.Usercontrol.Commands;
using HtmlAgilityPack;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class HtmlSourceSelectorViewModel : ViewModelBase
    {

        private string _htmlSourceUri;
        private HtmlDocument _htmlDocument;
        private bool _isHtmlSourceValid;
        private ObservableCollection<HtmlNode> _htmlSourceInputNodes;
        private ICommand _openUriFileCommand;


        public HtmlSourceSelectorViewModel(MainViewModel mainViewModel) : base(mainViewModel)
        {
            IsHtmlSourceValid = false;
            // Starts as an empty collection rather than null, so a bound list has a source before
            // any document is loaded.
            HtmlSourceInputNodes = new ObservableCollection<HtmlNode>();
            OpenUriFileCommand = new OpenUriFileCommand(this);
        }

        public string HtmlSourceUri
        {
            get => _htmlSourceUri;
            set
            {
                // Setting the same URI again returns early, so IsHtmlSourceValid keeps its value
                // and no notification is raised.
                if (value!= _htmlSourceUri)
                {
                    // Validity is cleared before the new URI is stored and announced, so anything
                    // reacting to HtmlSourceUri already sees IsHtmlSourceValid as false.
                    IsHtmlSourceValid = false;
                    _htmlSourceUri = value;
                    OnPropertyChanged("HtmlSourceUri");
                }
            }

        }

        public HtmlDocument HtmlDocument
        {
            get => _htmlDocument;
            set
            {
                _htmlDocument = value;
                OnPropertyChanged("HtmlDocument");
            }
        }

        public bool IsHtmlSourceValid
        {
            get { return _isHtmlSourceValid; }
            set
            {
                _isHtmlSourceValid = value;
                OnPropertyChanged("IsHtmlSourceValid");
            }
        }


        public ObservableCollection<HtmlNode> HtmlSourceInputNodes
        {
            get => _htmlSourceInputNodes;
            set
            {
                _htmlSourceInputNodes = value;
                OnPropertyChanged("HtmlSourceInputNodes");
            }
        }

        #region Commands
        public ICommand OpenUriFileCommand
        {
            get => _openUriFileCommand;
            set
            {
                _openUriFileCommand = value;
                OnPropertyChanged("OpenUriFileCommand");
            }
        }
        #endregion


    }
}
