/*
 * Supplies an application-level error type whose constructors do nothing themselves but forward to
 * EvrolorException. That base class stores the message key and up to three string parameters in
 * ExceptionData. Overloads that take an inner exception adopt its message; the others keep the
 * framework default.
 */
using EvroLor.Common.Core;
using System;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Inside this namespace the plain name means this class, not System.ApplicationException, and
	/// it derives from EvrolorException.
	/// </summary>
	public class ApplicationException : EvrolorException
	{
		public ApplicationException(string key, Exception exception)
			: base(key, exception)
		{
		}

		public ApplicationException(string key, Exception exception, string param1)
			: base(key, exception, param1)
		{
		}

		public ApplicationException(string key, Exception exception, string param1, string param2)
			: base(key, exception, param1, param2)
		{
		}

		public ApplicationException(string key, Exception exception, string param1, string param2, string param3)
			: base(key, exception, param1, param2, param3)
		{
		}

		/// <summary>
		/// With no inner exception the base adds the key unconditionally, so a null key is still
		/// stored under ERROR_KEY.
		/// </summary>
		public ApplicationException(string key)
			: base(key)
		{
		}

		public ApplicationException(string key, string param1)
			: base(key, param1)
		{
		}

		public ApplicationException(string key, string param1, string param2)
			: base(key, param1, param2)
		{
		}

		public ApplicationException(string key, string param1, string param2, string param3)
			: base(key, param1, param2, param3)
		{
		}
	}
}
