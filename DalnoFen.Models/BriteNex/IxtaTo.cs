/*
 * Holds an app definition made of pages, resources, a layout and many scalar settings, and records
 * whether it has been edited until something sets IsChanged back to false. Most property setters
 * ignore an equal value; otherwise they store it, set IsChanged and raise PropertyChanged. The
 * constructor routes the object's own PropertyChanged to ProofIsChanged, which for most names also
 * moves ModifiedAt to the current time. Collection edits on Pages and Resources, and property
 * changes on an assigned Layout, are forwarded to ModificationHelper along with this instance.
 * InitInputFields fills each input field's SummaryTitle from the layout design, GetFormControl
 * finds a control by Id across all pages, and Equals compares content while skipping identity and
 * timestamp values.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace DalnoFen.Models.BriteNex
{
  /// <summary>
  /// Change tracking depends on the PropertyChanged event raised through OnPropertyChanged, which
  /// the constructor subscribes to on this same instance.
  /// </summary>
  public class IxtaTo : NotifyBase, ICApp
  {
    /// <summary>
    /// Both timestamps get the same instant before ProofIsChanged is subscribed, so those two
    /// assignments do not pass through it. The CreatedAt setter still sets IsChanged, so a new
    /// instance starts with IsChanged true.
    /// </summary>
    public IxtaTo()
    {
      CreatedAt  = DateTimeOffset.Now;
      ModifiedAt = CreatedAt;

      PropertyChanged += ProofIsChanged;

      // A layout assigned after construction gets its handler in the "Layout" case of
      // ProofIsChanged instead.
      if (Layout != null)
      {
        Layout.PropertyChanged += (sender, args) => ModificationHelper.ProofModification(sender, args, this);
      }

      // Pages and Resources already hold ObservableCollection instances from their initializers,
      // which run before this body, so these casts succeed. Additions, removals and replacements
      // then reach ModificationHelper.CollectionChanged together with this app.
      if (Pages is ObservableCollection<IPage> pages)
      {
        pages.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
      }

      if (Resources is ObservableCollection<IResource> resources)
      {
        resources.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged(sender, args, this);
      }
    }

    /// <summary>
    /// Getter-only, so Newtonsoft.Json fills the existing collection instead of replacing it, and
    /// the CollectionChanged handler stays attached. Each item is read through
    /// JsonInterfaceConverter&lt;IPage, Page&gt;.
    /// </summary>
    [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IPage, Page>))]
    public IList<IPage> Pages { get; } = new ObservableCollection<IPage>();

    /// <summary>
    /// Same as Pages, with JsonInterfaceConverter&lt;IResource, Resource&gt; used for each item.
    /// </summary>
    [JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IResource, Resource>))]
    public IList<IResource> Resources { get; } = new ObservableCollection<IResource>();

    /// <summary>
    /// Flattens every page's Content entries and then their FormControls, and returns the first
    /// control whose Id matches, in page order, or null when none matches. Only those two levels
    /// are searched; the Content entries themselves are never compared.
    /// </summary>
    public IFormControl GetFormControl(Guid formControlId)
    {
      return Pages.SelectMany(page => page.Content, (page, pageGroup) => new {page, pageGroup})
        .SelectMany(c => c.pageGroup.FormControls, (c, formControl) => new {c, formControl})
        .Where(c => c.formControl.Id == formControlId).Select(c => c.formControl).FirstOrDefault();
    }

    /// <summary>
    /// Gives each input field a SummaryTitle. With the Standard design it is the Label, or
    /// InputFieldName when the Label is null, empty or whitespace; with any other design it is the
    /// title of the page holding the field. Layout must be set once any input field exists, because
    /// PredefinedDesign is read for each one. Example: Standard design, Label "  ", InputFieldName
    /// "zip" gives "zip".
    /// </summary>
    public void InitInputFields()
    {
      foreach (IPage page in Pages)
      {
        foreach (IFormControl formControls in page.Content)
        {
          // Only the children in FormControls are visited, so a Content entry never gets a
          // SummaryTitle even if it is an input field.
          foreach (IFormControl formControl in formControls.FormControls)
          {
            if (formControl.IsInputField)
            {
              formControl.SummaryTitle = Layout.PredefinedDesign == Design.Standard
                ? (string.IsNullOrWhiteSpace(formControl.Label) ? formControl.InputFieldName : formControl.Label)
                : page.Title;
            }
          }
        }
      }
    }

    public void OutsourceAppResources()
    {
    }

    /// <summary>
    /// Returns false for null. Strings are compared ordinally with ==, Icon by array reference, and
    /// Layout through its own Equals. Pages and Resources are compared by count, then pairwise by
    /// position, so the same items in another order compare unequal. Id, ReferenceId,
    /// ReportTemplateId, CreatedAt, ModifiedAt, DeletedAt, ServerTimeStamp, IsChanged and Service
    /// are not compared.
    /// </summary>
    public bool Equals(IxtaTo other)
    {
      // other != null goes through the overloaded operator to EqualityComparer's null check, which
      // returns before any Equals is called, so it does not recurse. The count checks come before
      // the pairwise Select, so other.Pages[index] and other.Resources[index] stay in range.
      return other != null && AppVersion == other.AppVersion &&
             AllowSendWithInvalidData == other.AllowSendWithInvalidData && CanceledName == other.CanceledName &&
             EqualityComparer<byte[]>.Default.Equals(Icon, other.Icon) &&
             EqualityComparer<ILayout>.Default.Equals(Layout, other.Layout) && LogTimestamp == other.LogTimestamp &&
             Name == other.Name && Pages.Count == other.Pages.Count && Resources.Count == other.Resources.Count &&
             SchemaColorId.Equals(other.SchemaColorId) && ShowSummary == other.ShowSummary && Status == other.Status &&
             TargetPageIdAfterSendResult.Equals(other.TargetPageIdAfterSendResult) &&
             TaskDescription == other.TaskDescription && ValidUntil.Equals(other.ValidUntil) &&
             XmlVersion == other.XmlVersion && AllowTaskReAssign == other.AllowTaskReAssign &&
             IsTaskOnly == other.IsTaskOnly && CanSaveOnLeavingApp == other.CanSaveOnLeavingApp &&
             UseButtonNavigationOnLargeScreen == other.UseButtonNavigationOnLargeScreen &&
             InfoDescription == other.InfoDescription && InfoVersion == other.InfoVersion &&
             CustomData == other.CustomData &&
             Pages.Select((page, index) => page.Equals(other.Pages[index])).All(equal => equal) &&
             Resources.Select((resource, index) => resource.Equals(other.Resources[index]))
               .All(equal => equal);
    }

    /// <summary>
    /// EqualityComparer&lt;IxtaTo&gt;.Default treats two nulls as equal and one null as unequal
    /// before comparing instances, so either operand may be null.
    /// </summary>
    public static bool operator ==(IxtaTo app1, IxtaTo app2) => EqualityComparer<IxtaTo>.Default.Equals(app1, app2);

    public static bool operator !=(IxtaTo app1, IxtaTo app2) => !(app1 == app2);

    /// <summary>
    /// Runs for every PropertyChanged this object raises. CreatedAt, DeletedAt, Id, ReferenceId,
    /// ReportTemplateId, ServerTimeStamp and IsChanged have no case here, so a change to them gets
    /// only the IsChanged set by its own setter.
    /// </summary>
    private void ProofIsChanged(object sender, PropertyChangedEventArgs e)
    {
      // Labels are compared with e.PropertyName as plain strings, and a name that matches no label
      // leaves ModifiedAt alone.
      switch (e.PropertyName)
      {
        case "AppVersion":
        case "AllowSendWithInvalidData":
        case "CanceledName":
        case "Icon":
        case "LogTimestamp":
        case "Name":
        case "Pages":
        case "Resources":
        case "SchemaColorId":
        case "ShowSummary":
        case "Status":
        case "TargetPageIdAfterSendResult":
        case "TaskDescription":
        case "ValidUntil":
        case "XmlVersion":
        case "AllowTaskReAssign":
        case "IsTaskOnly":
        case "InfoDescription":
        case "InfoVersion":
        case "CanSaveOnLeavingApp":
        case "UseButtonNavigationOnLargeScreen":
        case "CustomData":
          UpdateModificationFlag(e);
          break;
        // Besides stamping the change, this attaches ModificationHelper.ProofModification to the
        // newly assigned layout. Assigning null only stamps the change.
        case "Layout":
          UpdateModificationFlag(e);
          if (Layout != null)
          {
            Layout.PropertyChanged += (layoutSender, args) =>
              ModificationHelper.ProofModification(layoutSender, args, this);
          }
          break;
        // The ModifiedAt assignment in UpdateModificationFlag lands here. This case sets IsChanged
        // without stamping ModifiedAt again, so the handler does not loop.
        case "ModifiedAt":
          IsChanged = true;
          break;
      }
    }

    /// <summary>
    /// Sets IsChanged, then stamps ModifiedAt, which raises "ModifiedAt" and reenters
    /// ProofIsChanged. If the clock returns the value already stored, the ModifiedAt setter returns
    /// early and nothing more is raised.
    /// </summary>
    private void UpdateModificationFlag(PropertyChangedEventArgs e)
    {
      IsChanged    = true;
      ModifiedAt = DateTimeOffset.Now;
    }

    #region private stuff

    private string              appVersion;
    private bool                allowSendWithInvalidData;
    private string              canceledName;
    private DateTimeOffset      createdAt;
    private DateTimeOffset?     deletedAt;
    private Guid?               id;
    private byte[]              icon;
    private bool                isChanged;
    private ILayout             layout;
    private bool                logTimestamp;
    private DateTimeOffset      modifiedAt;
    private string              name;
    private Guid                referenceId;
    private Guid?               schemaColorId;
    private bool                showSummary;
    private State               status;
    private Guid?               targetPageIdAfterSendResult;
    private string              taskDescription;
    private DateTimeOffset?     validUntil;
    private string              xmlVersion;
    private bool                allowTaskReAssign;
    private bool                isTaskOnly;
    private Guid?               reportTemplateId;
    private DateTimeOffset?     serverTimestamp;
    /// <summary>
    /// The only field with a non-default starting value, so a new app allows saving on leaving
    /// until this is set otherwise.
    /// </summary>
    private bool                canSaveOnLeavingApp = true;
    private string              customData;
    private bool                useButtonNavigationOnLargeScreen;
    private string              infoDescription;
    private string              infoVersion;

    /// <summary>
    /// Most setters below follow this pattern. An equal value returns before anything is raised.
    /// Otherwise the field is stored, IsChanged is set (its own event fires first when it flips),
    /// and then this property's change is raised. Strings compare ordinally, so "1.0" against "1.0
    /// ", or null against "", counts as a change.
    /// </summary>
    public string AppVersion
    {
      get { return appVersion; }
      set
      {
        if (string.Equals(appVersion, value, StringComparison.Ordinal))
        {
          return;
        }
        appVersion = value;
        IsChanged  = true;
        OnPropertyChanged();
      }
    }

    public bool AllowSendWithInvalidData
    {
      get { return allowSendWithInvalidData; }
      set
      {
        if (allowSendWithInvalidData == value)
        {
          return;
        }
        allowSendWithInvalidData = value;
        IsChanged            = true;
        OnPropertyChanged();
      }
    }

    public string CanceledName
    {
      get { return canceledName; }
      set
      {
        if (string.Equals(canceledName, value, StringComparison.Ordinal))
        {
          return;
        }
        canceledName = value;
        IsChanged        = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// DateTimeOffset.Equals compares instants, so assigning 12:00 +02:00 over a stored 10:00
    /// +00:00 counts as equal and the stored offset is kept.
    /// </summary>
    public DateTimeOffset CreatedAt
    {
      get
      {
        return createdAt;
      }
      set
      {
        if (DateTimeOffset.Equals(createdAt, value))
        {
          return;
        }
        createdAt = value;
        IsChanged     = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// Nullable.Equals treats two nulls as equal and a null against a value as a change.
    /// </summary>
    public DateTimeOffset? DeletedAt
    {
      get
      {
        return deletedAt;
      }
      set
      {
        if (Nullable.Equals(deletedAt, value))
        {
          return;
        }
        deletedAt = value;
        IsChanged     = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// Id is neither compared by Equals(IxtaTo) nor listed in ProofIsChanged, so a new Id marks the
    /// app changed without moving ModifiedAt.
    /// </summary>
    public Guid? Id
    {
      get
      {
        return id;
      }
      set
      {
        if (Nullable<Guid>.Equals(id, value))
        {
          return;
        }
        id = value;
        IsChanged = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// Equals here is the static object.Equals, which compares arrays by reference. A new array
    /// with identical bytes still counts as a change, while editing the stored array in place
    /// raises nothing.
    /// </summary>
    public byte[] Icon
    {
      get { return icon; }
      set
      {
        if (Equals(icon, value))
        {
          return;
        }
        icon      = value;
        IsChanged = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// This class only ever sets IsChanged to true. Its own change event has no case in
    /// ProofIsChanged, so clearing it raises an event without touching ModifiedAt.
    /// </summary>
    public bool IsChanged
    {
      get { return isChanged; }
      set
      {
        if (isChanged == value)
        {
          return;
        }
        isChanged = value;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// The comparison goes through the current layout's Equals, so a different instance that
    /// reports equal is ignored and gets no handler. The value is read and written through
    /// JsonInterfaceConverter&lt;ILayout, Layout&gt;.
    /// </summary>
    [JsonConverter(typeof(JsonInterfaceConverter<ILayout, Layout>))]
    [JsonProperty]
    public ILayout Layout
    {
      get { return layout; }
      set
      {
        if (Equals(layout, value))
        {
          return;
        }
        layout = value;
        IsChanged  = true;
        OnPropertyChanged();
      }
    }

    public bool LogTimestamp
    {
      get { return logTimestamp; }
      set
      {
        if (logTimestamp == value)
        {
          return;
        }
        logTimestamp = value;
        IsChanged        = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// Stamped by UpdateModificationFlag. A direct assignment also sets IsChanged, and
    /// ProofIsChanged's "ModifiedAt" case sets it again without stamping a new time.
    /// </summary>
    public DateTimeOffset ModifiedAt
    {
      get { return modifiedAt; }
      set
      {
        if (DateTimeOffset.Equals(modifiedAt, value))
        {
          return;
        }
        modifiedAt = value;
        IsChanged = true;
        OnPropertyChanged();
      }
    }

    public string Name
    {
      get { return name; }
      set
      {
        if (string.Equals(name, value, StringComparison.Ordinal))
        {
          return;
        }
        name      = value;
        IsChanged = true;
        OnPropertyChanged();
      }
    }

    public Guid ReferenceId
    {
      get
      {
        return referenceId;
      }
      set
      {
        if (referenceId == value)
        {
          return;
        }
        referenceId = value;
        IsChanged   = true;
        OnPropertyChanged();
      }
    }

    public Guid? SchemaColorId
    {
      get
      {
        return schemaColorId;
      }
      set
      {
        if (Nullable<Guid>.Equals(schemaColorId, value))
        {
          return;
        }
        schemaColorId = value;
        IsChanged     = true;
        OnPropertyChanged();
      }
    }

    public bool ShowSummary
    {
      get { return showSummary; }
      set
      {
        if (showSummary == value)
        {
          return;
        }
        showSummary = value;
        IsChanged       = true;
        OnPropertyChanged();
      }
    }

    public State Status
    {
      get { return status; }
      set
      {
        if (status == value)
        {
          return;
        }
        status    = value;
        IsChanged = true;
        OnPropertyChanged();
      }
    }

    public Guid? TargetPageIdAfterSendResult
    {
      get
      {
        return targetPageIdAfterSendResult;
      }
      set
      {
        if (Nullable<Guid>.Equals(targetPageIdAfterSendResult, value))
        {
          return;
        }
        targetPageIdAfterSendResult = value;
        IsChanged                   = true;
        OnPropertyChanged();
      }
    }

    public string TaskDescription
    {
      get { return taskDescription; }
      set
      {
        if (string.Equals(taskDescription, value, StringComparison.Ordinal))
        {
          return;
        }
        taskDescription = value;
        IsChanged       = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// The boxed values compare through DateTimeOffset.Equals, so, as with CreatedAt, only the
    /// instant matters, and a null against a value is a change.
    /// </summary>
    public DateTimeOffset? ValidUntil
    {
      get
      {
        return validUntil;
      }
      set
      {
        if (Nullable<DateTimeOffset>.Equals(validUntil, value))
        {
          return;
        }
        validUntil = value;
        IsChanged  = true;
        OnPropertyChanged();
      }
    }

    public string XmlVersion
    {
      get
      {
        return xmlVersion;
      }
      set
      {
        if (string.Equals(xmlVersion, value, StringComparison.Ordinal))
        {
          return;
        }
        xmlVersion = value;
        IsChanged  = true;
        OnPropertyChanged();
      }
    }

    public bool AllowTaskReAssign
    {
      get
      {
        return allowTaskReAssign;
      }
      set
      {
        if (allowTaskReAssign == value)
        {
          return;
        }
        allowTaskReAssign = value;
        IsChanged         = true;
        OnPropertyChanged();
      }
    }

    public bool IsTaskOnly
    {
      get
      {
        return isTaskOnly;
      }
      set
      {
        if (isTaskOnly == value)
        {
          return;
        }
        isTaskOnly = value;
        IsChanged  = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// Written by Newtonsoft.Json, yet neither compared by Equals(IxtaTo) nor listed in
    /// ProofIsChanged.
    /// </summary>
    [JsonProperty]
    public Guid? ReportTemplateId
    {
      get
      {
        return reportTemplateId;
      }
      set
      {
        if (Nullable<Guid>.Equals(reportTemplateId, value))
        {
          return;
        }
        reportTemplateId = value;
        IsChanged        = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// ProofIsChanged has no case for this name, so a new value sets IsChanged without moving
    /// ModifiedAt.
    /// </summary>
    public DateTimeOffset? ServerTimeStamp
    {
      get
      {
        return serverTimestamp;
      }
      set
      {
        if (Nullable<DateTimeOffset>.Equals(serverTimestamp, value))
        {
          return;
        }
        serverTimestamp = value;
        IsChanged       = true;
        OnPropertyChanged();
      }
    }

    public bool CanSaveOnLeavingApp
    {
      get { return canSaveOnLeavingApp; }
      set
      {
        if (canSaveOnLeavingApp == value)
        {
          return;
        }
        canSaveOnLeavingApp = value;
        IsChanged           = true;
        OnPropertyChanged();
      }
    }

    public string CustomData
    {
      get { return customData; }
      set
      {
        if (string.Equals(customData, value, StringComparison.Ordinal))
        {
          return;
        }
        customData = value;
        IsChanged  = true;
        OnPropertyChanged();
      }
    }

    public bool UseButtonNavigationOnLargeScreen
    {
      get { return useButtonNavigationOnLargeScreen; }
      set
      {
        if (useButtonNavigationOnLargeScreen == value)
        {
          return;
        }
        useButtonNavigationOnLargeScreen = value;
        IsChanged                        = true;
        OnPropertyChanged();
      }
    }

    public string InfoDescription
    {
      get { return infoDescription; }
      set
      {
        if (string.Equals(infoDescription, value, StringComparison.Ordinal))
        {
          return;
        }
        infoDescription = value;
        IsChanged       = true;
        OnPropertyChanged();
      }
    }

    public string InfoVersion
    {
      get { return infoVersion; }
      set
      {
        if (string.Equals(infoVersion, value, StringComparison.Ordinal))
        {
          return;
        }
        infoVersion = value;
        IsChanged   = true;
        OnPropertyChanged();
      }
    }

    /// <summary>
    /// An auto-property with no change tracking. Assigning it raises no event and leaves IsChanged
    /// alone; Newtonsoft.Json skips it and Equals(IxtaTo) does not compare it.
    /// </summary>
    [JsonIgnore]
    public object Service { get; set; }

    #endregion
  }
}
