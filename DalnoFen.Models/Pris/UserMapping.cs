using DalnoFen.Interfaces.Pris;

namespace DalnoFen.Models.Pris
{
    /// <summary>
    /// Pairs a portal user with the user name that stands for it in the database.
    /// </summary>
    public class UserMapping : SyncableBase, IUserMapping
    {
        private string ccUser;
        private string dbUser;

        public string CcUser { get => ccUser; set => SetProperty(ref ccUser, value); }

        public string DbUser { get => dbUser; set => SetProperty(ref dbUser, value); }
    }
}
