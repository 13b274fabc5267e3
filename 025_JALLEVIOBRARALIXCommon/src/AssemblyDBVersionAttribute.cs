using System;
using System.Windows.Forms;

namespace JALLEVIO.BRARALIX.Common
{
    /// <summary>
    /// This class represents attribute which stores application DB version.
    /// </summary>
    public class AssemblyDBVersionAttribute : Attribute
    {
        /// <summary>
        /// Read through the Version property; the assembly sets it to the database version it
        /// expects.
        /// </summary>
        private string version;

        public AssemblyDBVersionAttribute(string version)
            : base()
        {
            this.version = version;
        }

        public string Version
        {
            get { return version; }
        }
    }
}
