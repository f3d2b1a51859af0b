/*
 * Holds one request as an observable model that raises change notifications and can be serialized
 * to JSON. Each property setter returns early when the value is unchanged; otherwise it stores the
 * value and raises PropertyChanged. The constructor subscribes ProofIsChanged to the object's own
 * PropertyChanged, so later edits to most content properties stamp ModifiedAt. Changes to the
 * Recipients and History collections, and to the Sender's own properties, are passed to
 * ModificationHelper. Equals compares content field by field, and compares the two lists item by
 * item in order.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using DalnoFen.Interfaces.BasisApp;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Models.Portal;
using DalnoFen.Types;
using Newtonsoft.Json;

namespace DalnoFen.Models.BasisApp
{
	public class Request : NotifyBase, IRequest
	{
		private IDomainUser _sender;
		private State _status;
		private PackageTypeEnum _type;
		private string _jsonPackage;
		private string _name;
		private bool     _isCancellable;
		private int      _retries;
		private bool     _isFromOpenProcess;
		private string   _errorMessage;
		private long     _size;
		private DateTimeOffset? _completedAt;
		private Guid     _appId;
		private Guid? _relatedId;
		private Guid? _syncId;
		private long _position;
		private long _sequence;
		private DateTimeOffset _createdAt;
		private DateTimeOffset? _deletedAt;
		private Guid? _id;
		private DateTimeOffset _modifiedAt;
		private Guid _referenceId;
		private string _customData;

		/// <summary>
		/// The converter reads each JSON item as a DomainUser behind the interface. The property is
		/// get-only, so the collection the constructor subscribes to stays the same instance for
		/// the object's lifetime.
		/// </summary>
		[JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IDomainUser, DomainUser>))]
		public IList<IDomainUser> Recipients { get; } = new ObservableCollection<IDomainUser>();

		[JsonProperty(ItemConverterType = typeof(JsonInterfaceConverter<IRequestHistory, RequestHistory>))]
		public IList<IRequestHistory> History { get; } = new ObservableCollection<IRequestHistory>();

		[JsonProperty]
		[JsonConverter(typeof(JsonInterfaceConverter<IDomainUser, DomainUser>))]
		public IDomainUser Sender
		{
			get => _sender;
			set
			{
				if (Equals(_sender, value))
					return;

				_sender = value;
				OnPropertyChanged(nameof (Sender));
			}
		}

		[DefaultValue(State.None)]
		public State Status
		{
			get => _status;
			set
			{
				if (_status == value)
					return;

				_status = value;
				OnPropertyChanged(nameof (Status));
			}
		}

		[DefaultValue(PackageTypeEnum.Default)]
		public PackageTypeEnum Type
		{
			get => _type;
			set
			{
				if (_type == value)
					return;

				_type = value;
				OnPropertyChanged(nameof (Type));
			}
		}

		public string JsonPackage
		{
			get => _jsonPackage;
			set
			{
				if (string.Equals (_jsonPackage, value, StringComparison.Ordinal))
					return;

				_jsonPackage = value;
				OnPropertyChanged(nameof (JsonPackage));
			}
		}

		public string Name
		{
			get => _name;
			set
			{
				if (string.Equals (_name, value, StringComparison.Ordinal))
					return;

				_name = value;
				OnPropertyChanged(nameof (Name));
			}
		}

		public bool IsCancellable
		{
			get => _isCancellable;
			set
			{
				if (_isCancellable == value)
					return;

				_isCancellable = value;
				OnPropertyChanged(nameof (IsCancellable));
			}
		}

		public int Retries
		{
			get => _retries;
			set
			{
				if (_retries == value)
					return;

				_retries = value;
				OnPropertyChanged(nameof (Retries));
			}
		}

		public bool IsFromOpenProcess
		{
			get => _isFromOpenProcess;
			set
			{
				if (_isFromOpenProcess == value)
					return;

				_isFromOpenProcess = value;
				OnPropertyChanged(nameof (IsFromOpenProcess));
			}
		}

		public string ErrorMessage
		{
			get => _errorMessage;
			set
			{
				if (string.Equals(_errorMessage, value, StringComparison.Ordinal))
					return;
				
				_errorMessage = value;
				OnPropertyChanged(nameof (ErrorMessage));
			}
		}

		public long Size
		{
			get => _size;
			set
			{
				if (_size == value)
					return;

				_size = value;

				// Progress is computed from Size and Position, so it is announced here as changed
				// even though it has no setter.
				OnPropertyChanged("Progress");
				OnPropertyChanged(nameof(Size));
			}
		}

		public DateTimeOffset? CompletedAt
		{
			get => _completedAt;
			set
			{
				if (_completedAt == value)
					return;
				
				_completedAt = value;
				OnPropertyChanged(nameof (CompletedAt));
			}
		}

		public Guid AppId
		{
			get => _appId;
			set
			{
				if (_appId == value)
					return;
				
				_appId = value;
				OnPropertyChanged(nameof (AppId));
			}
		}

		/// <summary>
		/// Both nulls bind to the single-recipient overload, because it needs no default argument.
		/// That overload wraps the null in a one-item list, and the null filter drops it, so
		/// Recipients starts empty.
		/// </summary>
		public Request() : this (null, null, PackageTypeEnum.Default)
		{
		}

		public Request (DomainUser sendingUser, DomainUser recipient, PackageTypeEnum targetType) : this (sendingUser, new List<DomainUser>{recipient}, targetType)
		{
		}

		public Request (DomainUser sendingUser, List<DomainUser> recipientsList, PackageTypeEnum targetType, Guid? relatedId = null)
		{
			Sender = sendingUser;

			// A null or empty list adds no recipients, and null entries inside the list are
			// skipped.
			if (recipientsList != null && recipientsList.Any())
			{
				foreach (var recipient in recipientsList.Where(c => c != null))
				{
					Recipients.Add(recipient);
				}
			}
			Type = targetType;
			RelatedId = relatedId;

			// DateTime.Now converts implicitly to a DateTimeOffset that carries the local offset.
			CreatedAt = DateTime.Now;
			IsCancellable = false;
			Id = Guid.NewGuid();

			// The subscription comes after the assignments above, so setting Sender, Type and the
			// other values during construction does not stamp ModifiedAt. Those assignments still
			// raise PropertyChanged, but ProofIsChanged is not yet attached.
			PropertyChanged += ProofIsChanged;
			if (Recipients is ObservableCollection<IDomainUser> observableRecipients) 	
				observableRecipients.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged (sender, args, this);

			if (History is ObservableCollection<IRequestHistory> observableHistory) 	
				observableHistory.CollectionChanged += (sender, args) => ModificationHelper.CollectionChanged (sender, args, this);
		
			// ProofIsChanged was not attached when Sender was assigned above, so the initial
			// sender's change handler is wired up here.
			if (Sender != null)
				Sender.PropertyChanged += (sender, args) => ModificationHelper.ProofModification(sender, args, this);
			

		}

		/// <summary>
		/// Id, CreatedAt, ModifiedAt, DeletedAt and ReferenceId are not compared, so two requests
		/// with different Ids but matching content are equal. The counts are checked first, which
		/// keeps the indexed loops below within range for both lists.
		/// </summary>
		public bool Equals (Request other)
		{
			if(other == null)
				return false;

			bool result = Status 							== other.Status
				          && Type 							== other.Type
				          && JsonPackage 					== other.JsonPackage
				          && Name 							== other.Name
				          && IsCancellable 					== other.IsCancellable
				          && Retries						== other.Retries
				          && IsFromOpenProcess				== other.IsFromOpenProcess
				          && ErrorMessage					== other.ErrorMessage
				          && Recipients.Count				== other.Recipients.Count
				          && History.Count					== other.History.Count
				          && Equals(Sender, other.Sender)
                          && CompletedAt 					== other.CompletedAt
                          && AppId 							== other.AppId
		                  && RelatedId 						== other.RelatedId
		                  && SyncId 						== other.SyncId
				          && Position 						== other.Position
		                  && Sequence 						== other.Sequence
		                  && Size 							== other.Size
		                  && CustomData                  	== other.CustomData;

			// Items are matched by position, so the same recipients in a different order make the
			// requests unequal.
			for (var i = 0; result && i < Recipients.Count; i++)
				result = Recipients[i].Equals(other.Recipients[i]);
			for (var i = 0; result && i < History.Count; i++)
				result = History[i].Equals(other.History[i]);

			return result;
		}
		
		/// <summary>
		/// Handles null on either side: two nulls are equal, and one null is not.
		/// </summary>
		public static bool operator ==(Request obj1, Request obj2)
		{
			// The pattern "is { }" matches any non-null reference, so Equals is only called when
			// both sides exist.
			return ReferenceEquals(obj1, obj2) || (obj1 is { } && obj2 is { } && obj1.Equals(obj2));
		}

		public static bool operator !=(Request obj1, Request obj2)
		{
			return !(obj1 == obj2);
		}

		/// <summary>
		/// ModifiedAt is not in the case list, so setting it here raises PropertyChanged without
		/// starting a loop. CreatedAt, DeletedAt, Id, ReferenceId, SyncId and Progress also leave
		/// ModifiedAt unchanged.
		/// </summary>
		private void ProofIsChanged (object sender, PropertyChangedEventArgs e)
		{
			switch (e.PropertyName)
			{
				case nameof (Status):
				case nameof (Type):
				case nameof (JsonPackage):
				case nameof (Name):
				case nameof (IsCancellable):
				case nameof (Retries):
				case nameof (IsFromOpenProcess):
				case nameof (ErrorMessage):
				case nameof (CompletedAt):
				case nameof (AppId):
				case nameof (Size):
				case nameof (Position):
				case nameof (Sequence):
				case nameof (RelatedId):
				case nameof(CustomData):
					ModifiedAt = DateTimeOffset.Now;
					break;
				case nameof(Sender):
				{
					ModifiedAt = DateTimeOffset.Now;

					// A newly assigned sender gets the same handler that the constructor gives the
					// initial sender.
					if (Sender != null)
						Sender.PropertyChanged += (changedSender, args) =>
							ModificationHelper.ProofModification (changedSender, args, this);
					break;
				}
			}
		}
	   
		public long Position
		{
			get => _position;
			set
			{
				if (_position == value)
					return;

				_position = value;
				OnPropertyChanged(nameof (Position));
				// Position is the other input of Progress, so Progress is announced as changed
				// here too.
				OnPropertyChanged("Progress");
			}
		}

		public long Sequence
		{
			get => _sequence;
			set
			{
				if (_sequence == value)
					return;

				_sequence = value;
				OnPropertyChanged(nameof (Sequence));
			}
		}

		/// <summary>
		/// Returns Position as a percentage of Size, rounded up and capped at 100. For example,
		/// Size 3 and Position 1 give 33.33, which rounds up to 34. Size 200 and Position 250 give
		/// 125, which is capped to 100.
		/// </summary>
		public long Progress
		{
			get
			{
				// A negative Size gives a progress of 0.
				if (Size < 0)
					return 0;

				var percent = 100d / Size * Position;

				return percent > 100 ? 100 : (long) Math.Ceiling(percent);
			}
		}

		public DateTimeOffset CreatedAt
		{
			get => _createdAt;
			set
			{
				if (_createdAt == value)
					return;

				_createdAt = value;
				OnPropertyChanged(nameof (CreatedAt));
			}
		}

		public DateTimeOffset? DeletedAt
		{
			get => _deletedAt;
			set
			{
				if (_deletedAt == value)
					return;

				_deletedAt = value;
				OnPropertyChanged(nameof (DeletedAt));
			}
		}

		public Guid? Id
		{
			get => _id;
			set
			{
				if (_id == value)
					return;

				_id = value;
				OnPropertyChanged(nameof (Id));
			}
		}

		/// <summary>
		/// Set by ProofIsChanged whenever one of the content properties it lists changes.
		/// </summary>
		public DateTimeOffset ModifiedAt
		{
			get => _modifiedAt;
			set
			{
				if (_modifiedAt == value)
					return;

				_modifiedAt = value;
				OnPropertyChanged(nameof (ModifiedAt));
			}
		}

		public Guid ReferenceId
		{
			get => _referenceId;
			set
			{
				if (_referenceId == value)
					return;

				_referenceId = value;
				OnPropertyChanged(nameof (ReferenceId));
			}
		}

		public string CustomData
		{
			get => _customData;
			set
			{
				if (string.Equals(_customData, value, StringComparison.Ordinal))
					return;

				_customData = value;
				OnPropertyChanged(nameof (CustomData));
			}
		}

		public Guid? RelatedId
		{
			get => _relatedId;
			set
			{
				if (_relatedId == value)
					return;
				
				_relatedId = value;
				OnPropertyChanged(nameof (RelatedId));
			}
		}

		public Guid? SyncId
		{
			get => _syncId;
			set
			{
				if (_syncId == value)
					return;

				_syncId = value;
				OnPropertyChanged(nameof (SyncId));
			}
		}

	}
}
