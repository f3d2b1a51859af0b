/*
 * Builds each test's main view model through WizardModel.Create around an in-memory app and
 * mapping. Each test then calls one helper or the SQL-table transformer and reads the results back
 * from the same mapping object, which the helpers change in place. The assertions compare whole
 * sequences, so the order in which tables, relations and map items are added is part of each
 * expected result.
 */
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Xunit;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace AppTransformer.Tests
{
    /// <summary>
    /// Rules of the app-to-SQL transform that need no server: column names, relations between the
    /// mapping's tables, and the keys, relations and map items of a newly created PRIS mapping.
    /// </summary>
    public class SqlMappingRulesTests
    {
        /// <summary>
        /// Spaces and dots become underscores while letters such as ß stay, and a name starting
        /// with a digit gains a leading underscore, so 2.Adresse becomes _2_Adresse.
        /// </summary>
        [Theory]
        [InlineData("Straße Nr.", "Straße_Nr_")]
        [InlineData("2.Adresse", "_2_Adresse")]
        public void FieldNamesBecomeSqlIdentifiers(string name, string column)
        {
            var transformerHelper = WizardModel.Create(WizardModel.App("A", Design.Standard), new Mapping()).TransformerHelper;

            Assert.Equal(column, transformerHelper.SanitizeSqlFieldName(name));
            // Over-long names are cut: 200 characters go in and 128 come out.
            Assert.Equal(128, transformerHelper.SanitizeSqlFieldName(new string('x', 200)).Length);
        }

        [Fact]
        public void TablesWithoutRelationBecomeDetailsOfTheFirstTable()
        {
            var mapping = new Mapping();
            foreach (string name in new[] { "A", "B", "C" })
            {
                // Table order matters: the first table added becomes the master of any table left
                // without a relation.
                mapping.Tables.Add(new Table { Name = name });
            }
            mapping.Relations.Add(new Relation { MasterTable = "A", DetailTable = "B" });
            var relationsHelper = WizardModel.Create(WizardModel.App("A", Design.Standard), mapping).RelationsHelper;
            // C appears in no relation yet, so the check fails before the missing relation is
            // created.
            Assert.False(relationsHelper.IsForAllTablesRealitonsExisting(mapping));

            relationsHelper.CreateMissingRelations(mapping);

            // The existing A>B relation is kept first, and A>C is appended after it.
            Assert.Equal(new[] { "A>B", "A>C" }, mapping.Relations.Select(r => $"{r.MasterTable}>{r.DetailTable}"));
            Assert.True(relationsHelper.IsForAllTablesRealitonsExisting(mapping));
        }

        [Fact]
        public void SingleTableGetsARelationWithoutDetail()
        {
            var mapping = new Mapping();
            mapping.Tables.Add(new Table { Name = "A" });

            // A lone table still gets a relation of its own, with the table as master and no
            // detail.
            WizardModel.Create(WizardModel.App("A", Design.Standard), mapping).RelationsHelper.CreateMissingRelations(mapping);

            Relation relation = (Relation)mapping.Relations.Single();
            Assert.Equal("A", relation.MasterTable);
            Assert.Null(relation.DetailTable);
        }

        [Fact]
        public void NewTaskMappingKeysDetailTablesToTheMasterAndMapsTheSelectedColumns()
        {
            IxtaTo app = WizardModel.App("Auftrag", Design.Standard);
            var mapping = new Mapping { Database = new Database() };
            mapping.Tables.Add(new Table { Name = "Auftrag" });
            mapping.Tables.Add(new Table { Name = "Auftrag_Posten" });
            mapping.Tables.Add(new Table { Name = "Auftrag_Fotos" });
            // Auftrag_Fotos is left without a relation, and the final mapping is expected to add
            // one from the master.
            mapping.Relations.Add(new Relation { MasterTable = "Auftrag", DetailTable = "Auftrag_Posten" });
            var mainViewModel = WizardModel.Create(app, mapping);
            mainViewModel.PrisMappings = new ObservableCollection<Mapping>();
            // Puts the selector into creating a new mapping before the final mapping is built.
            mainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked = true;

            var transformerMapping = new TransformerMapping();
            var foto = new FormControl(FormControlType.Camera) { InputFieldName = "Foto" };
            var hinweis = new FormControl(FormControlType.Text) { InputFieldName = "Hinweis" };
            mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, new FormControl(FormControlType.Textbox) { InputFieldName = "Ort" }, true, true, true, false, "Auftrag");
            mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, foto, true, true, false, false, "Auftrag_Fotos");
            // Only this call passes false as its first flag, and no Hinweis column appears among
            // the expected map items.
            mainViewModel.TransformerHelper.CreateTransformerItemEntry(transformerMapping, hinweis, false, true, true, false, "Auftrag");

            // Builds a task mapping from the three entries, changing the keys, relations, map
            // items and task mapping of mapping itself.
            mainViewModel.TransformFactory.GetInstance(TransformDataModeTypes.IxtaTo_To_SqlTable)
                .CreateFinalPrisMapping(transformerMapping, app, mapping, MappingTypes.Task);

            Assert.All(mapping.Tables, t => Assert.Equal("ID", t.PrimaryKeyField));
            // The master table, first in the list, gets neither a foreign key nor a task reference
            // column. Each detail table gets both, and its key is named after the master plus _ID.
            Assert.Equal(new string[] { null, "Auftrag_ID", "Auftrag_ID" }, mapping.Tables.Select(t => t.ForeignKeyField));
            Assert.Equal(new string[] { null, "TaskReferenceGUID", "TaskReferenceGUID" }, mapping.Tables.Select(t => t.TaskIdField));
            Assert.Equal(new[] { "Auftrag>Auftrag_Posten", "Auftrag>Auftrag_Fotos" }, mapping.Relations.Select(r => $"{r.MasterTable}>{r.DetailTable}"));
            // The unselected description text is left out; the photo maps its file and its three
            // file columns.
            Assert.Equal(new[] { "Auftrag.Ort", "Auftrag_Fotos.Foto", "Auftrag_Fotos.Foto_Beschreibung", "Auftrag_Fotos.Foto_FileName", "Auftrag_Fotos.Foto_FileFormat" },
                mapping.MapItems.Select(m => $"{m.Table}.{m.Field}"));
            // The description column is filled from the photo control's Description value
            // property.
            Assert.Equal(nameof(FormControlValuePropertyTypes.Description), mapping.MapItems.Single(m => m.Field == "Foto_Beschreibung").ValueProperty);
            Assert.Equal("Auftrag", mapping.TaskMapping.Table);
            // The master's task id column is TaskGUID, which differs from the TaskReferenceGUID
            // column of the detail tables.
            Assert.Equal("TaskGUID", mapping.TaskMapping.TaskIdField);
            // The task fields name the task columns added to the master table.
            Assert.Equal("TaskType", mapping.TaskMapping.AppNameField);
            // Three task property columns, expected in this order.
            Assert.Equal(new[] { "TaskSubject", "TaskDeadline", "TaskUser" }, mapping.TaskMapping.TaskProperties.Select(p => p.Field));
        }

        [Fact]
        public void ExtendedMappingKeysADetailOfADetailTableToItsOwnMaster()
        {
            // As the created column is named: "<master>_ID" of the table's relation.
            IxtaTo app = WizardModel.App("Auftrag", Design.Standard);
            var mapping = new Mapping { Database = new Database() };
            foreach (string name in new[] { "Auftrag", "Auftrag_Posten", "Auftrag_Posten_Einheit" })
            {
                mapping.Tables.Add(new Table { Name = name });
            }
            mapping.Relations.Add(new Relation { MasterTable = "Auftrag", DetailTable = "Auftrag_Posten" });
            // The third table's master is the second table, not the first.
            mapping.Relations.Add(new Relation { MasterTable = "Auftrag_Posten", DetailTable = "Auftrag_Posten_Einheit" });

            // A result mapping with no transformer entries still sets the keys of every table.
            WizardModel.Create(app, mapping).TransformFactory.GetInstance(TransformDataModeTypes.IxtaTo_To_SqlTable)
                .CreateFinalPrisMapping(new TransformerMapping(), app, mapping, MappingTypes.Result);

            // Auftrag_Posten_Einheit is keyed with Auftrag_Posten_ID, its direct master, not with
            // the root table.
            Assert.Equal(new string[] { null, "Auftrag_ID", "Auftrag_Posten_ID" }, mapping.Tables.Select(t => t.ForeignKeyField));
        }
    }
}
