using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Base of the login failures below. Catching it also catches the unknown user, unknown NTSID,
	/// wrong password and wrong ISO card cases.
	/// </summary>
	[Serializable]
	public class LoginException : Exception
	{
		public LoginException()
		{
		}

		public LoginException(string message) : base(message)
		{
		}

		public LoginException(string message, Exception inner) : base(message, inner)
		{
		}

		// A constructor is needed for serialization when an
		// exception propagates from a remoting server to the client. 
		protected LoginException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
