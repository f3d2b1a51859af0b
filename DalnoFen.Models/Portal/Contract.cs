/*
 * Keeps a subscription contract: usage counters (BriteNex, DataLists, Groups, Reports, Users,
 * Space) beside their Max limits, plus package, period, retention and start dates. Every setter
 * returns early when the new value equals the stored one, and otherwise stores it and calls
 * OnPropertyChanged. The constructor subscribes ProofIsChanged to the instance's own
 * PropertyChanged, and that handler stamps ModifiedAt for the listed properties. Nothing here
 * compares a counter with its limit.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Interfaces;

namespace DalnoFen.Models.Portal
{
    /// <summary>
    /// Subscription contract with usage counts and their limits. Changing a tracked field also
    /// moves ModifiedAt to the current time.
    /// </summary>
    public class Contract : NotifyBase, IContract
    {
        #region Private Members

        /// <summary>
        /// Counters and limits are plain ints with no range check, so negative values or a count
        /// above its Max are stored as given.
        /// </summary>
        private int m_BriteNex;
        private DateTimeOffset m_CreatedAt;
        private int m_DataLists;
        private DateTimeOffset? m_DeletedAt;
        private int m_Groups;
        /// <summary>
        /// Id is nullable and starts null, while ReferenceId starts as Guid.Empty; neither is
        /// generated here.
        /// </summary>
        private Guid? m_Id;
        private bool m_IsTestPackage;
        private int m_MaxBriteNex;
        private int m_MaxDataLists;
        private int m_MaxGroups;
        private int m_MaxReports;
        private double m_MaxSpace;
        private int m_MaxUsers;
        private DateTimeOffset m_ModifiedAt;
        /// <summary>
        /// The date fields other than CreatedAt and ModifiedAt start as default(DateTimeOffset)
        /// until assigned.
        /// </summary>
        private DateTimeOffset m_NextPeriodDate;
        private string m_PackageName;
        private string m_Period;
        private Guid m_ReferenceId;
        private int m_Reports;
        private int m_Retention;
        private double m_Space;
        private DateTimeOffset m_StartDate;
        private int m_Users;
        private string m_TemplateId;

        #endregion

        #region Properties

        public int BriteNex
        {
            get { return m_BriteNex; }
            set
            {
                if (m_BriteNex == value) return;
                m_BriteNex = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset CreatedAt
        {
            get { return m_CreatedAt; }
            set
            {
                // DateTimeOffset equality compares the UTC instant. Assigning 12:00+02:00 when
                // 10:00+00:00 is stored returns here, so the old offset is kept and no event is
                // raised.
                if (m_CreatedAt == value) return;
                m_CreatedAt = value;
                OnPropertyChanged();
            }
        }

        public int DataLists
        {
            get { return m_DataLists; }
            set
            {
                if (m_DataLists == value) return;
                m_DataLists = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset? DeletedAt
        {
            get { return m_DeletedAt; }
            set
            {
                // Nullable.Equals treats two nulls as equal. Clearing an already empty deletion
                // time raises no event and leaves ModifiedAt alone.
                if (Nullable.Equals(m_DeletedAt, value)) return;
                // Setting a deletion time stamps ModifiedAt through ProofIsChanged, and so does
                // setting it back to null.
                m_DeletedAt = value;
                OnPropertyChanged();
            }
        }

        public int Groups
        {
            get { return m_Groups; }
            set
            {
                if (m_Groups == value) return;
                m_Groups = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Plain List with no setter: adding or removing features raises no PropertyChanged at all,
        /// and the list itself cannot be replaced.
        /// </summary>
        public IList<string> Features { get; } = new List<string>();
        public Guid? Id
        {
            get { return m_Id; }
            set
            {
                if (Nullable.Equals(m_Id, value)) return;
                m_Id = value;
                OnPropertyChanged();
            }
        }

        public bool IsTestPackage
        {
            get { return m_IsTestPackage; }
            set
            {
                if (m_IsTestPackage == value) return;
                m_IsTestPackage = value;
                OnPropertyChanged();
            }
        }

        public int MaxBriteNex
        {
            get { return m_MaxBriteNex; }
            set
            {
                if (m_MaxBriteNex == value) return;
                m_MaxBriteNex = value;
                OnPropertyChanged();
            }
        }

        public int MaxDataLists
        {
            get { return m_MaxDataLists; }
            set
            {
                if (m_MaxDataLists == value) return;
                m_MaxDataLists = value;
                OnPropertyChanged();
            }
        }

        public int MaxGroups
        {
            get { return m_MaxGroups; }
            set
            {
                if (m_MaxGroups == value) return;
                m_MaxGroups = value;
                OnPropertyChanged();
            }
        }

        public int MaxReports
        {
            get { return m_MaxReports; }
            set
            {
                if (m_MaxReports == value) return;
                m_MaxReports = value;
                OnPropertyChanged();
            }
        }

        public double MaxSpace
        {
            get { return m_MaxSpace; }
            set
            {
                // Exact double comparison. NaN never equals itself, so assigning NaN raises the
                // event and bumps ModifiedAt every time, even when NaN is already stored.
                if (m_MaxSpace == value) return;
                m_MaxSpace = value;
                OnPropertyChanged();
            }
        }

        public int MaxUsers
        {
            get { return m_MaxUsers; }
            set
            {
                if (m_MaxUsers == value) return;
                m_MaxUsers = value; 
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Public setter: a value assigned from outside is kept only until the next tracked
        /// property changes, which overwrites it with the current time.
        /// </summary>
        public DateTimeOffset ModifiedAt
        {
            get { return m_ModifiedAt; }
            set
            {
                // If two tracked changes read the same DateTimeOffset.Now value, the second stamp
                // returns here and raises no further ModifiedAt event.
                if (m_ModifiedAt == value) return;
                m_ModifiedAt = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// No code here derives NextPeriodDate from StartDate and Period; each is set independently
        /// and each change stamps ModifiedAt on its own.
        /// </summary>
        public DateTimeOffset NextPeriodDate
        {
            get { return m_NextPeriodDate; }
            set
            {
                if (m_NextPeriodDate == value) return;
                m_NextPeriodDate = value;
                OnPropertyChanged();
            }
        }

        public string PackageName
        {
            get { return m_PackageName; }
            set
            {
                // Ordinal comparison: changing "Basic" to "basic" counts as a change and stamps
                // ModifiedAt, while null to null does not; null and an empty string are different.
                if (string.Equals(m_PackageName, value, StringComparison.Ordinal)) return;
                m_PackageName = value;
                OnPropertyChanged();
            }
        }

        public string Period
        {
            get { return m_Period; }
            set
            {
                // Period is free text compared ordinally; no set of allowed values is enforced
                // here.
                if (string.Equals(m_Period, value, StringComparison.Ordinal)) return;
                m_Period = value;
                OnPropertyChanged();
            }
        }

        public Guid ReferenceId
        {
            get { return m_ReferenceId; }
            set
            {
                if (m_ReferenceId == value) return;
                m_ReferenceId = value;
                OnPropertyChanged();
            }
        }

        public int Reports
        {
            get { return m_Reports; }
            set
            {
                if (m_Reports == value) return;
                m_Reports = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Retention is stored as given; this class does not use it to delete or expire anything.
        /// </summary>
        public int Retention
        {
            get { return m_Retention; }
            set
            {
                if (m_Retention == value) return;
                m_Retention = value;
                OnPropertyChanged();
            }
        }

        public double Space
        {
            get { return m_Space; }
            set
            {
                // Same exact comparison as MaxSpace. A tiny rounding difference counts as a change
                // and bumps ModifiedAt.
                if (m_Space == value) return;
                m_Space = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset StartDate
        {
            get { return m_StartDate; }
            set
            {
                if (m_StartDate == value) return;
                m_StartDate = value;
                OnPropertyChanged();
            }
        }

        public int Users
        {
            get { return m_Users; }
            set
            {
                if (m_Users == value) return;
                m_Users = value;
                OnPropertyChanged();
            }
        }

        public string TemplateId
        {
            get { return m_TemplateId; }
            set
            {
                // TemplateId is a string compared ordinally, unlike the Guid identifiers, so its
                // casing matters for change detection.
                if (string.Equals(m_TemplateId, value, StringComparison.Ordinal)) return;
                m_TemplateId = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region Construktor

        public Contract()
        {
            // ModifiedAt starts equal to CreatedAt, so a fresh contract reads as never changed.
            // Both are set before the handler is attached, so the constructor itself never
            // triggers an update.
            CreatedAt = DateTimeOffset.Now;
            ModifiedAt = CreatedAt;
            // From this point every tracked setter causes two notifications: its own and the
            // ModifiedAt one that follows.
            PropertyChanged += ProofIsChanged;
        }
        
        #endregion

        #region Public Methods

        /// <summary>
        /// EqualityComparer&lt;Contract&gt;.Default checks for null itself without calling this
        /// operator, so comparing with null cannot recurse. Two nulls are equal.
        /// </summary>
        public static bool operator ==(Contract obj1, Contract obj2)
        {
            return EqualityComparer<Contract>.Default.Equals(obj1, obj2);
        }

        public static bool operator !=(Contract obj1, Contract obj2)
        {
            // Defined as the negation of ==, so two nulls give false and a contract compared with
            // null gives true.
            return !(obj1 == obj2);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Moves ModifiedAt forward for every listed property. Id, ReferenceId, CreatedAt,
        /// IsTestPackage and Features are left out, so changing them never touches ModifiedAt.
        /// ModifiedAt must stay off the list. Its own change event comes back through this handler,
        /// and with ModifiedAt listed every update would set it again.
        /// </summary>
        private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
        {
            // The match is on the exact PropertyName string; a notification with a null or empty
            // name, or a name not listed below, stamps nothing.
            switch (e.PropertyName)
            {
                case nameof(BriteNex):
                case nameof(DataLists):
                case nameof(DeletedAt):
                case nameof(Groups):
                case nameof(MaxBriteNex):
                case nameof(MaxDataLists):
                case nameof(MaxGroups):
                case nameof(MaxReports):
                case nameof(MaxSpace):
                case nameof(MaxUsers):
                case nameof(NextPeriodDate):
                case nameof(PackageName):
                case nameof(Period):
                case nameof(Reports):
                case nameof(Retention):
                case nameof(Space):
                case nameof(StartDate):
                case nameof(TemplateId):
                case nameof(Users):
                    // Worked path: Users goes from 3 to 4, the setter raises Users, this case sets
                    // ModifiedAt to Now, and the resulting ModifiedAt event re-enters here,
                    // matches no case and ends. Assigning 4 again returns in the setter, so
                    // nothing is stamped.
                    ModifiedAt = DateTimeOffset.Now;
                    break;
            }
        }

        #endregion
    }
}
