/*
 * Holds one change record (an action, an optional id, a timestamp and a data type) and raises a
 * property-changed notification through NotifyBase whenever a setter receives a value that differs
 * from the stored one. Assigning an equal value returns early, so listeners see only real changes
 * and no redundant notifications.
 */
using System;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Types;

namespace DalnoFen.Models.Portal
{
    internal class ChangeTransactions : NotifyBase, IChangeTransaction
    {
        #region Private Members

        private ServerAction m_Action;
        private Guid? m_Id;
        private DateTimeOffset m_Timestamp;
        private ExchangeDataTypes m_Type;

        #endregion

        #region Properties

        public ServerAction Action
        {
            get { return m_Action; }
            set
            {
                if (m_Action == value)
                    return;

                m_Action = value;
                OnPropertyChanged();
            }
        }

        public Guid? Id
        {
            get { return m_Id; }
            set
            {
                // Nullable.Equals treats two nulls as equal, so clearing an id that is already
                // null raises no notification.
                if (Nullable.Equals(m_Id, value))
                    return;

                m_Id = value;
                OnPropertyChanged();
            }
        }

        public DateTimeOffset Timestamp
        {
            get { return m_Timestamp; }
            set
            {
                if (m_Timestamp == value)
                    return;

                m_Timestamp = value;
                OnPropertyChanged();
            }
        }

        public ExchangeDataTypes Type
        {
            get { return m_Type; }
            set
            {
                if (m_Type == value)
                    return;

                m_Type = value;
                OnPropertyChanged();
            }
        }

        #endregion
    }
}
