/*
 * Declares the three caller-info attributes that the C# compiler recognises by namespace and name,
 * so optional parameters marked with them receive the caller's member name, file path or line
 * number. Each may appear once per parameter and is not inherited.
 */
using System;
using System.Runtime.CompilerServices;
namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class CallerMemberNameAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class CallerFilePathAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class CallerLineNumberAttribute : Attribute { }
}
