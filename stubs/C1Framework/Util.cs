// Stand-in for the maker's utility and licensing code (C1.Util, C1.Util.Licensing, C1.Util.Localization)
// and for the obfuscator's marker attribute (SmartAssembly.Attributes), not available here: written from the calls of part 003 only.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;

namespace C1.Util
{
    /// <summary>Win32 interop types.</summary>
    public static class Win32
    {
        /// <summary>The Win32 POINT structure.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct POINT
        {
            public int x;
            public int y;

            public POINT(Point p)
            {
                x = p.X;
                y = p.Y;
            }
        }
    }
}

namespace C1.Util.Licensing
{
    /// <summary>
    /// The licence check of the controls. No licence can be had here, so the check always refuses:
    /// there is no key, setting or bypass.
    /// </summary>
    public static class ProviderInfo
    {
        /// <summary>Validates the licence of a component: always throws LicenseException.</summary>
        public static void Validate(Type type, object instance)
        {
            throw new LicenseException(type, instance, "No valid licence is available for " + type.FullName + ".");
        }
    }
}

namespace C1.Util.Localization
{
    // The namespace is imported by some files of part 003; nothing of it is used.
    internal static class LocalizationNamespace
    {
    }
}

namespace SmartAssembly.Attributes
{
    /// <summary>Marks a type whose name an obfuscator must keep; it has no effect at run time.</summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Interface | AttributeTargets.Enum)]
    public sealed class DoNotObfuscateTypeAttribute : Attribute
    {
    }
}
