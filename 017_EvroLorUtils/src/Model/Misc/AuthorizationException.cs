using System;

namespace EvroLor.Utils
{
    /// <summary>Thrown when the logged-in user lacks the right for an action.</summary>
    [Serializable]
    public class AuthorizationException : Exception
    {
        public AuthorizationException()
            : base("The user is not authorised for this action.")
        {
        }
    }
}
