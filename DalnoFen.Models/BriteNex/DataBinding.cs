/*
 * Holds a piece of content paired with a target kind, plus identifiers and audit timestamps, as a
 * change-notifying model. Each setter skips a value equal to the current one, with strings
 * compared ordinally, and otherwise stores it and raises a property change. The constructor stamps
 * CreatedAt and ModifiedAt together and subscribes a handler that restamps ModifiedAt when
 * Content, Target or DeletedAt changes. Equality compares only Content and Target.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Types;

namespace DalnoFen.Models.BriteNex;

public class DataBinding :
    NotifyBase,
    IDataBinding
{
    private DateTimeOffset createdAt;
    private DateTimeOffset? deletedAt;
    private DateTimeOffset modifiedAt;
    private Guid referenceId;
    private Guid? id;
    private string? content;
    private DataBindingTargetEnum target;

    public DateTimeOffset CreatedAt
    {
        get => createdAt;
        set
        {
            if (DateTimeOffset.Equals(createdAt, value))
            {
                return;
            }

            createdAt = value;
            OnPropertyChanged();
        }
    }

    public DateTimeOffset? DeletedAt
    {
        get => deletedAt;
        set
        {
            // Two nulls count as equal, so clearing an unset DeletedAt neither notifies nor
            // restamps. Setting or clearing a real date does restamp ModifiedAt through
            // ProofIsChanged.
            if (Nullable.Equals(deletedAt, value))
            {
                return;
            }

            deletedAt = value;
            OnPropertyChanged();
        }
    }

    public DateTimeOffset ModifiedAt
    {
        get => modifiedAt;
        set
        {
            if (DateTimeOffset.Equals(modifiedAt, value))
            {
                return;
            }

            modifiedAt = value;
            OnPropertyChanged();
        }
    }

    public Guid ReferenceId
    {
        get => referenceId;
        set
        {
            if (referenceId == value)
            {
                return;
            }

            referenceId = value;
            OnPropertyChanged();
        }
    }

    public Guid? Id
    {
        get => id;
        set
        {
            if (Nullable.Equals(id, value))
            {
                return;
            }

            id = value;
            OnPropertyChanged();
        }
    }

    public string? Content
    {
        get => content;
        set
        {
            // The comparison is ordinal, so an edit that only changes letter case still counts as
            // a change.
            if (string.Equals(content, value, StringComparison.Ordinal))
            {
                return;
            }

            content = value;
            OnPropertyChanged();
        }
    }

    public DataBindingTargetEnum Target
    {
        get => target;
        set
        {
            if (target == value)
            {
                return;
            }

            target = value;
            OnPropertyChanged();
        }
    }

    public DataBinding()
    {
        // This runs before the handler is subscribed, and copying CreatedAt keeps both stamps
        // identical for a new binding.
        CreatedAt = DateTimeOffset.Now;
        ModifiedAt = CreatedAt;

        PropertyChanged += ProofIsChanged;
    }

    /// <summary>Indicates whether the current object is equal to another object of the same type.</summary>
    /// <param name="other">An object to compare with this object.</param>
    /// <returns><see langword="true" /> if the current object is equal to the <paramref name="other" /> parameter; otherwise, <see langword="false" />.</returns>
    public bool Equals(DataBinding? other) =>
        other != null
        && Content == other.Content
        && Target == other.Target;

    /// <summary>
    /// Same instance or two nulls are equal, and one null is unequal. Otherwise Content and Target
    /// decide, so bindings with different Ids can compare equal.
    /// </summary>
    public static bool operator ==(DataBinding? obj1, DataBinding? obj2) => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

    public static bool operator !=(DataBinding? obj1, DataBinding? obj2) => !(obj1 == obj2);

    /// <summary>
    /// Edits to Id, ReferenceId or CreatedAt leave ModifiedAt alone. ModifiedAt's own notification
    /// is not listed, which stops the restamp from triggering itself.
    /// </summary>
    private void ProofIsChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName is nameof(Content)
                              or nameof(DeletedAt)
                              or nameof(Target))
        {
            ModifiedAt = DateTimeOffset.Now;
        }
    }
}
