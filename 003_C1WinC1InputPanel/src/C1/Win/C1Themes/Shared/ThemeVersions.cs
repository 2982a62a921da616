/*
 * Keeps theme format and assembly versions as constants and pairs each format with its assembly
 * version in one space-separated string. It also parses the format versions into Version objects,
 * so they can be compared.
 */
using System;

namespace C1.Win.C1Themes.Shared
{
    /// <summary>
    /// Class that describes all versions (both assembly and formats) for controls.
    /// </summary>
    internal static class ThemeVersions
    {
        #region version strings
        /// <summary>
        /// Version prefix. This prefix is prepended to every assembly version string.
        /// </summary>
        internal const string c_PlatformVersionPrefix = "4.0";

        internal const string c_InitialFormatVersion = "1.0";
        internal const string c_InitialAssemblyVersion = c_PlatformVersionPrefix + ".20133.12";
        /// <summary>
        /// For example, this evaluates to "1.0 4.0.20133.12".
        /// </summary>
        internal const string c_Initial = c_InitialFormatVersion + " " + c_InitialAssemblyVersion;

        internal const string c_NewBackgroundsFormatVersion = "1.1";
        internal const string c_NewBackgroundsAssemblyVersion = c_PlatformVersionPrefix + ".20141.20";
        internal const string c_NewBackgrounds = c_NewBackgroundsFormatVersion + " " + c_NewBackgroundsAssemblyVersion;


        internal const string c_NewRibbonFormatVersion = "1.1.1";
        internal const string c_NewRibbonAssemblyVersion = c_PlatformVersionPrefix + ".20141.30";
        internal const string c_NewRibbon = c_NewRibbonFormatVersion + " " + c_NewRibbonAssemblyVersion;

        #endregion

        #region version objects
        internal static readonly Version InitialFormatVersion = new Version(c_InitialFormatVersion);
        /// <summary>
        /// ThemeBrushHelper compares a proxy's FormatVersion against this value; anything lower
        /// takes the old brush-loading path.
        /// </summary>
        internal static readonly Version NewBackgroundsFormatVersion = new Version(c_NewBackgroundsFormatVersion);
        internal static readonly Version NewRibbonFormatVersion = new Version(c_NewRibbonFormatVersion);
        #endregion
    }
}
