using System;
using Newtonsoft.Json;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// Task records are read whose TimeStampField date lies between From and To.
    /// </summary>
    public class MappingCondition
    {
        [JsonProperty]
        public string TimeStampField { get; set; }

        [JsonProperty]
        public DateTime From { get; set; }

        [JsonProperty]
        public DateTime To { get; set; }
    }
}
