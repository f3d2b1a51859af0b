// Stand-in for System.Windows.Interactivity (Behavior, Behavior<T>), written from the project's own calls.
using System.Windows.Media.Animation;

namespace System.Windows.Interactivity
{
	/// <summary>Adds behaviour to the element it is attached to through Interaction.Behaviors.</summary>
	public abstract class Behavior : Animatable
	{
		private readonly Type _associatedType;
		private DependencyObject _associatedObject;

		internal Behavior(Type associatedType)
		{
			_associatedType = associatedType;
		}

		protected DependencyObject AssociatedObject
		{
			get { return _associatedObject; }
		}

		public void Attach(DependencyObject dependencyObject)
		{
			if (dependencyObject == _associatedObject)
				return;
			if (_associatedObject != null)
				throw new InvalidOperationException("The behavior is already attached to another element.");
			if (dependencyObject != null && !_associatedType.IsInstanceOfType(dependencyObject))
				throw new InvalidOperationException("The behavior cannot be attached to a " + dependencyObject.GetType().Name + ".");
			_associatedObject = dependencyObject;
			OnAttached();
		}

		public void Detach()
		{
			if (_associatedObject == null)
				return;
			OnDetaching();
			_associatedObject = null;
		}

		protected virtual void OnAttached()
		{
		}

		protected virtual void OnDetaching()
		{
		}

		protected override Freezable CreateInstanceCore()
		{
			return (Freezable)Activator.CreateInstance(GetType());
		}
	}

	/// <summary>A behavior for elements of type T.</summary>
	public abstract class Behavior<T> : Behavior where T : DependencyObject
	{
		protected Behavior() : base(typeof(T))
		{
		}

		protected new T AssociatedObject
		{
			get { return (T)base.AssociatedObject; }
		}
	}
}
