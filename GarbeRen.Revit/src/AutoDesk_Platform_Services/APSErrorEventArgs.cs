using System;
using System.Net;

namespace GarbeRen.Revit.AutoDesk_Platform_Services;

public class APSErrorEventArgs : EventArgs
{
	private string? _ErrorMessage;

	private HttpStatusCode _StatusCode;

	public string? ErrorMessage
	{
		get
		{
			return _ErrorMessage;
		}
		set
		{
			_ErrorMessage = value;
		}
	}

	public HttpStatusCode StatusCode
	{
		get
		{
			return _StatusCode;
		}
		set
		{
			_StatusCode = value;
		}
	}

	/// <summary>
	/// Only the status code is required; ErrorMessage stays null until a caller sets it.
	/// </summary>
	public APSErrorEventArgs(HttpStatusCode code)
	{
		StatusCode = code;
	}
}
