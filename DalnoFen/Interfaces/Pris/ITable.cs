/*
 * Describes one database table used for synchronization: its name, its primary key, identity and
 * foreign-key columns, an optional filter and sort order, an external document path, and the
 * columns that hold a task id and a task modification time. The JsonObject attribute sets opt-in
 * serialization. Only members marked JsonProperty are written, with camelCase names, and null
 * values are left out.
 */
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Pris
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ITable : ISyncable, INotifyPropertyChanged
    {
        [JsonProperty]
        string ExternalDocumentPath
        {
            get;
            set;
        }

        [JsonProperty]
        string ForeignKeyField
        {
            get;
            set;
        }

        [JsonProperty]
        string IdentityField
        {
            get;
            set;
        }

        [JsonProperty]
        string Name
        {
            get;
            set;
        }

        [JsonProperty]
        string PrimaryKeyField
        {
            get;
            set;
        }

        /// <summary>
        /// Get-only and marked JsonIgnore, so it never enters the JSON and the implementation
        /// decides how it is computed.
        /// </summary>
        [JsonIgnore]
        bool IsValid
        {
            get;
        }

        [JsonProperty]
        string WhereClause
        {
            get;
            set;
        }

        [JsonProperty]
        string SortOrder
        {
            get;
            set;
        }

	    [JsonProperty]
	    string TaskIdField
		{
		    get;
		    set;
	    }

		[JsonProperty]
		string TaskModificationTimeField
		{
			get;
			set;
		}
    }
}
