/*
 * Extension method that returns a new URI built from the given one with its action query parameter
 * set to action.ToString().
 */
using Evrolor.Common.Core.Zeiterfassung;
using System;
using System.Collections.Specialized;
using System.Web;

namespace Evrolor.Common.Core.Zeiterfassung.Interfaces
{
    public static class HyperlinkUtil {

        public static Uri AddAction(this Uri uri, HyperlinkAction action) {
            UriBuilder builder = new UriBuilder(uri);

            // Other query parameters are kept, and an existing action value is replaced rather
            // than added a second time.
            NameValueCollection queryParamsOld = HttpUtility.ParseQueryString(builder.Query);
            queryParamsOld["action"] = action.ToString();

            builder.Query = queryParamsOld.ToString();

            return builder.Uri;
        }

    }
}
