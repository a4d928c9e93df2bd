using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Derives directly from Exception, so handlers for LoginException do not catch it.
	/// </summary>
	[Serializable]
	public class TimeTrackingStateException : Exception
	{
		public TimeTrackingStateException()
		{
		}

		public TimeTrackingStateException(string message) : base(message)
		{
		}

		public TimeTrackingStateException(string message, Exception inner) : base(message, inner)
		{
		}

		// A constructor is needed for serialization when an
		// exception propagates from a remoting server to the client. 
		protected TimeTrackingStateException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
