/*
 * Holds the minimum and current theme version strings, each a format version followed by an
 * assembly version.
 */
namespace C1.Win.C1Themes
{
    [SmartAssembly.Attributes.DoNotObfuscateType]
    internal class ControlThemeVersion
    {
        public static readonly string Min = "1.1.1 4.0.20141.30";
        public static readonly string Current = "1.1 4.0.20141.30";
    }
}
