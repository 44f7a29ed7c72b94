// Stand-in for the obfuscator's marker attributes (PreEmptive Dotfuscator): they only mark types
// to be left unrenamed and do nothing at run time.
using System;

namespace PreEmptive.Dotfuscator.ObfuscationAttributes
{
    [AttributeUsage(AttributeTargets.All, AllowMultiple = true)]
    public sealed class ObfuscationAttribute : Attribute
    {
        public bool Exclude { get; set; }
    }
}

namespace PreEmptive.Attributes
{
    [AttributeUsage(AttributeTargets.All, AllowMultiple = true)]
    public sealed class ObfuscationAttribute : Attribute
    {
        public bool Exclude { get; set; }
    }
}
