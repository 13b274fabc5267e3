/*
 * Carries an error code, location and message as one serializable object, starting as NO_ERROR
 * with empty strings. The properties are read-only, so the state changes only through the two fill
 * methods. An exception sets EXCEPTION, takes its stack trace as the location and copies its
 * message. This happens either on an existing instance or through GetFromException, which builds a
 * new one. ErrorReportFill instead records plain text under ERROR_PREVENTION and takes the
 * location from a calling method name found by reflection.
 */
using System;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    [Serializable]
    public class ErrorStatus
    {

        RemoteErrorCode m_iErrorCode;
        string m_sErrorLocation;
        string m_sErrorMessage;

        public RemoteErrorCode Code
        {
            get
            {
                return this.m_iErrorCode;
            }
        }

        public string Location
        {
            get
            {
                return this.m_sErrorLocation;
            }
        }

        public string Message
        {
            get
            {
                return this.m_sErrorMessage;
            }
        }

        public ErrorStatus() : base()
        {
            this.m_iErrorCode = RemoteErrorCode.NO_ERROR;
            this.m_sErrorLocation = string.Empty;
            this.m_sErrorMessage = string.Empty;
        }

        public void ExceptionReportFill(System.Exception ex)
        {
            this.m_iErrorCode = RemoteErrorCode.EXCEPTION;
            // StackTrace is null for an exception that was never thrown, so Location can be null
            // after this call.
            this.m_sErrorLocation = ex.StackTrace;
            this.m_sErrorMessage = ex.Message;
        }

        public void ErrorReportFill(string sErrorText)
        {
            int callingStackDepth = 2;
            
            this.m_iErrorCode = RemoteErrorCode.ERROR_PREVENTION;
            this.m_sErrorMessage = sErrorText;
            this.m_sErrorLocation = JALLEVIO.Common.Max.Reflection.GetCallingMethodName(callingStackDepth);
        }

        public static ErrorStatus GetFromException(System.Exception ex)
        {
            ErrorStatus errStatus = new ErrorStatus();

            errStatus.ExceptionReportFill(ex);
            return errStatus;
        }
    }
}
