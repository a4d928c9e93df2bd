using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Derives from LoginException, so a handler for this type must come before one for
	/// LoginException.
	/// </summary>
	[Serializable]
	public class UnknownUserException : LoginException
	{
		public UnknownUserException()
		{
		}

		public UnknownUserException(string message) : base(message)
		{
		}

		public UnknownUserException(string message, Exception inner) : base(message, inner)
		{
		}

		// A constructor is needed for serialization when an
		// exception propagates from a remoting server to the client. 
		protected UnknownUserException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
