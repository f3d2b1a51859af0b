/*
 * Pairs a transform mode with the observable list of grid rows built for it; both are bindable
 * properties that raise change notification through NotifyBase's SetProperty.
 */
using System.Collections.ObjectModel;
using DalnoFen.Models;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// The rows of the transformer grid for one transform mode.
    /// </summary>
    public class TransformerMapping : NotifyBase, ITransformerMapping
    {
        private TransformDataModeTypes _transformDataModeType;
        /// <summary>
        /// Starts empty so that rows can be added at once. Replacing the list through the setter
        /// swaps it whole, and later additions go to the new list.
        /// </summary>
        private ObservableCollection<TransformerItem> _transformerItems = new ObservableCollection<TransformerItem>();

        public TransformDataModeTypes TransformDataModeType { get => _transformDataModeType; set => SetProperty(ref _transformDataModeType, value); }

        public ObservableCollection<TransformerItem> TransformerItems { get => _transformerItems; set => SetProperty(ref _transformerItems, value); }
    }
}
