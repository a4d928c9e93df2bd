/*
 * Supplies a system-level error type built only from forwarding constructors. The key, any inner
 * exception with its message, and up to three parameters all end up in the inherited ExceptionData
 * dictionary. Only the overloads with an inner exception set Message and InnerException.
 */
using EvroLor.Common.Core;
using System;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	/// <summary>
	/// Inside this namespace the plain name means this class, not System.SystemException, and it
	/// derives from EvrolorException.
	/// </summary>
	public class SystemException : EvrolorException
	{
		public SystemException(string key, Exception exception)
			: base(key, exception)
		{
		}

		public SystemException(string key, Exception exception, string param1)
			: base(key, exception, param1)
		{
		}

		public SystemException(string key, Exception exception, string param1, string param2)
			: base(key, exception, param1, param2)
		{
		}

		public SystemException(string key, Exception exception, string param1, string param2, string param3)
			: base(key, exception, param1, param2, param3)
		{
		}

		/// <summary>
		/// Unlike the inner-exception overloads, this path stores the key under ERROR_KEY even when
		/// it is null.
		/// </summary>
		public SystemException(string key)
			: base(key)
		{
		}

		public SystemException(string key, string param1)
			: base(key, param1)
		{
		}

		public SystemException(string key, string param1, string param2)
			: base(key, param1, param2)
		{
		}

		public SystemException(string key, string param1, string param2, string param3)
			: base(key, param1, param2, param3)
		{
		}
	}
}
