using System;

namespace JALLEVIO.BRARALIX.Common
{
    /// <summary>
    /// This class represents attribute which stores the trace level of an assembly.
    /// </summary>
    public class AssemblyTraceLevelAttribute : Attribute
    {
        private int level;

        public AssemblyTraceLevelAttribute(int level)
            : base()
        {
            this.level = level;
        }

        public int Level
        {
            get { return level; }
        }
    }
}
