/*
 * A titled page whose form controls are kept in an ObservableCollection that is created once.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using DalnoFen.Interfaces.BriteNex;
using Newtonsoft.Json;

namespace DalnoFen.Models.BriteNex
{
    public class Page : SyncableBase, IPage
    {
        private string title;

        /// <summary>
        /// Content has no setter, so Json.NET fills the existing collection and passes each item
        /// through this converter.
        /// </summary>
        [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IFormControl, FormControl>))]
        public IList<IFormControl> Content { get; } = new ObservableCollection<IFormControl>();

        public string Title { get => title; set => SetProperty(ref title, value); }
    }
}
