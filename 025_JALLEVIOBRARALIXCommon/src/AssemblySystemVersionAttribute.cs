using System;

namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Holds the version information attached to an application.
	/// </summary>
	public class AssemblySystemVersionAttribute : Attribute
	{
		/// <summary>
		/// Holds the version text given to the attribute, without checking it.
		/// </summary>
		private string version;

		public AssemblySystemVersionAttribute(string version)
		{
			this.version = version;
		}

		public string Version
		{
			get
			{
				return this.version;
			}
		}
	}
}
