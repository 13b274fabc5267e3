using System;
using System.Resources;
using System.Reflection;

namespace JALLEVIO.BRARALIX.Common
{
    /// <summary>
    /// Gets string resources according to current culture (e.g. UI language)
    /// </summary>
    public class Resources
    {
        private static ResourceManager manager;

        static Resources()
        {
            // IgnoreCase makes lookups match resource names regardless of case.
            manager = new ResourceManager("JALLEVIO.BRARALIX.Common.Res.res", typeof(Resources).Assembly);
            manager.IgnoreCase = true;
        }

        /// <summary>
        /// Retrieves specified string resource.
        /// </summary>
        /// <param name="name">Name of a resource</param>
        /// <returns>A resource localized for the given culture</returns>
        public static string GetString(string name)
        {
            return manager.GetString(name);
        }

        public static string GetCountryString(string name, string countryCode)
        {
            // Uses the culture found for the country code instead of the current UI culture.
            return manager.GetString(name, CommonFunctions.FindCultureInfo(countryCode));
        }

        /// <summary>
        /// Retrieves specified string resource. special characters can be represented.
        /// </summary>
        /// <param name="name">Name of a resource</param>
        /// <param name="specialChars">True ak sa rozoznavaju specialne znacky</param>
        /// <returns>A resource localized for the given culture</returns>
        public static string GetString(string name, bool specialChars)
        {
            if (specialChars)
            {
                // Turns the two characters backslash-n stored in the resource into a real newline.
                // A missing resource gives null, and Replace then throws.
                return manager.GetString(name).Replace(@"\n", "\n");
            }
            else
            {
                return manager.GetString(name);
            }
        }

        /// <summary>
        /// Retrieves specified string resource and format it if format was specified.
        /// </summary>
        /// <param name="name">Name of a resource</param>
        /// <param name="args">Array of parameters for format</param>
        /// <returns>A formated resource localized for the given culture</returns>
        public static string GetStringFormat(string name, params object[] args)
        {
            return GetStringFormat(name, false, args);
        }

        /// <summary>
        /// Retrieves specified string resource and format it if format was specified.
        /// </summary>
        /// <param name="name">Name of a resource</param>
        /// <param name="specialChars">True ak sa rozoznavaju specialne znacky</param>
        /// <param name="args">Array of parameters for format</param>
        /// <returns>A formated resource localized for the given culture</returns>
        public static string GetStringFormat(string name, bool specialChars, params object[] args)
        {
            string resourceString = GetString(name, specialChars);
            // A missing resource throws here because the format string is null. Braces in resource
            // text must be doubled to appear literally.
            return String.Format(resourceString, args);
        }
    }
}
