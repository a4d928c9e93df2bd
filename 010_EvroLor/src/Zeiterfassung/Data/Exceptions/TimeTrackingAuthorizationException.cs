using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Derives directly from Exception, so handlers for LoginException do not catch it. Being
	/// [Serializable], it can cross serialization boundaries.
	/// </summary>
	[Serializable]
	public class TimeTrackingAuthorizationException : Exception
	{
		public TimeTrackingAuthorizationException()
		{
		}

		public TimeTrackingAuthorizationException(string message) : base(message)
		{
		}

		public TimeTrackingAuthorizationException(string message, Exception inner) : base(message, inner)
		{
		}

		// A constructor is needed for serialization when an
		// exception propagates from a remoting server to the client. 
		protected TimeTrackingAuthorizationException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
