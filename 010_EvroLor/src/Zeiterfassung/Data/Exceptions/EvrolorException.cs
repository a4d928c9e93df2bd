/*
 * Base for errors that carry a lookup key instead of a finished message. Each constructor fills
 * ExceptionData with the key, the original exception and its message when there is one, and then
 * up to three parameters, each under a fixed GlobalConstants name. Code that later renders the
 * error can read these entries by name. Subclasses such as the application and system exceptions
 * only choose one of these overloads.
 */
using System;
using System.Collections.Generic;
using System.Resources;
using System.Runtime.CompilerServices;

namespace Evrolor.Zeiterfassung.Data.Exceptions
{
	public abstract class EvrolorException : System.Exception
	{
		/// <summary>
		/// This dictionary is separate from System.Exception.Data. Assigning ExceptionData replaces
		/// the whole dictionary, which drops every entry the constructor added.
		/// </summary>
		private Dictionary<string, Object> _exceptionData = new Dictionary<string, object>();
		public Dictionary<string, Object> ExceptionData
		{
			get { return _exceptionData; }
			set { _exceptionData = value; }
		}

		/// <summary>
		/// The base call reads exception.Message before this body runs, so a null exception throws
		/// NullReferenceException. A null key is simply left out of the dictionary.
		/// </summary>
		public EvrolorException(string key, Exception exception)
			: base(exception.Message, exception)
		{
			if (key != null)
			{
				ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			}
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG, exception);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG_MSG, exception.Message);
		}

		/// <summary>
		/// Parameters are stored as given, so a null param1 becomes a null value under
		/// ERROR_PARAM_1 rather than a missing entry.
		/// </summary>
		public EvrolorException(string key, Exception exception, string param1)
			: base(exception.Message, exception)
		{
			if (key != null)
			{
				ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			}
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG, exception);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG_MSG, exception.Message);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_1, param1);
		}
		public EvrolorException(string key, Exception exception, string param1, string param2)
			: base(exception.Message, exception)
		{
			if (key != null)
			{
				ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			}
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG, exception);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG_MSG, exception.Message);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_1, param1);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_2, param2);
		}

		public EvrolorException(string key, Exception exception, string param1, string param2, string param3)
			: base(exception.Message, exception)
		{
			if (key != null)
			{
				ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			}
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG, exception);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_ORG_MSG, exception.Message);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_1, param1);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_2, param2);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_3, param3);
		}

		/// <summary>
		/// No inner exception is involved here. Message stays the framework default, and the key is
		/// added even when it is null.
		/// </summary>
		public EvrolorException(string key)
		{
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
		}

		public EvrolorException(string key, string param1)
		{
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_1, param1);
		}

		public EvrolorException(string key, string param1, string param2)
		{
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_1, param1);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_2, param2);
		}

		public EvrolorException(string key, string param1, string param2, string param3)
		{
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_KEY, key);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_1, param1);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_2, param2);
			ExceptionData.Add(EvroLor.Common.Core.GlobalConstants.ERROR_PARAM_3, param3);
		}
	}
}
