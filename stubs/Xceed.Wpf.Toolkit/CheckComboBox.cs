// Stand-in for Xceed.Wpf.Toolkit (CheckComboBox), written from the project's own XAML (003 DataSetWindow).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>
	/// A drop-down list with a check box per item. SelectedValue holds the values (ValueMemberPath)
	/// of the checked items, joined by Delimiter.
	/// </summary>
	public class CheckComboBox : ItemsControl
	{
		public static readonly DependencyProperty ValueMemberPathProperty =
			DependencyProperty.Register("ValueMemberPath", typeof(string), typeof(CheckComboBox), new FrameworkPropertyMetadata(null));

		public static readonly DependencyProperty DelimiterProperty =
			DependencyProperty.Register("Delimiter", typeof(string), typeof(CheckComboBox), new FrameworkPropertyMetadata(","));

		/// <summary>
		/// This stub keeps the checked items only as the delimited SelectedValue string. The
		/// toolkit's CheckComboBox also has a SelectedItems collection and an ItemSelectionChanged
		/// event, which are absent here.
		/// </summary>
		public static readonly DependencyProperty SelectedValueProperty =
			DependencyProperty.Register("SelectedValue", typeof(string), typeof(CheckComboBox),
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedValueChanged));

		public static readonly DependencyProperty IsDropDownOpenProperty =
			DependencyProperty.Register("IsDropDownOpen", typeof(bool), typeof(CheckComboBox), new FrameworkPropertyMetadata(false));

		private bool _syncing;

		static CheckComboBox()
		{
			DefaultStyleKeyProperty.OverrideMetadata(typeof(CheckComboBox), new FrameworkPropertyMetadata(typeof(CheckComboBox)));
		}

		public string ValueMemberPath
		{
			get { return (string)GetValue(ValueMemberPathProperty); }
			set { SetValue(ValueMemberPathProperty, value); }
		}

		public string Delimiter
		{
			get { return (string)GetValue(DelimiterProperty); }
			set { SetValue(DelimiterProperty, value); }
		}

		public string SelectedValue
		{
			get { return (string)GetValue(SelectedValueProperty); }
			set { SetValue(SelectedValueProperty, value); }
		}

		public bool IsDropDownOpen
		{
			get { return (bool)GetValue(IsDropDownOpenProperty); }
			set { SetValue(IsDropDownOpenProperty, value); }
		}

		protected override bool IsItemItsOwnContainerOverride(object item)
		{
			return item is CheckBox;
		}

		protected override DependencyObject GetContainerForItemOverride()
		{
			return new CheckBox();
		}

		protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
		{
			base.PrepareContainerForItemOverride(element, item);
			var box = (CheckBox)element;
			_syncing = true;
			box.IsChecked = SelectedValues().Contains(ValueOf(item));
			_syncing = false;
			box.Checked += ItemCheckChanged;
			box.Unchecked += ItemCheckChanged;
		}

		protected override void ClearContainerForItemOverride(DependencyObject element, object item)
		{
			var box = (CheckBox)element;
			box.Checked -= ItemCheckChanged;
			box.Unchecked -= ItemCheckChanged;
			base.ClearContainerForItemOverride(element, item);
		}

		private void ItemCheckChanged(object sender, RoutedEventArgs e)
		{
			if (_syncing)
				return;
			var box = (CheckBox)sender;
			var value = ValueOf(ItemContainerGenerator.ItemFromContainer(box));
			if (value == null)
				return;
			var values = SelectedValues();
			values.Remove(value);
			if (box.IsChecked == true)
				values.Add(value);
			_syncing = true;
			SetCurrentValue(SelectedValueProperty, string.Join(Delimiter, values));
			_syncing = false;
		}

		private static void OnSelectedValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			var combo = (CheckComboBox)d;
			if (combo._syncing)
				return;
			var values = combo.SelectedValues();
			combo._syncing = true;
			foreach (var item in combo.Items)
			{
				if (combo.ItemContainerGenerator.ContainerFromItem(item) is CheckBox box)
					box.IsChecked = values.Contains(combo.ValueOf(item));
			}
			combo._syncing = false;
		}

		private List<string> SelectedValues()
		{
			if (string.IsNullOrEmpty(SelectedValue) || string.IsNullOrEmpty(Delimiter))
				return new List<string>();
			return SelectedValue.Split(new[] { Delimiter }, StringSplitOptions.RemoveEmptyEntries).Select(v => v.Trim()).ToList();
		}

		private string ValueOf(object item)
		{
			if (item == null || string.IsNullOrEmpty(ValueMemberPath))
				return item?.ToString();
			var property = TypeDescriptor.GetProperties(item)[ValueMemberPath];
			return property?.GetValue(item)?.ToString();
		}
	}
}
