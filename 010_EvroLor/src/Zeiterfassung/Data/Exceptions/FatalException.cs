using EvroLor.Common.Core;
using System;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Keeps its key and parameters in EvrolorException.ExceptionData. Constructors with an inner
	/// exception take that exception's message; the others keep the framework default message.
	/// </summary>
	public class FatalException : EvrolorException
	{
		public FatalException(string key, Exception exception)
			: base(key, exception)
		{
		}

		public FatalException(string key, Exception exception, string param1)
			: base(key, exception, param1)
		{
		}

		public FatalException(string key, Exception exception, string param1, string param2)
			: base(key, exception, param1, param2)
		{
		}

		public FatalException(string key, Exception exception, string param1, string param2, string param3)
			: base(key, exception, param1, param2, param3)
		{
		}

		public FatalException(string key)
			: base(key)
		{
		}

		public FatalException(string key, string param1)
			: base(key, param1)
		{
		}

		public FatalException(string key, string param1, string param2)
			: base(key, param1, param2)
		{
		}

		public FatalException(string key, string param1, string param2, string param3)
			: base(key, param1, param2, param3)
		{
		}
	}
}
