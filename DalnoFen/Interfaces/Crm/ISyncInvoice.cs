/*
 * An invoice record for CRM sync with net, VAT and gross amounts as decimals; nothing in this
 * contract ties the three amounts together, so their consistency rests with whoever fills them.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using DalnoFen.JsonConverter;
using System;

namespace DalnoFen.Interfaces.Crm
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface ISyncInvoice : ISyncable
    {
        [JsonProperty]
        [JsonConverter(typeof(DateTimeJsonConverter))]
        DateTimeOffset InvoiceDate { get; set; }

        [JsonProperty]
        decimal InvoiceNetto { get; set; }

        [JsonProperty]
        decimal InvoiceVat { get; set; }

        [JsonProperty]
        decimal InvoiceBrutto { get; set; }

        [JsonProperty]
        string InvoiceNumber { get; set; }
    }
}
