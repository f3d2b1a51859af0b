using System.Linq;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// Declares a mandatory interface which must be implement by any mapping factory item
    /// We use an Interface here because the mapping controller must be able be able to create
    /// a flexable collections free of choice of mapping types/factories
    /// 
    /// </summary>
    public interface ITransformerFactoryItem
    {
        /// <summary>
        /// Creates a TransformerMapping object from the source, gets filled into a CollectionView by the Controller
        /// 
        /// </summary>
        /// <returns></returns>
        ITransformerMapping CreateMappingFromSource();
        /// <summary>
        /// Writes the edited mapping back to the target of this factory.
        /// </summary>
        void WriteMappingToTarget(ITransformerMapping transformerMapping);
        /// <summary>
        /// Builds the final mapping from the edited items, the IxtaTo model and the existing mapping,
        /// according to the mapping type.
        /// </summary>
        void CreateFinalPrisMapping(ITransformerMapping transformerMapping, IxtaTo ixtaToModel, Mapping pRISMapping, MappingTypes mappingType);
    }
}
