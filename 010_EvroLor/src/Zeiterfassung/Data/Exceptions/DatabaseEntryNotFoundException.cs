using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Derives directly from Exception, so handlers for LoginException do not catch it. Being
	/// [Serializable], it can cross serialization boundaries.
	/// </summary>
	[Serializable]
	public class DatabaseEntryNotFoundException : Exception
	{
		public DatabaseEntryNotFoundException()
		{
		}

		public DatabaseEntryNotFoundException(string message) : base(message)
		{
		}

		public DatabaseEntryNotFoundException(string message, Exception inner) : base(message, inner)
		{
		}

		// A constructor is needed for serialization when an
		// exception propagates from a remoting server to the client. 
		protected DatabaseEntryNotFoundException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
