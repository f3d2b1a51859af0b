/*
 * An exception that pairs an HTTP status code with response content, which becomes the exception's
 * Message.
 */
using System;
using System.Net;

namespace DalnoFen.Portal.Exceptions
{
	public class StatusCodeHttpResponseException : Exception
	{
		public StatusCodeHttpResponseException(HttpStatusCode statusCode, string content) : base(content)
		{
			StatusCode = statusCode;
		}

		/// <summary>
		/// Set only by the constructor; there is no public setter.
		/// </summary>
		public HttpStatusCode StatusCode { get; private set; }
	}
}
