/*
 * Holds a postal address as five free-text parts: street, street number, zip, city and country.
 * Each setter passes its field to SetProperty, the class derives from SyncableBase, and no part is
 * checked or normalized here.
 */
using DalnoFen.Interfaces.Portal;

namespace DalnoFen.Models.Portal
{
    public class Address : SyncableBase, IAddress
    {
        private string city;
        private string country;
        private string street;
        private string streetNumber;
        private string zip;

        public string City { get => city; set => SetProperty(ref city, value); }

        public string Country { get => country; set => SetProperty(ref country, value); }

        public string Street { get => street; set => SetProperty(ref street, value); }

        public string StreetNumber { get => streetNumber; set => SetProperty(ref streetNumber, value); }

        public string Zip { get => zip; set => SetProperty(ref zip, value); }
    }
}
