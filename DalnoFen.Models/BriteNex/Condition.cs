/*
 * Holds a condition's settings (source, value, operator, case sensitivity, enabled flag and custom
 * data) together with identifiers and audit timestamps, as a change-notifying model. Each setter
 * ignores a value equal to the current one, comparing strings ordinally. Otherwise it stores the
 * value and raises a property change. The constructor subscribes its own handler to those changes,
 * so editing any of the six settings restamps ModifiedAt. Equality looks only at those six
 * settings, never at Id, ReferenceId or the timestamps.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Types;

namespace DalnoFen.Models.BriteNex;

public class Condition :
    NotifyBase,
    ICondition,
    IEnabled
{
    private string? source;
    private string? value;
    private OperatorTypeEnum @operator;
    private bool caseSensitive;
    /// <summary>
    /// Conditions start enabled, while every other field starts at its type's default until
    /// assigned.
    /// </summary>
    private bool isEnabled = true;
    private string? customData;
    private DateTimeOffset createdAt;
    private DateTimeOffset? deletedAt;
    private Guid? id;
    private DateTimeOffset modifiedAt;
    private Guid referenceId;

    public string? Source
    {
        get => source;
        set
        {
            // The comparison is ordinal, so a change in letter case alone still counts as a change
            // and raises a notification.
            if (string.Equals(source, value, StringComparison.Ordinal))
            {
                return;
            }

            source = value;
            OnPropertyChanged();
        }
    }

    public string? Value
    {
        get => value;
        set
        {
            if (string.Equals(this.value, value, StringComparison.Ordinal))
            {
                return;
            }

            this.value = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The attribute is metadata only, so the field still starts at the enum's zero value until
    /// Operator is assigned.
    /// </summary>
    [DefaultValue(OperatorTypeEnum.CONTAINS)]
    public OperatorTypeEnum Operator
    {
        get => @operator;
        set
        {
            if (@operator == value)
            {
                return;
            }

            @operator = value;
            OnPropertyChanged();
        }
    }

    public bool CaseSensitive
    {
        get => caseSensitive;
        set
        {
            if (caseSensitive == value)
            {
                return;
            }

            caseSensitive = value;
            OnPropertyChanged();
        }
    }

    public string? CustomData
    {
        get => customData;
        set
        {
            if (string.Equals(customData, value, StringComparison.Ordinal))
            {
                return;
            }

            customData = value;
            OnPropertyChanged();
        }
    }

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
            // Nullable.Equals treats two nulls as equal, so clearing an already null DeletedAt
            // raises nothing. Changing DeletedAt is not in ProofIsChanged's list, so it does not
            // restamp ModifiedAt.
            if (Nullable.Equals(deletedAt, value))
            {
                return;
            }

            deletedAt = value;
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

    /// <summary>
    /// ProofIsChanged sets this property. Its own notification is not in that handler's list, so
    /// restamping never re-enters the handler.
    /// </summary>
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

    public bool IsEnabled
    {
        get => isEnabled;
        set
        {
            if (isEnabled == value)
            {
                return;
            }

            isEnabled = value;
            OnPropertyChanged();
        }
    }

    public Condition()
    {
        // These assignments run before the handler is subscribed. ModifiedAt copies CreatedAt
        // instead of reading the clock again, so a new condition has both stamps exactly equal.
        CreatedAt = DateTimeOffset.Now;
        ModifiedAt = CreatedAt;

        PropertyChanged += ProofIsChanged;
    }

    /// <summary>Indicates whether the current object is equal to another object of the same type.</summary>
    /// <param name="other">An object to compare with this object.</param>
    /// <returns><see langword="true" /> if the current object is equal to the <paramref name="other" /> parameter; otherwise, <see langword="false" />.</returns>
    public bool Equals(Condition? other) =>
        other != null
        && Source == other.Source
        && Value == other.Value
        && Operator == other.Operator
        && CaseSensitive == other.CaseSensitive
        && IsEnabled == other.IsEnabled
        && CustomData == other.CustomData;

    /// <summary>
    /// Two nulls, or the same instance, are equal by reference, and a single null is unequal.
    /// Otherwise field equality decides. The null check inside Equals goes through this operator,
    /// which settles null before calling Equals, so there is no recursion.
    /// </summary>
    public static bool operator ==(Condition? obj1, Condition? obj2) => ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));

    public static bool operator !=(Condition? obj1, Condition? obj2) => !(obj1 == obj2);

    /// <summary>
    /// This handler restamps ModifiedAt only for the six settings. Changes to Id, ReferenceId,
    /// CreatedAt, DeletedAt or ModifiedAt itself leave it untouched, and excluding ModifiedAt keeps
    /// the restamp from triggering the handler again.
    /// </summary>
    private void ProofIsChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName is nameof(Source)
                              or nameof(Value)
                              or nameof(Operator)
                              or nameof(CaseSensitive)
                              or nameof(IsEnabled)
                              or nameof(CustomData))
        {
            ModifiedAt = DateTimeOffset.Now;
        }
    }
}
