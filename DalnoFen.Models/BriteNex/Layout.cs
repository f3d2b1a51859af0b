using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models.Designer;
using DalnoFen.Types;

namespace DalnoFen.Models.BriteNex
{
    /// <summary>
    /// An app's layout: a colour schema with the icon and logo keys and the predefined design.
    /// </summary>
    public class Layout : ColorSchema, ILayout
    {
        private string iconResourceKey;
        private string logoResourceKey;
        private Design predefinedDesign;

        public string IconResourceKey { get => iconResourceKey; set => SetProperty(ref iconResourceKey, value); }

        public string LogoResourceKey { get => logoResourceKey; set => SetProperty(ref logoResourceKey, value); }

        public Design PredefinedDesign { get => predefinedDesign; set => SetProperty(ref predefinedDesign, value); }
    }
}
