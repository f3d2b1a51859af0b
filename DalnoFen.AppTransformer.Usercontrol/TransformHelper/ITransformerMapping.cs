using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using System.Collections.ObjectModel;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// Declares a mandatory interface which must be implement by any transformer mapping factory item
    /// We use an Interface here because the mapping controller must be able be able to create
    /// a flexable collections free of choice of enumeration types
    /// 
    /// </summary>
    public interface ITransformerMapping
    {
        /// <summary>
        /// Identifies the mode the mapping was built for; it uses the same values the wizard
        /// switches on.
        /// </summary>
        Enumerations.Enumerations.TransformDataModeTypes TransformDataModeType { get; set; }
        /// <summary>
        /// Every item is a concrete TransformerItem, which the grid binds to and the select-all
        /// command iterates over.
        /// </summary>
        ObservableCollection<TransformerItem> TransformerItems { get; set; }
    }
}
