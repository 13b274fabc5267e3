using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common
{
	public class AssemblySettings
	{
		/// <summary>
		/// Caches for the lazily read properties; null marks a value that has not been looked up
		/// yet.
		/// </summary>
		static string assemblyTitle;
		static string assemblyVersion;
		static string assemblyDescription;
		static string assemblyProduct;
		static string assemblyCopyright;
		static string assemblyCompany;
		static string assemblyConfiguration;
		static string assemblyDBVersion;
		static string assemblySystemVersion;

		public static string AssemblyTitle
		{
			get
			{
				// The first AssemblyTitleAttribute is used only if its text is non-empty.
				// Otherwise, including when the attribute is absent, the entry assembly's file
				// name without extension is used, so a title of "" on an assembly loaded from
				// App.exe yields "App".
				if (assemblyTitle == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyTitleAttribute), false);
					if (attributes.Length > 0)
					{
						AssemblyTitleAttribute titleAttribute = (AssemblyTitleAttribute)attributes[0];
						if (titleAttribute.Title != "")
						{
							assemblyTitle = titleAttribute.Title;
						}
					}
					if (assemblyTitle == null)
					{
						// CodeBase is a URI string, but Path.GetFileNameWithoutExtension still
						// takes the part after the last slash and drops the extension.
						assemblyTitle = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().CodeBase);
					}
				}
				return assemblyTitle;
			}
		}


		public static string AssemblyVersion
		{
			get
			{
				if (assemblyVersion == null)
				{
					// Full four-part version from the assembly name, e.g. 1.2.0.0.
					assemblyVersion = Assembly.GetEntryAssembly().GetName().Version.ToString();
				}
				return assemblyVersion;
			}
		}


		public static string AssemblyDescription
		{
			get
			{
				if (assemblyDescription == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyDescriptionAttribute), false);
					if (attributes.Length == 0)
					{
						assemblyDescription = string.Empty;
					}
					else
					{
						assemblyDescription = ((AssemblyDescriptionAttribute)attributes[0]).Description;
					}
				}
				return assemblyDescription;
			}
		}


		public static string AssemblySystemVersion
		{
			get
			{
				if (assemblySystemVersion == null)
				{
					// Reads the Version property of the custom AssemblySystemVersionAttribute; an
					// absent attribute gives an empty string.
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblySystemVersionAttribute), false);
					if (attributes.Length == 0)
					{
						assemblySystemVersion = string.Empty;
					}
					else
					{
						assemblySystemVersion = ((AssemblySystemVersionAttribute)attributes[0]).Version;
					}
				}
				return assemblySystemVersion;
			}
		}


		public static string AssemblyDBVersion
		{
			get
			{
				if (assemblyDBVersion == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyDBVersionAttribute), false);
					if (attributes.Length == 0)
					{
						assemblyDBVersion = string.Empty;
					}
					else
					{
						assemblyDBVersion = ((AssemblyDBVersionAttribute)attributes[0]).Version;
					}
				}
				return assemblyDBVersion;
			}
		}


		public static string GetAssemblyComponentVersionString(int maxComponentNameLength)
		{
			ArrayList lines = new ArrayList();

			AssemblyName[] assemblyRefs = Assembly.GetEntryAssembly().GetReferencedAssemblies();
			foreach(AssemblyName assemblyRef in assemblyRefs)
			{
				lines.Add(string.Format("{0}{1}{2}",
					assemblyRef.Name,
					(maxComponentNameLength > assemblyRef.Name.Length)?
					new string(' ', maxComponentNameLength - assemblyRef.Name.Length) :
					" ",
					assemblyRef.Version.ToString()));
			}
			// ArrayList.Sort uses the default comparer, so lines are ordered by their full text,
			// which starts with the assembly name.
			lines.Sort();

			StringBuilder toret = new StringBuilder();
			foreach(string line in lines)
			{
				toret.Append(line).AppendLine();
			}

			return toret.ToString();
		}


		public static string AssemblyProduct
		{
			get
			{
				if (assemblyProduct == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyProductAttribute), false);
					if (attributes.Length == 0)
					{
						assemblyProduct = string.Empty;
					}
					else
					{
						assemblyProduct = ((AssemblyProductAttribute)attributes[0]).Product;
					}
				}
				return assemblyProduct;
			}
		}


		public static string AssemblyCopyright
		{
			get
			{
				if (assemblyCopyright == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyCopyrightAttribute), false);
					if (attributes.Length == 0)
					{
						assemblyCopyright = string.Empty;
					}
					else
					{
						assemblyCopyright = ((AssemblyCopyrightAttribute)attributes[0]).Copyright;
					}
				}
				return assemblyCopyright;
			}
		}


		public static string AssemblyCompany
		{
			get
			{
				if (assemblyCompany == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyCompanyAttribute), false);
					if (attributes.Length == 0)
					{
						assemblyCompany = string.Empty;
					}
					else
					{
						assemblyCompany = ((AssemblyCompanyAttribute)attributes[0]).Company;
					}
				}
				return assemblyCompany;
			}
		}


		public static DateTime AssemblyDate
		{
			get
			{
				// Not cached: the last write time of the entry assembly file is read from disk, in
				// local time, on each access.
				return File.GetLastWriteTime(Assembly.GetEntryAssembly().Location);
			}
		}


		public static string AssemblyConfiguration
		{
			get
			{
				if (assemblyConfiguration == null)
				{
					object[] attributes = Assembly.GetEntryAssembly().GetCustomAttributes(typeof(AssemblyConfigurationAttribute), false);
					if (attributes.Length == 0)
					{
						assemblyConfiguration = string.Empty;
					}
					else
					{
						assemblyConfiguration = ((AssemblyConfigurationAttribute)attributes[0]).Configuration;
					}
				}
				return assemblyConfiguration;
			}
		}
	}
}
