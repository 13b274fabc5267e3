/*
 * Exposes COM methods that encode and decode a password with TwoWayCoding, using the same KEY
 * value as the CMS and SMS classes.
 */
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using JALLEVIO.Security.Cryptography;

namespace JALLEVIO.CMS_SMS_COMobjects
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("f6bcf28c-d89d-420d-8d0b-ca10632033d1")]
    [ComClass(Password.ClassId, Password.InterfaceId, Password.EventsId)]
    public class Password : Password._Password
    {
        #region COM GUIDs
        public const string ClassId = "f6bcf28c-d89d-420d-8d0b-ca10632033d1";
        public const string InterfaceId = "23d32179-83ea-4aba-850b-d0c6ff0752c7";
        public const string EventsId = "b8b8662c-7efe-40b5-85ab-638c2ec39bf6";
        #endregion
        private const int KEY = 9489;

        public string Encryption(string password, int length = 0)
        {
            // A length of 0, the default, becomes 30: Encryption("x") calls EncodeW("x", KEY, 30),
            // while Encryption("x", 12) passes 12.
            if (length == 0)
            {
                return TwoWayCoding.EncodeW(password, KEY, 30);
            }
            else
            {
                return TwoWayCoding.EncodeW(password, KEY, length);
            }
        }

        public string Decryption(string encryptedPassword)
        {
            // Decodes with the same KEY that Encryption uses; no length argument is passed here.
            return TwoWayCoding.DecodeW(encryptedPassword, KEY);
        }

        [Guid("23d32179-83ea-4aba-850b-d0c6ff0752c7")]
        [ComVisible(true)]
        public interface _Password
        {
            [DispId(1)]
            string Encryption(string password, int length = 0);
            [DispId(2)]
            string Decryption(string encryptedPassword);
        }
    }
}
