/*
 * Holds the sync fields that models share: the two ids and the created, modified and deleted
 * times. Every setter goes through NotifyBase's SetProperty, so each change follows that
 * notification path.
 */
using System;
using DalnoFen.Interfaces;

namespace DalnoFen.Models
{
    /// <summary>
    /// The sync identity and timestamps that the smaller models share.
    /// </summary>
    public abstract class SyncableBase : NotifyBase, ISyncable
    {
        /// <summary>
        /// Stamped with the local time when the object is constructed; a later setter call can
        /// replace it.
        /// </summary>
        private DateTimeOffset createdAt = DateTimeOffset.Now;
        private DateTimeOffset? deletedAt;
        private Guid? id;
        private DateTimeOffset modifiedAt;
        private Guid referenceId;

        public DateTimeOffset CreatedAt { get => createdAt; set => SetProperty(ref createdAt, value); }

        public DateTimeOffset? DeletedAt { get => deletedAt; set => SetProperty(ref deletedAt, value); }

        public Guid? Id { get => id; set => SetProperty(ref id, value); }

        public DateTimeOffset ModifiedAt { get => modifiedAt; set => SetProperty(ref modifiedAt, value); }

        public Guid ReferenceId { get => referenceId; set => SetProperty(ref referenceId, value); }
    }
}
