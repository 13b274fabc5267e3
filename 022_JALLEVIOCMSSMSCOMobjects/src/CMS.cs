/*
 * Exposes COM-callable entry points that open the CMS update, clock-collection and MCA windows.
 * Every entry point roots per-user files in the AppData\CMS\ folder built by the constructor, and
 * strips the Provider section from incoming connection strings before passing them on. The update
 * and MCA windows are held in fields between calls: MCA_Create must run before MCA_Show, and the
 * Close methods act only on whatever a field still holds. Errors are reported to the user through
 * message boxes instead of being thrown back to the COM caller.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using JALLEVIO.CYLEBEX.CMSclient;
using JALLEVIO.CYLEBEX.MCA;
using JALLEVIO.Common.Max;
using JALLEVIO.Security.Cryptography;

namespace JALLEVIO.CMS_SMS_COMobjects
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("6169d494-9e3a-4a61-9d8c-c7b5b389858b")]
    [ComClass(CMS.ClassId, CMS.InterfaceId, CMS.EventsId)]
    public class CMS : CMS._CMS
    {
        #region COM GUIDs
        /// <summary>
        /// These three GUIDs must stay equal to the Guid attributes on the class and on _CMS;
        /// changing any of them changes the COM identity that registered clients bind to.
        /// </summary>
        public const string ClassId = "6169d494-9e3a-4a61-9d8c-c7b5b389858b";
        public const string InterfaceId = "ba263f56-becd-4327-828d-8ff33ff485bd";
        public const string EventsId = "77b9d9ca-bc5e-4f39-96f1-d689121594ac";
        #endregion
        private string UserConfigFile;

        public CMS()
        {
            // Ends with a backslash so later code can append names directly, giving for example
            // ...\CMS\tempValues.
            UserConfigFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\CMS\\";
        }

        /// <summary>
        /// Set only during CMSupdate_Show and cleared at its end, so CMSupdate_Close can reach the
        /// updater only while a Show call is still running.
        /// </summary>
        private StartCMSUpdate cmsUpdater;
        public void CMSupdate_Show(string conStr, string departs, string sTerminalsIDs, int UserID)
        {
            try
            {
                // Removes the Provider keyword so only the remaining connection settings reach
                // StartCMSUpdate.
                conStr = Sql.RemoveConnStrSubSection(conStr, "Provider");
                cmsUpdater = new StartCMSUpdate(UserConfigFile);
                cmsUpdater.ShowPrg();
                StartCMSUpdate.SetSelectedLanguage();
                cmsUpdater.SetPrgText();

                string val = "";
                // GetParameters reports failure as non-empty error text rather than by throwing;
                // an empty or null result means the form may be shown.
                val = cmsUpdater.GetParameters(conStr, departs, sTerminalsIDs, UserID);
                if (!string.IsNullOrEmpty(val))
                {
                    Interaction.MsgBox("Failed to get parameters from BRARALIX. Er: " + val, MsgBoxStyle.Critical, ".Net / Send data");
                }
                else
                {
                    val = "";
                    cmsUpdater.frmShow();

                    if (!string.IsNullOrEmpty(val))
                    {
                        Interaction.MsgBox("Failed send data. Er: " + val, MsgBoxStyle.Critical, ".Net / Send data");
                    }
                    else if (cmsUpdater != null)
                    {
                        cmsUpdater.StopProgressBar();
                    }
                }
            }
            catch (Exception ex)
            {
                // The normal path stops the progress display only after frmShow returns, so it is
                // stopped here on failure.
                if (cmsUpdater != null) cmsUpdater.StopProgressBar();
                Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.Critical, ".Net / Send data");
            }
            finally
            {
                try
                {
                    // The log is released whether the update succeeded or failed; a failure here
                    // gets its own message so it does not hide the earlier outcome.
                    if (cmsUpdater != null) cmsUpdater.ReleaseLog();
                }
                catch (Exception ex)
                {
                    Interaction.MsgBox("Failed to release log file. Er: " + ex.Message, MsgBoxStyle.Critical, ".Net / Send data");
                }
            }
            cmsUpdater = null;
        }

        public void CMSupdate_Close()
        {
            try
            {
                if (cmsUpdater != null)
                {
                    cmsUpdater.frmClose();
                    cmsUpdater = null;
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.Message, MsgBoxStyle.Critical, ".Net / Send data close");
            }
        }

        /// <summary>
        /// Shows the clock-collection dialog modally, then closes its log file even if showing the
        /// dialog threw.
        /// </summary>
        public void CMSgetClockings(string connectionStr, string sTerminalsIDs, int UserID)
        {
            frmSendData gt = null;
            try
            {
                string conStr = Sql.RemoveConnStrSubSection(connectionStr, "Provider");
                StartCMSUpdate.SetSelectedLanguage(UserConfigFile, true);
                gt = new frmSendData(conStr, sTerminalsIDs, UserID, UserConfigFile);
                gt.ShowDialog();
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.Critical, ".Net / Collect clockings");
            }
            finally
            {
                try
                {
                    if (gt != null) gt.CloseLogFile();
                }
                catch (Exception ex)
                {
                    Interaction.MsgBox("Failed to release log file. Er: " + ex.Message, MsgBoxStyle.Critical, ".Net / Collect clockings");
                }
            }
            gt = null;
        }

        private frmMain frmMCA;
        private string MCA_ConnectionString;
        private string MCA_DepString;
        /// <summary>
        /// Only prepares the MCA window and its Provider-free connection string; nothing is shown
        /// until MCA_Show. If construction throws, the fields keep their previous values.
        /// </summary>
        public void MCA_Create(string ConnectionString, string DepString)
        {
            try
            {
                StartCMSUpdate.SetSelectedLanguage(UserConfigFile, false);
                frmMCA = new frmMain(UserConfigFile, StartCMSUpdate.GetSelectedLanguage());
                MCA_ConnectionString = Sql.RemoveConnStrSubSection(ConnectionString, "Provider");
                MCA_DepString = DepString;
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.OkOnly, ".Net / MCA Create");
            }
        }

        /// <summary>
        /// Needs a prior MCA_Create: without it frmMCA is null and the exception ends in the error
        /// box. The form is disposed and the field cleared after the dialog closes, so each further
        /// Show needs a new Create.
        /// </summary>
        public void MCA_Show()
        {
            try
            {
                frmMCA.Start_BRARALIX(MCA_ConnectionString, MCA_DepString);
                frmMCA.ShowDialog();
                frmMCA.Close();
                frmMCA.Dispose();
                frmMCA = null;
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.OkOnly, ".Net / MCA Show");
            }
        }

        /// <summary>
        /// Releases a form from MCA_Create that was never shown; after MCA_Show the field is
        /// already null and nothing happens.
        /// </summary>
        public void MCA_Close()
        {
            try
            {
                if (frmMCA != null)
                {
                    frmMCA.Close();
                    frmMCA.Dispose();
                    frmMCA = null;
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Error: " + ex.Message, MsgBoxStyle.OkOnly, ".Net / MCA Close");
            }
        }

        private const int KEY = 9489;
        /// <summary>
        /// Overwrites tempValues\MCA.txt under the user folder with the connection string encoded
        /// by TwoWayCoding with KEY; any I/O or encoding error is swallowed.
        /// </summary>
        private void LogConnstr(string conStr)
        {
            try
            {
                string tempDir = UserConfigFile + "tempValues";
                if (!Directory.Exists(tempDir)) Directory.CreateDirectory(tempDir);
                tempDir += "\\MCA.txt";
                if (File.Exists(tempDir)) File.Delete(tempDir);
                TextWriter wrt = new StreamWriter(tempDir);
                wrt.Write(TwoWayCoding.Encode(conStr, KEY));
                wrt.Close();
            }
            catch (Exception)
            {
            }
        }

        [ComVisible(true)]
        [Guid("ba263f56-becd-4327-828d-8ff33ff485bd")]
        public interface _CMS
        {
            /// <summary>
            /// Late-bound clients call by these dispatch IDs, so each number must stay with its
            /// method when members are added or reordered.
            /// </summary>
            [DispId(1)]
            void CMSupdate_Show(string conStr, string departs, string sTerminalsIDs, int UserID);
            [DispId(2)]
            void CMSupdate_Close();
            [DispId(3)]
            void CMSgetClockings(string connectionStr, string sTerminalsIDs, int UserID);
            [DispId(4)]
            void MCA_Create(string ConnectionString, string DepString);
            [DispId(5)]
            void MCA_Show();
            [DispId(6)]
            void MCA_Close();
        }
    }
}
