/*
 * Makes every table of a mapping take part in at least one relation, with the first entry of
 * Tables as master of each added link.
 */
namespace DalnoFen.AppTransformer.Usercontrol.Helper
{
    using DalnoFen.AppTransformer.Usercontrol.ViewModels;
    using DalnoFen.Interfaces.Pris;
    using DalnoFen.Models.Pris;

    using System.Linq;

    internal class RelationsHelper
    {
        private MainViewModel mainViewModel;
        public RelationsHelper(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        internal void CreateMissingRelations(Mapping pRISMapping)
        {
            // A table counts as related when it is master or detail of any relation; Tables must
            // be non-empty because its first entry is read.
            var tablesWithoutRelation = pRISMapping.Tables.Where(x => !pRISMapping.Relations.Any(y => y.MasterTable == x.Name || y.DetailTable == x.Name));

            // If only the first table is unrelated, e.g. a single table A, it gets a relation with
            // just MasterTable set.
            if (tablesWithoutRelation.Count() == 1 && tablesWithoutRelation.First().Name == pRISMapping.Tables.First().Name)
            {
                pRISMapping.Relations.Add(new Relation { MasterTable = pRISMapping.Tables.First().Name });
                return;
            }

            // Otherwise, e.g. tables A, B, C with relation A to B adds A to C.
            foreach (ITable item in tablesWithoutRelation)
            {
                if (item.Name != pRISMapping.Tables.First().Name)
                {
                    pRISMapping.Relations.Add(new Relation { MasterTable = pRISMapping.Tables.First().Name, DetailTable = item.Name });
                }
            }
        }

        internal bool IsForAllTablesRealitonsExisting(Mapping pRISMapping)
        {
            // Empty Tables gives true.
            return pRISMapping.Tables.Where(x => !pRISMapping.Relations.Any(y => y.MasterTable == x.Name || y.DetailTable == x.Name)).Count() == 0;
        }
    }
}
