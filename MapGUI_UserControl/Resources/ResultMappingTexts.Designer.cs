namespace MapGUI_UserControl.Resources {
    /// <summary>
    ///   Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    /// </summary>
    // Diese Klasse wurde von der StronglyTypedResourceBuilder automatisch generiert
    // -Klasse über ein Tool wie ResGen oder Visual Studio automatisch generiert.
    // Um Änderungen hinzuzufügen oder zu entfernen, bearbeiten Sie die .ResX-Datei und führen Sie dann ResGen
    // mit der /str-Option erneut aus, oder Sie erstellen Ihr VS-Projekt neu.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class ResultMappingTexts {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ResultMappingTexts() {
        }
        
        /// <summary>
        ///   Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("MapGUI_UserControl.Resources.ResultMappingTexts", typeof(ResultMappingTexts).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        ///   Ressourcenlookups, die diese stark typisierte Ressourcenklasse verwenden.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string DatabaseAddParasTxtBoxTooltip {
            get {
                return ResourceManager.GetString("DatabaseAddParasTxtBoxTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseAuthenticationTxtBoxTooltip {
            get {
                return ResourceManager.GetString("DatabaseAuthenticationTxtBoxTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseDbNameCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DatabaseDbNameCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DatabasePasswordTxtboxTooltip {
            get {
                return ResourceManager.GetString("DatabasePasswordTxtboxTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseSearchSqlDatabasesButtonTooltip {
            get {
                return ResourceManager.GetString("DatabaseSearchSqlDatabasesButtonTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseSearchSqlServerButtonTooltip {
            get {
                return ResourceManager.GetString("DatabaseSearchSqlServerButtonTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseSqlServerNameCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DatabaseSqlServerNameCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseTabItemTooltip {
            get {
                return ResourceManager.GetString("DatabaseTabItemTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseTestConnectionButtonTooltip {
            get {
                return ResourceManager.GetString("DatabaseTestConnectionButtonTooltip", resourceCulture);
            }
        }
        
        public static string DatabaseUserNameTxtBoxTooltip {
            get {
                return ResourceManager.GetString("DatabaseUserNameTxtBoxTooltip", resourceCulture);
            }
        }
        
        public static string DataListDefaultValueColumnCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DataListDefaultValueColumnCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DataListDisplayMemberColumnCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DataListDisplayMemberColumnCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DataListSortationOrderColumnCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DataListSortationOrderColumnCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DataListTabItemTooltip {
            get {
                return ResourceManager.GetString("DataListTabItemTooltip", resourceCulture);
            }
        }
        
        public static string DataListTableCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DataListTableCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DataListValueColumnCmbBoxTooltip {
            get {
                return ResourceManager.GetString("DataListValueColumnCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string DataListWhereClauseTxtBoxTooltip {
            get {
                return ResourceManager.GetString("DataListWhereClauseTxtBoxTooltip", resourceCulture);
            }
        }
        
        public static string FieldsAddNewDtGrdRowButtonTooltip {
            get {
                return ResourceManager.GetString("FieldsAddNewDtGrdRowButtonTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn3HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn3HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn4HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn4HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn5HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn5HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn6HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn6HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn7HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn7HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn8HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn8HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDataGridColumn9HeaderTooltip {
            get {
                return ResourceManager.GetString("FieldsDataGridColumn9HeaderTooltip", resourceCulture);
            }
        }
        
        public static string FieldsDeleteDtGrdRowButtonTooltip {
            get {
                return ResourceManager.GetString("FieldsDeleteDtGrdRowButtonTooltip", resourceCulture);
            }
        }
        
        public static string FieldsRebuildMappingButtonTooltip {
            get {
                return ResourceManager.GetString("FieldsRebuildMappingButtonTooltip", resourceCulture);
            }
        }
        
        public static string FieldsTabItemTooltip {
            get {
                return ResourceManager.GetString("FieldsTabItemTooltip", resourceCulture);
            }
        }
        
        public static string GlobalExpanderButtonTooltip {
            get {
                return ResourceManager.GetString("GlobalExpanderButtonTooltip", resourceCulture);
            }
        }
        
        public static string RelationsDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("RelationsDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string RelationsDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("RelationsDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string RelationsTabItemTooltip {
            get {
                return ResourceManager.GetString("RelationsTabItemTooltip", resourceCulture);
            }
        }
        
        public static string StatesDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("StatesDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string StatesDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("StatesDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string StatesTabItemTooltip {
            get {
                return ResourceManager.GetString("StatesTabItemTooltip", resourceCulture);
            }
        }
        
        public static string TableDataGridColumn1Header {
            get {
                return ResourceManager.GetString("TableDataGridColumn1Header", resourceCulture);
            }
        }
        
        public static string TableDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("TableDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TableDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("TableDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TablesDataGridColumn3HeaderTooltip {
            get {
                return ResourceManager.GetString("TablesDataGridColumn3HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TablesDataGridColumn4HeaderTooltip {
            get {
                return ResourceManager.GetString("TablesDataGridColumn4HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TablesDataGridColumn5HeaderTooltip {
            get {
                return ResourceManager.GetString("TablesDataGridColumn5HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TablesTabItemTooltip {
            get {
                return ResourceManager.GetString("TablesTabItemTooltip", resourceCulture);
            }
        }
        
        public static string TaskDoneItemsTooltip {
            get {
                return ResourceManager.GetString("TaskDoneItemsTooltip", resourceCulture);
            }
        }
        
        public static string TasksAppNameFieldCmbBoxTooltip {
            get {
                return ResourceManager.GetString("TasksAppNameFieldCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string TasksAppNameValueTxtBoxTooltip {
            get {
                return ResourceManager.GetString("TasksAppNameValueTxtBoxTooltip", resourceCulture);
            }
        }
        
        public static string TasksDoneItemsDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("TasksDoneItemsDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TasksDoneItemsDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("TasksDoneItemsDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TasksTabItemTooltip {
            get {
                return ResourceManager.GetString("TasksTabItemTooltip", resourceCulture);
            }
        }
        
        public static string TasksTaskIdFieldCmbBoxTooltip {
            get {
                return ResourceManager.GetString("TasksTaskIdFieldCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string TasksTaskPropertiesDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("TasksTaskPropertiesDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TasksTaskPropertiesDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("TasksTaskPropertiesDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string TasksTaskTableCmbBoxTooltip {
            get {
                return ResourceManager.GetString("TasksTaskTableCmbBoxTooltip", resourceCulture);
            }
        }
        
        public static string TaskTaskPropertiesTooltip {
            get {
                return ResourceManager.GetString("TaskTaskPropertiesTooltip", resourceCulture);
            }
        }
        
        public static string UsersDataGridColumn1HeaderTooltip {
            get {
                return ResourceManager.GetString("UsersDataGridColumn1HeaderTooltip", resourceCulture);
            }
        }
        
        public static string UsersDataGridColumn2HeaderTooltip {
            get {
                return ResourceManager.GetString("UsersDataGridColumn2HeaderTooltip", resourceCulture);
            }
        }
        
        public static string UserTabItemTooltip {
            get {
                return ResourceManager.GetString("UserTabItemTooltip", resourceCulture);
            }
        }
    }
}
