/*
 * Holds the settings of a report template: page margins, header image, output and email text,
 * image resize and compression, SMTP sending, list options, plus identity and timestamp fields.
 * Every setter returns early on an equal value and otherwise calls OnPropertyChanged with its own
 * name. The constructor stamps CreatedAt and ModifiedAt, then subscribes ProofIsChanged to
 * PropertyChanged, so when a settings property reports a change, ModifiedAt moves to the current
 * time, while identity and timestamp changes leave it alone. Equals and the == and != operators
 * compare settings only and ignore Id, ReferenceId and the timestamps.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using DalnoFen.Interfaces;
using DalnoFen.Interfaces.Portal;
using Newtonsoft.Json;

namespace DalnoFen.Models.Portal
{
	public class ReportTemplate : NotifyBase, IReportTemplate
	{
		#region Private Fields (Base)
		/// <summary>
		/// Starts enabled; although grouped with the base fields, IsEnabled counts as a setting, so
		/// toggling it updates ModifiedAt and takes part in Equals.
		/// </summary>
		private bool isEnabled = true;
		private DateTimeOffset createdAt;
		private DateTimeOffset? deletedAt;
		private Guid? id;
		private DateTimeOffset modifiedAt;
		private Guid referenceId;
		#endregion

		#region Private Fields
		private string name;
		private int marginTop;
		private int marginTopSecond;
		private int marginBottom;
		private Color? color;
		private byte[] header;
		private string headerFilename;
		private bool isGlobal;
		private string footerCreatorText;
		private bool showExtendedUserInformation;
		private bool singleLineHorizontal;
		private bool hideFalseCheckboxes;
		private bool hideEmptyResults;
		private string emailSubject;
		private string emailBodyPlain;
		private string eMailBodyHtml;
		private string filename;
		private string externalFilename;
		private string externalFolderName;
		private string wordTemplateFilename;
		private byte[] wordTemplate;
		private bool isResizeImagesEnabled = true;
		private bool isCompressImagesEnabled = true;
		/// <summary>
		/// Default 75; the setter stores any int without a range check.
		/// </summary>
		private int compressionLevel = 75;
		private bool isMaster;
		private string senderAddress;
		private string senderDisplayName;
		private string smtpHostname;
		private string smtpUsername;
		private string smtpPassword;
		/// <summary>
		/// Default 25 with smtpTls on; SmtpPort accepts any int, including 0 or negative values.
		/// </summary>
		private int smtpPort = 25;
		private bool smtpTls = true;
		private int period;
		private string includedFormControls;
		private string totalColumns;
		private string customData;
		private string listSortOrder;
		private bool listRowCounter;
		#endregion

		#region Public Properties (Base)
		public bool IsEnabled
		{
			get => isEnabled;
			set
			{
				if (isEnabled == value) { return; }
				isEnabled = value;
				OnPropertyChanged(nameof(IsEnabled));
			}
		}

		public DateTimeOffset CreatedAt
		{
			get => createdAt;
			set
			{
				// DateTimeOffset.Equals compares the UTC instant, so 10:00 +02:00 replacing 08:00
				// +00:00 counts as unchanged, raises nothing and keeps the old offset.
				if (DateTimeOffset.Equals(createdAt, value)) { return; }
				createdAt = value;
				OnPropertyChanged(nameof(CreatedAt));
			}
		}

		public DateTimeOffset? DeletedAt
		{
			get => deletedAt;
			set
			{
				// Nullable.Equals treats two nulls as equal and null versus a value as different,
				// so clearing a set DeletedAt notifies once and clearing it again does not.
				if (Nullable.Equals(deletedAt, value)) { return; }
				deletedAt = value;
				OnPropertyChanged(nameof(DeletedAt));
			}
		}

		public Guid? Id
		{
			get => id;
			set
			{
				if (Nullable.Equals(id, value)) { return; }
				id = value;
				OnPropertyChanged(nameof(Id));
			}
		}

		public DateTimeOffset ModifiedAt
		{
			get => modifiedAt;
			set
			{
				// Same instant comparison as CreatedAt; ProofIsChanged writes through this setter,
				// and because ModifiedAt has no case in its switch, the notification raised here
				// stops at the default branch.
				if (DateTimeOffset.Equals(modifiedAt, value)) { return; }
				modifiedAt = value;
				OnPropertyChanged(nameof(ModifiedAt));
			}
		}

		public Guid ReferenceId
		{
			get => referenceId;
			set
			{
				if (referenceId == value) { return; }
				referenceId = value;
				OnPropertyChanged(nameof(ReferenceId));
			}
		}
		#endregion

		#region Public Properties
		public string Name
		{
			get => name;
			set
			{
				// Ordinal comparison, as in every string setter here: a change only in letter
				// case, such as "abc" to "ABC", notifies and bumps ModifiedAt, while null to null
				// does not.
				if (string.Equals(name, value, StringComparison.Ordinal)) { return; }
				name = value;
				OnPropertyChanged(nameof(Name));
			}
		}

		/// <summary>
		/// The three margin properties store any int, negative included; no unit or range is
		/// enforced here.
		/// </summary>
		public int MarginTop
		{
			get => marginTop;
			set
			{
				if (marginTop == value) { return; }
				marginTop = value;
				OnPropertyChanged(nameof(MarginTop));
			}
		}

		public int MarginTopSecond
		{
			get => marginTopSecond;
			set
			{
				if (marginTopSecond == value) { return; }
				marginTopSecond = value;
				OnPropertyChanged(nameof(MarginTopSecond));
			}
		}

		public int MarginBottom
		{
			get => marginBottom;
			set
			{
				if (marginBottom == value) { return; }
				marginBottom = value;
				OnPropertyChanged(nameof(MarginBottom));
			}
		}

		public Color? Color
		{
			get => color;
			set
			{
				// Nullable.Equals falls back to System.Drawing.Color equality, which also compares
				// how a color was made, so a named color and the same ARGB built with FromArgb
				// count as different and notify.
				if (Nullable.Equals(color, value)) { return; }
				color = value;
				OnPropertyChanged(nameof(Color));
			}
		}

		public byte[] Header
		{
			get => header;
			set
			{
				// object.Equals on arrays is reference identity: a new array with identical bytes
				// counts as a change, and writing into the stored array raises no notification and
				// leaves ModifiedAt unchanged.
				if (Equals(header, value)) { return; }
				header = value;
				OnPropertyChanged(nameof(Header));
			}
		}

		public string HeaderFilename
		{
			get => headerFilename;
			set
			{
				if (string.Equals(headerFilename, value, StringComparison.Ordinal)) { return; }
				headerFilename = value;
				OnPropertyChanged(nameof(HeaderFilename));
			}
		}

		public bool IsGlobal
		{
			get => isGlobal;
			set
			{
				if (isGlobal == value) { return; }
				isGlobal = value;
				OnPropertyChanged(nameof(IsGlobal));
			}
		}

		public string FooterCreatorText
		{
			get => footerCreatorText;
			set
			{
				if (string.Equals(footerCreatorText, value, StringComparison.Ordinal)) { return; }
				footerCreatorText = value;
				OnPropertyChanged(nameof(FooterCreatorText));
			}
		}

		public bool ShowExtendedUserInformation
		{
			get => showExtendedUserInformation;
			set
			{
				if (showExtendedUserInformation == value) { return; }
				showExtendedUserInformation = value;
				OnPropertyChanged(nameof(ShowExtendedUserInformation));
			}
		}

		public bool SingleLineHorizontal
		{
			get => singleLineHorizontal;
			set
			{
				if (singleLineHorizontal == value) { return; }
				singleLineHorizontal = value;
				OnPropertyChanged(nameof(SingleLineHorizontal));
			}
		}

		public bool HideFalseCheckboxes
		{
			get => hideFalseCheckboxes;
			set
			{
				if (hideFalseCheckboxes == value) { return; }
				hideFalseCheckboxes = value;
				OnPropertyChanged(nameof(HideFalseCheckboxes));
			}
		}

		public bool HideEmptyResults
		{
			get => hideEmptyResults;
			set
			{
				if (hideEmptyResults == value) { return; }
				hideEmptyResults = value;
				OnPropertyChanged(nameof(HideEmptyResults));
			}
		}

		public string EmailSubject
		{
			get => emailSubject;
			set
			{
				if (string.Equals(emailSubject, value, StringComparison.Ordinal)) { return; }
				emailSubject = value;
				OnPropertyChanged(nameof(EmailSubject));
			}
		}

		public string EmailBodyPlain
		{
			get => emailBodyPlain;
			set
			{
				if (string.Equals(emailBodyPlain, value, StringComparison.Ordinal)) { return; }
				emailBodyPlain = value;
				OnPropertyChanged(nameof(EmailBodyPlain));
			}
		}

		public string EMailBodyHtml
		{
			get => eMailBodyHtml;
			set
			{
				if (string.Equals(eMailBodyHtml, value, StringComparison.Ordinal)) { return; }
				eMailBodyHtml = value;
				OnPropertyChanged(nameof(EMailBodyHtml));
			}
		}

		public string Filename
		{
			get => filename;
			set
			{
				if (string.Equals(filename, value, StringComparison.Ordinal)) { return; }
				filename = value;
				OnPropertyChanged(nameof(Filename));
			}
		}

		public string ExternalFilename
		{
			get => externalFilename;
			set
			{
				if (string.Equals(externalFilename, value, StringComparison.Ordinal)) { return; }
				externalFilename = value;
				OnPropertyChanged(nameof(ExternalFilename));
			}
		}

		public string ExternalFolderName
		{
			get => externalFolderName;
			set
			{
				if (string.Equals(externalFolderName, value, StringComparison.Ordinal)) { return; }
				externalFolderName = value;
				OnPropertyChanged(nameof(ExternalFolderName));
			}
		}

		public string WordTemplateFilename
		{
			get => wordTemplateFilename;
			set
			{
				if (string.Equals(wordTemplateFilename, value, StringComparison.Ordinal)) { return; }
				wordTemplateFilename = value;
				OnPropertyChanged(nameof(WordTemplateFilename));
			}
		}

		public byte[] WordTemplate
		{
			get => wordTemplate;
			set
			{
				// Same reference-only comparison as Header, so only assigning a different array
				// instance is seen as a change.
				if (Equals(wordTemplate, value)) { return; }
				wordTemplate = value;
				OnPropertyChanged(nameof(WordTemplate));
			}
		}

		public bool IsResizeImagesEnabled
		{
			get => isResizeImagesEnabled;
			set
			{
				if (isResizeImagesEnabled == value) { return; }
				isResizeImagesEnabled = value;
				OnPropertyChanged(nameof(IsResizeImagesEnabled));
			}
		}

		public bool IsCompressImagesEnabled
		{
			get => isCompressImagesEnabled;
			set
			{
				if (isCompressImagesEnabled == value) { return; }
				isCompressImagesEnabled = value;
				OnPropertyChanged(nameof(IsCompressImagesEnabled));
			}
		}

		public int CompressionLevel
		{
			get => compressionLevel;
			set
			{
				if (compressionLevel == value) { return; }
				compressionLevel = value;
				OnPropertyChanged(nameof(CompressionLevel));
			}
		}

		public bool IsMaster
		{
			get => isMaster;
			set
			{
				if (isMaster == value) { return; }
				isMaster = value;
				OnPropertyChanged(nameof(IsMaster));
			}
		}

		public string SenderAddress
		{
			get => senderAddress;
			set
			{
				if (string.Equals(senderAddress, value, StringComparison.Ordinal)) { return; }
				senderAddress = value;
				OnPropertyChanged(nameof(SenderAddress));
			}
		}

		public string SenderDisplayName
		{
			get => senderDisplayName;
			set
			{
				if (string.Equals(senderDisplayName, value, StringComparison.Ordinal)) { return; }
				senderDisplayName = value;
				OnPropertyChanged(nameof(SenderDisplayName));
			}
		}

		/// <summary>
		/// The property name differs from its field smtpHostname; nameof in the setter and in
		/// ProofIsChanged, and the access in Equals, all use this spelling.
		/// </summary>
		public string SmptpHostname
		{
			get => smtpHostname;
			set
			{
				if (string.Equals(smtpHostname, value, StringComparison.Ordinal)) { return; }
				smtpHostname = value;
				OnPropertyChanged(nameof(SmptpHostname));
			}
		}

		public string SmtpUsername
		{
			get => smtpUsername;
			set
			{
				if (string.Equals(smtpUsername, value, StringComparison.Ordinal)) { return; }
				smtpUsername = value;
				OnPropertyChanged(nameof(SmtpUsername));
			}
		}

		public string SmtpPassword
		{
			get => smtpPassword;
			set
			{
				if (string.Equals(smtpPassword, value, StringComparison.Ordinal)) { return; }
				smtpPassword = value;
				OnPropertyChanged(nameof(SmtpPassword));
			}
		}

		public int SmtpPort
		{
			get => smtpPort;
			set
			{
				if (smtpPort == value) { return; }
				smtpPort = value;
				OnPropertyChanged(nameof(SmtpPort));
			}
		}

		public bool SmtpTls
		{
			get => smtpTls;
			set
			{
				if (smtpTls == value) { return; }
				smtpTls = value;
				OnPropertyChanged(nameof(SmtpTls));
			}
		}

		public int Period
		{
			get => period;
			set
			{
				if (period == value) { return; }
				period = value;
				OnPropertyChanged(nameof(Period));
			}
		}

		/// <summary>
		/// Kept as one opaque string; any textual difference, including whitespace or ordering
		/// inside it, counts as a change and bumps ModifiedAt.
		/// </summary>
		public string IncludedFormControls
		{
			get => includedFormControls;
			set
			{
				if (string.Equals(includedFormControls, value, StringComparison.Ordinal)) { return; }
				includedFormControls = value;
				OnPropertyChanged(nameof(IncludedFormControls));
			}
		}

		public string TotalColumns
		{
			get => totalColumns;
			set
			{
				if (string.Equals(totalColumns, value, StringComparison.Ordinal)) { return; }
				totalColumns = value;
				OnPropertyChanged(nameof(TotalColumns));
			}
		}

		public string CustomData
		{
			get => customData;
			set
			{
				if (string.Equals(customData, value, StringComparison.Ordinal)) { return; }
				customData = value;
				OnPropertyChanged(nameof(CustomData));
			}
		}

		public string ListSortOrder
		{
			get => listSortOrder;
			set
			{
				if (string.Equals(listSortOrder, value, StringComparison.Ordinal)) { return; }
				listSortOrder = value;
				OnPropertyChanged(nameof(ListSortOrder));
			}
		}

		public bool ListRowCounter
		{
			get => listRowCounter;
			set
			{
				if (listRowCounter == value) { return; }
				listRowCounter = value;
				OnPropertyChanged(nameof(ListRowCounter));
			}
		}
		#endregion

		#region Public Constructors

		public ReportTemplate()
		{
			// CreatedAt is set first and ModifiedAt copied from it so both hold the identical
			// instant rather than two separate Now readings; the handler is attached only
			// afterwards, so these two assignments never reach ProofIsChanged.
			CreatedAt = DateTimeOffset.Now;
			ModifiedAt = CreatedAt;

			// Since this is a data object, not UI linked, any change made on list or settings shall populate to change ModifiedAt for sync purpose.
			PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(this.ProofIsChanged);
		}
		#endregion

		#region Public Methods

		/// <summary>
		/// Compares IsEnabled and every settings property but not Id, ReferenceId, CreatedAt,
		/// ModifiedAt or DeletedAt, so a copy with a new Id and newer stamps compares equal.
		/// Strings use ordinal ==, Header and WordTemplate compare by array reference, and Color
		/// uses its default comparer.
		/// </summary>
		public bool Equals(ReportTemplate other)
		{
			// This goes through the overloaded ==, which ends at ReferenceEquals or the is { }
			// check whenever one side is null, so it never calls back into Equals.
			if (other == null) { return false; }

			return IsEnabled == other.IsEnabled
				&& Name == other.Name
				&& MarginTop == other.MarginTop
				&& MarginTopSecond == other.MarginTopSecond
				&& MarginBottom == other.MarginBottom
				&& Header == other.Header
				&& EqualityComparer<Color?>.Default.Equals(Color, other.Color)
				&& HeaderFilename == other.HeaderFilename
				&& IsGlobal == other.IsGlobal
				&& FooterCreatorText == other.FooterCreatorText
				&& ShowExtendedUserInformation == other.ShowExtendedUserInformation
				&& SingleLineHorizontal == other.SingleLineHorizontal
				&& HideFalseCheckboxes == other.HideFalseCheckboxes
				&& HideEmptyResults == other.HideEmptyResults
				&& EmailSubject == other.EmailSubject
				&& EmailBodyPlain == other.EmailBodyPlain
				&& EMailBodyHtml == other.EMailBodyHtml
				&& Filename == other.Filename
				&& ExternalFilename == other.ExternalFilename
				&& ExternalFolderName == other.ExternalFolderName
				&& WordTemplateFilename == other.WordTemplateFilename
				&& WordTemplate == other.WordTemplate
				&& IsMaster == other.IsMaster
				&& IsResizeImagesEnabled == other.IsResizeImagesEnabled
				&& IsCompressImagesEnabled == other.IsCompressImagesEnabled
				&& CompressionLevel == other.CompressionLevel
				&& SenderAddress == other.SenderAddress
				&& SenderDisplayName == other.SenderDisplayName
				&& SmptpHostname == other.SmptpHostname
				&& SmtpUsername == other.SmtpUsername
				&& SmtpPassword == other.SmtpPassword
				&& SmtpPort == other.SmtpPort
				&& SmtpTls == other.SmtpTls
				&& Period == other.Period
				&& IncludedFormControls == other.IncludedFormControls
				&& TotalColumns == other.TotalColumns
				&& CustomData == other.CustomData
				&& ListSortOrder == other.ListSortOrder
				&& ListRowCounter == other.ListRowCounter;
		}

		/// <summary>
		/// ReferenceEquals returns true for the same instance and for two nulls without reaching
		/// Equals. Exactly one null side returns false.
		/// </summary>
		public static bool operator ==(ReportTemplate obj1, ReportTemplate obj2)
		{
			if (ReferenceEquals(obj1, obj2)) { return true; }

			// is { } tests for null without the overloaded operators; writing obj1 != null here
			// would call != and then == again, recursing without end.
			return obj1 is { } && obj2 is { } && obj1.Equals(obj2);
		}

		public static bool operator !=(ReportTemplate obj1, ReportTemplate obj2)
		{
			// Defined as the negation of == so the two operators can never disagree.
			return !(obj1 == obj2);
		}
		#endregion

		/// <summary>
		/// Each property listed here moves ModifiedAt to DateTimeOffset.Now; CreatedAt, DeletedAt,
		/// Id, ReferenceId and ModifiedAt fall to default, so stamping or identifying a template is
		/// not a modification and the ModifiedAt assignment cannot retrigger itself.
		/// </summary>
		private void ProofIsChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			switch (e.PropertyName)
			{
				case nameof(IsEnabled):
				case nameof(Name):
				case nameof(MarginTop):
				case nameof(MarginTopSecond):
				case nameof(MarginBottom):
				case nameof(Header):
				case nameof(Color):
				case nameof(HeaderFilename):
				case nameof(IsGlobal):
				case nameof(FooterCreatorText):
				case nameof(ShowExtendedUserInformation):
				case nameof(SingleLineHorizontal):
				case nameof(HideFalseCheckboxes):
				case nameof(HideEmptyResults):
				case nameof(EmailSubject):
				case nameof(EmailBodyPlain):
				case nameof(EMailBodyHtml):
				case nameof(Filename):
				case nameof(ExternalFilename):
				case nameof(ExternalFolderName):
				case nameof(WordTemplateFilename):
				case nameof(WordTemplate):
				case nameof(IsMaster):
				case nameof(IsResizeImagesEnabled):
				case nameof(IsCompressImagesEnabled):
				case nameof(CompressionLevel):
				case nameof(SenderAddress):
				case nameof(SenderDisplayName):
				case nameof(SmptpHostname):
				case nameof(SmtpUsername):
				case nameof(SmtpPassword):
				case nameof(SmtpPort):
				case nameof(SmtpTls):
				case nameof(Period):
				case nameof(IncludedFormControls):
				case nameof(TotalColumns):
				case nameof(CustomData):
				case nameof(ListSortOrder):
				case nameof(ListRowCounter):
					// Every change takes a fresh Now, so after several edits ModifiedAt holds the
					// time of the last one; the assignment itself notifies when the new instant
					// differs, landing in the default branch.
					ModifiedAt = DateTimeOffset.Now;
					break;
				default:
					break;
			}
		}
	}
}
