/*
 * Packages a table number, a DataTable and a company ID behind the read-only iDBUpdateContainer
 * view, and is marked Serializable. The constructor accepts only the table numbers 0 to 7 allowed
 * by DBTableType.ValueIsValid and throws ArgumentException for any other value. The DataTable and
 * company ID are stored exactly as given, null included. The p-prefixed fields stay public and
 * writable, so the values can change after construction.
 */
using System;
using System.Data;

using JALLEVIO.CYLEBEX.Enums_Structures;
using Microsoft.VisualBasic;
using JALLEVIO.Common.Max;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    [Serializable]
    public class clsUpdateContainer : iDBUpdateContainer
    {
        public int pDataType;
        public System.Data.DataTable pTableToUpdate;
        public string pCompanyID;

        const string EXCEPTION_WRONGDATATYPE = "Wrong table type";

        public clsUpdateContainer(int dt, System.Data.DataTable dtUpdate, string CompanyID)
        {
            if (!DBTableType.ValueIsValid(dt))
            {
                throw new ArgumentException(EXCEPTION_WRONGDATATYPE);
            }
            this.pDataType = dt;
            this.pTableToUpdate = dtUpdate;
            this.pCompanyID = CompanyID;
        }

        public string CompanyID
        {
            get
            {
                return this.pCompanyID;
            }
        }

        public int DataType
        {
            get
            {
                return this.pDataType;
            }
        }

        public System.Data.DataTable TableToUpdate
        {
            get
            {
                return this.pTableToUpdate;
            }
        }
    }
}
