/*
 * Adds a Uri extension that sets the "action" query parameter and keeps every other query
 * parameter.
 */
using System;
using System.Web;

namespace Evrolor.Zeiterfassung.Data.Interfaces
{
	public static class HyperlinkUtil
	{
		public static Uri AddAction(this Uri uri, HyperlinkAction action)
		{
			var uriBuilder = new UriBuilder(uri);
			var queryParams = HttpUtility.ParseQueryString(uriBuilder.Query);
			// Assigning by name replaces an existing action value instead of adding a second one.
			// The text stored is action.ToString().
			queryParams["action"] = action.ToString();
			uriBuilder.Query = queryParams.ToString();
			return uriBuilder.Uri;
		}
	}
}
