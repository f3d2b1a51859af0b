/*
 * Holds four report strings (customer name, creator name, creator email, author) and calls
 * OnPropertyChanged with the property name whenever one actually changes. Each setter compares
 * with ordinal equality and returns early on an equal value, so assigning the same text or null
 * over null raises nothing, while a change in case alone, such as "abc" to "ABC", does notify.
 */
using System;
using DalnoFen.Interfaces.Portal;
using Newtonsoft.Json;

namespace DalnoFen.Models.Portal
{
	public class ReportData : NotifyBase, IReportData
	{
		private string customerName;
		private string creatorName;
		private string creatorEmail;
		private string author;

		public string CustomerName
		{
			get => customerName;
			set
			{
				if (string.Equals(customerName, value, StringComparison.Ordinal))
				{
					return;
				}
				customerName = value;
				OnPropertyChanged(nameof(CustomerName));
			}
		}

		public string CreatorName
		{
			get => creatorName;
			set
			{
				if (string.Equals(creatorName, value, StringComparison.Ordinal))
				{
					return;
				}
				creatorName = value;
				OnPropertyChanged(nameof(CreatorName));
			}
		}

		public string CreatorEmail
		{
			get => creatorEmail;
			set
			{
				if (string.Equals(creatorEmail, value, StringComparison.Ordinal))
				{
					return;
				}
				creatorEmail = value;
				OnPropertyChanged(nameof(CreatorEmail));
			}
		}

		public string Author
		{
			get => author;
			set
			{
				if (string.Equals(author, value, StringComparison.Ordinal))
				{
					return;
				}
				author = value;
				OnPropertyChanged(nameof(Author));
			}
		}
	}
}
