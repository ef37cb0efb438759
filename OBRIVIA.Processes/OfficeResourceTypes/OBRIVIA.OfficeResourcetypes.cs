/*
 * Data holders for the request side of a batch call: a batch body wraps a list of requests, and
 * each request carries an id, a url, a method, a typed body and headers that hold a content type.
 * The contact and event request types match field for field and differ only in whether the body is
 * a Contact or an OfficeEvent. Every type is marked serializable, and each property is a plain get
 * and set over its own private field.
 */
using System;
using System.Collections.Generic;


namespace OBRIVIA.OfficeResourceTypes
{
	#region Request side of batch call

	[System.Serializable]
	public class requestBatchContactBody
	{
		/// <summary>
		/// Stays null until a list is assigned, because nothing initializes it.
		/// </summary>
		public List<OfficeRequestContact> requests;
	}

	[System.Serializable]
	public class OfficeRequestContact
	{
		private string _id;
		private string _url;
		private string _method;
		private Contact _body;
		private OfficeHeader _headers;

		public string id
		{
			get { return _id; }
			set { _id = value; }
		}
		public string url
		{
			get { return _url; }
			set { _url = value; }
		}
		public string method
		{
			get { return _method; }
			set { _method = value; }
		}
		public Contact body
		{
			get { return _body; }
			set { _body = value; }
		}
		public OfficeHeader headers
		{
			get { return _headers; }
			set { _headers = value; }
		}
	}

	[System.Serializable]
	public class requestBatchEventBody
	{
		/// <summary>
		/// Holds the event requests of one batch and, like the contact list, starts out null.
		/// </summary>
		public List<OfficeRequestEvent> requests;
	}

	[System.Serializable]
	public class OfficeRequestEvent
	{
		private string _id;
		private string _url;
		private string _method;
		private OfficeEvent _body;
		private OfficeHeader _headers;

		public string id
		{
			get { return _id; }
			set { _id = value; }
		}
		public string url
		{
			get { return _url; }
			set { _url = value; }
		}
		public string method
		{
			get { return _method; }
			set { _method = value; }
		}
		public OfficeEvent body
		{
			get { return _body; }
			set { _body = value; }
		}
		public OfficeHeader headers
		{
			get { return _headers; }
			set { _headers = value; }
		}
	}

	[System.Serializable]
	public class OfficeHeader
	{
		private string _ContentType;

		public string ContentType
		{
			get { return _ContentType; }
			set { _ContentType = value; }
		}
	}

	#endregion
}
