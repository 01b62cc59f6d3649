/*
 * Declares three empty attributes that may only be applied to parameters, once each and without
 * inheritance, under the names the C# compiler uses for caller-information arguments.
 */
using System;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class CallerMemberNameAttribute : Attribute
    {
        public CallerMemberNameAttribute() { }
    }
    [AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class CallerFilePathAttribute : Attribute
    {
        public CallerFilePathAttribute() { }
    }
    [AttributeUsage(AttributeTargets.Parameter, AllowMultiple = false, Inherited = false)]
    public class CallerLineNumberAttribute : Attribute
    {
        public CallerLineNumberAttribute() { }
    }
}
