namespace EvroLor.Common.Core
{
    /// <summary>
    /// Keys under which EvrolorException stores its error key, the original exception and its parameters.
    /// </summary>
    public static class GlobalConstants
    {
        public const string ERROR_KEY = "ERROR_KEY";
        public const string ERROR_ORG = "ERROR_ORG";
        public const string ERROR_ORG_MSG = "ERROR_ORG_MSG";
        public const string ERROR_PARAM_1 = "ERROR_PARAM_1";
        public const string ERROR_PARAM_2 = "ERROR_PARAM_2";
        public const string ERROR_PARAM_3 = "ERROR_PARAM_3";
    }
}
