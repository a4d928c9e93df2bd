/*
 * Abstract base that adds nothing to OrganisationalUnit except a protected parameterless
 * constructor, so it can only be created through a subclass.
 */
using System.Diagnostics.CodeAnalysis;
using EvroLor.Common.Core;
using EvroLor.UserManagement;

namespace EvroLor.Common
{
    public abstract class AbstractOrgUnitsVM : OrganisationalUnit
    {
        protected AbstractOrgUnitsVM()
        {
        }
    }
}
