/*
 * Describes a portal user account together with the BriteNex entries it holds as Guids. Address
 * has no JsonProperty, so under OptIn it is not part of this object's JSON. Username and Password
 * have no setter in this contract but are still written to JSON, and SaveCredentials is the only
 * member here that takes them as input.
 */
using DalnoFen.Types;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.Portal
{
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
    public interface IDomainUser : ISyncable, INotifyPropertyChanged
    {

        IAddress Address { get; set; }

        [JsonProperty]
        bool Agb { get; set; }

        [JsonProperty]
        string Company { get; set; }

        [JsonProperty]
        string Domain { get; set; }

        [JsonProperty]
        string Email { get; set; }

        [JsonProperty]
        string Firstname { get; set; }

        [JsonProperty]
        string IpAddress { get; set; }

        [JsonProperty]
        string Name { get; set; }

        [JsonProperty]
        string Password { get; }

        [JsonProperty]
        string Phone { get; set; }

        [JsonProperty]
        string UserId { get; set; }

        [JsonProperty]
        string Username { get; }

        /// <summary>
        /// Under OptIn this would be skipped anyway; JsonIgnore states it explicitly.
        /// </summary>
        [JsonIgnore]
        string UsernameLabel { get; }

        [JsonProperty]
        string UstId { get; set; }

        [JsonProperty]
        IList<Guid> BriteNex { get; set; }



        [JsonProperty]
        string CustomInformation { get; set; }

        void SaveCredentials(string userName, string password);
    }



}
