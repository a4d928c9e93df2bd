namespace EvroLor.Utils
{
    /// <summary>Names of global parameters (table GlobalParameter, column parameter).</summary>
    public static class ParameterNameDef
    {
        public const string LEADER_MAY_APPROVE_OWN_ENTRIES = "LEADER_MAY_APPROVE_OWN_ENTRIES";
        public const string DEPUTY_MUST_APPROVE = "DEPUTY_MUST_APPROVE";
        public const string PERMISSION_INHERITANCE = "PERMISSION_INHERITANCE";
    }
}
