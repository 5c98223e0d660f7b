using System;
using System.Globalization;
using System.Resources;

namespace cyrevan.wpf
{
    /// <summary>
    /// The application's strings, one .resx table per locale: Strings.resx is the neutral (en-US)
    /// table, and a table Strings.&lt;culture&gt;.resx becomes the satellite assembly from which
    /// ResolverFactory.AvailableLocales lists that culture. A key no table holds gives "".
    /// </summary>
    public static class WPFResourceService
    {
        private static readonly ResourceManager Strings =
            new ResourceManager("cyrevan.UIAStudio.wpf.Strings", typeof(WPFResourceService).Assembly);

        public static string GetLocaleString(string localeId, string key)
        {
            return Strings.GetString(key, CultureInfo.GetCultureInfo(localeId)) ?? string.Empty;
        }

        /// <summary>The string in the locale the user interface was given by ResolverFactory.</summary>
        public static string GetUIString(string key)
        {
            return GetLocaleString(cyrevan.script.common.ResolverFactory.UIInstance.LocaleId, key);
        }

        public static string FormatUIString(string key, params object[] args)
        {
            return string.Format(GetUIString(key), args);
        }
    }
}
