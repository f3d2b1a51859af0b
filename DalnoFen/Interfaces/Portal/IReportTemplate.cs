/*
 * Describes a report template: page margins and color, header image, Word template, footer and
 * list options, image resizing and compression, and email sender and SMTP settings. Every member
 * carries JsonProperty, so all of them are written. Only Name is required when reading, and unset
 * nullable members such as a null Color are omitted.
 */
using System.ComponentModel;
using System.Drawing;

using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Portal
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IReportTemplate: ISyncable, INotifyPropertyChanged, IEnabled, ICustomData
    {
        [JsonProperty]
        [JsonRequired]
        string Name { get; set; }

        [JsonProperty]
        int MarginTop { get; set; }

        [JsonProperty]
        int MarginTopSecond { get; set; }

        [JsonProperty]
        int MarginBottom { get; set; }

        [JsonProperty]
        Color? Color { get; set; }

        /// <summary>
        /// Newtonsoft.Json writes a byte array as one base64 string, so a header image grows by
        /// about a third in the JSON.
        /// </summary>
        [JsonProperty]
        byte[] Header { get; set; }

        [JsonProperty]
        string HeaderFilename { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool IsGlobal { get; set; }

        [JsonProperty]
        string FooterCreatorText { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool ShowExtendedUserInformation { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool SingleLineHorizontal { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool HideFalseCheckboxes { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool HideEmptyResults { get; set; }

        [JsonProperty]
        string EmailSubject { get; set; }

        [JsonProperty]
        string EmailBodyPlain { get; set; }

        /// <summary>
        /// Camel-casing turns EMailBodyHtml into "eMailBodyHtml", unlike "emailBodyPlain" above, so
        /// a client must use that exact key.
        /// </summary>
        [JsonProperty]
        string EMailBodyHtml { get; set; }

        [JsonProperty]
        string Filename { get; set; }

        [JsonProperty]
        string ExternalFilename { get; set; }

        [JsonProperty]
        string ExternalFolderName { get; set; }

        [JsonProperty]
        string WordTemplateFilename { get; set; }

        [JsonProperty]
        byte[] WordTemplate { get; set; }

        [JsonProperty]
        bool IsResizeImagesEnabled { get; set; }

        [JsonProperty]
        bool IsCompressImagesEnabled { get; set; }
        [JsonProperty]
        int CompressionLevel { get; set; }

        [JsonProperty]
        [DefaultValue(false)]
        bool IsMaster { get; set; }

        [JsonProperty]
        string SenderAddress { get; set; }

        [JsonProperty]
        string SenderDisplayName { get; set; }

        [JsonProperty]
        string SmptpHostname { get; set; }

        [JsonProperty]
        string SmtpUsername { get; set; }

        [JsonProperty]
        string SmtpPassword { get; set; }

        /// <summary>
        /// As with the other DefaultValue attributes here, 25 is only metadata for serializer
        /// settings; the attribute does not assign 25 to the property.
        /// </summary>
        [JsonProperty]
        [DefaultValue(25)]
        int SmtpPort { get; set; }

        [JsonProperty]
        [DefaultValue(true)]
        bool SmtpTls { get; set; }

        [JsonProperty]
        [DefaultValue(0)]
        int Period { get; set; }

        [JsonProperty]
        string IncludedFormControls { get; set; }

        [JsonProperty]
        string TotalColumns { get; set; }

        [JsonProperty]
        string ListSortOrder { get; set; }

        [JsonProperty]
        bool ListRowCounter { get; set; }
    }
}
