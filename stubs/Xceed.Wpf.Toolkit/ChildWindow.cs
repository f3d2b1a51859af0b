// Stand-in for Xceed.Wpf.Toolkit (ChildWindow), written from the project's own calls.
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>
	/// A window drawn inside its parent panel: shown while WindowState is Open, hidden while
	/// Closed. A modal one covers the panel with a shade that takes the clicks.
	/// </summary>
	[TemplatePart(Name = PART_CloseButton, Type = typeof(ButtonBase))]
	public class ChildWindow : ContentControl
	{
		private const string PART_CloseButton = "PART_CloseButton";

		public static readonly DependencyProperty WindowStateProperty =
			DependencyProperty.Register("WindowState", typeof(WindowState), typeof(ChildWindow),
				new FrameworkPropertyMetadata(WindowState.Closed, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnWindowStateChanged));

		public static readonly DependencyProperty IsModalProperty =
			DependencyProperty.Register("IsModal", typeof(bool), typeof(ChildWindow), new FrameworkPropertyMetadata(false));

		public static readonly DependencyProperty CaptionProperty =
			DependencyProperty.Register("Caption", typeof(string), typeof(ChildWindow), new FrameworkPropertyMetadata(string.Empty));

		public static readonly RoutedEvent CloseButtonClickedEvent =
			EventManager.RegisterRoutedEvent("CloseButtonClicked", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ChildWindow));

		private ButtonBase _closeButton;
		private bool _reverting;

		static ChildWindow()
		{
			DefaultStyleKeyProperty.OverrideMetadata(typeof(ChildWindow), new FrameworkPropertyMetadata(typeof(ChildWindow)));
			VisibilityProperty.OverrideMetadata(typeof(ChildWindow), new FrameworkPropertyMetadata(Visibility.Collapsed));
		}

		public WindowState WindowState
		{
			get { return (WindowState)GetValue(WindowStateProperty); }
			set { SetValue(WindowStateProperty, value); }
		}

		public bool IsModal
		{
			get { return (bool)GetValue(IsModalProperty); }
			set { SetValue(IsModalProperty, value); }
		}

		public string Caption
		{
			get { return (string)GetValue(CaptionProperty); }
			set { SetValue(CaptionProperty, value); }
		}

		/// <summary>
		/// Unlike the toolkit's ChildWindow, this stub has no Show or Close method and no Closed
		/// event. It opens and closes only through changes of WindowState.
		/// </summary>
		public event RoutedEventHandler CloseButtonClicked
		{
			add { AddHandler(CloseButtonClickedEvent, value); }
			remove { RemoveHandler(CloseButtonClickedEvent, value); }
		}

		/// <summary>Raised before the window closes; setting Cancel keeps it open.</summary>
		public event EventHandler<CancelEventArgs> Closing;

		public override void OnApplyTemplate()
		{
			if (_closeButton != null)
				_closeButton.Click -= CloseButton_Click;
			base.OnApplyTemplate();
			_closeButton = GetTemplateChild(PART_CloseButton) as ButtonBase;
			if (_closeButton != null)
				_closeButton.Click += CloseButton_Click;
		}

		private void CloseButton_Click(object sender, RoutedEventArgs e)
		{
			RaiseEvent(new RoutedEventArgs(CloseButtonClickedEvent, this));
			WindowState = WindowState.Closed;
		}

		protected virtual void OnClosing(CancelEventArgs e)
		{
			Closing?.Invoke(this, e);
		}

		private static void OnWindowStateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			var window = (ChildWindow)d;
			if (window._reverting)
				return;
			if ((WindowState)e.NewValue == WindowState.Closed)
			{
				var args = new CancelEventArgs();
				window.OnClosing(args);
				if (args.Cancel)
				{
					window._reverting = true;
					window.SetCurrentValue(WindowStateProperty, WindowState.Open);
					window._reverting = false;
					return;
				}
			}
			window.UpdateVisibility();
		}

		private void UpdateVisibility()
		{
			if (WindowState == WindowState.Open)
			{
				Visibility = Visibility.Visible;
				Focus();
			}
			else
			{
				Visibility = Visibility.Collapsed;
			}
		}
	}
}
