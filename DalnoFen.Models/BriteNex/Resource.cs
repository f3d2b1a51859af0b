/*
 * A keyed resource stored as raw bytes with its file format, and each setter notifies through
 * SetProperty.
 */
using DalnoFen.Interfaces.BriteNex;

namespace DalnoFen.Models.BriteNex
{
    public class Resource : SyncableBase, IResource
    {
        private string fileFormat;
        private string key;
        private byte[] value;

        public string FileFormat { get => fileFormat; set => SetProperty(ref fileFormat, value); }

        public string Key { get => key; set => SetProperty(ref key, value); }

        /// <summary>
        /// this.value names the field, because value alone is the setter's argument.
        /// </summary>
        public byte[] Value { get => this.value; set => SetProperty(ref this.value, value); }
    }
}
