using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces.BriteNex;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Designer
{
    /// <summary>
    /// Opt-in serialization: Name and HashValue reach the JSON, and Items where the implementing
    /// class marks it with JsonProperty.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IDataList : ISyncable, INotifyPropertyChanged
    {
        IList<IValue> Items { get;  }
        [JsonProperty]
        string Name { get; set; }
        /// <summary>
        /// Serialized next to Name as a plain string.
        /// </summary>
        [JsonProperty]
        string HashValue { get; set; }

        /// <summary>
        /// Designer state, not serialized: a demo or industry-template list, and unsaved edits.
        /// </summary>
        bool IsDemoList { get; set; }

        bool IsTemplateList { get; set; }

        bool IsChanged { get; set; }
    }
}
