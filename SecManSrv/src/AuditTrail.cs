/*
 * Writes audit-trail messages through the native UhhDLL library, only while
 * SecManProperties.AuditTrail is on. NewTransaction stores the current system time in m_ftTime,
 * and LogMessage passes that same time with every line it logs until NewTransaction runs again.
 * LogMessage opens the Uhh handle on its first call, splits the text into lines, logs each one and
 * then closes the file. LogData acts only once LogMessage has opened a handle.
 */
using System.Runtime.InteropServices;
using System.IO;
using System.Collections.Generic;

namespace SecManSrv
{
    class AuditTrail
    {
        public AuditTrail(Log objLog, SecManDb objSecManDb)
        {
            m_objLog = objLog;
            m_sSecManDbFolderPath = objSecManDb.SecManDbUjxFolderPath;
            // Zero means no Uhh handle has been opened yet, and LogMessage tests for this value.
            m_iUhhHandle = 0;
        }

        public void NewTransaction()
        {
            if (SecManProperties.AuditTrail)
            {
                // Until this runs, m_ftTime keeps its default value, and LogMessage sends that
                // value.
                AuditTrail.GetSystemTimeAsFileTime(ref m_ftTime);
            }
        }

        public void LogMessage(string sMessage)
        {
            if (SecManProperties.AuditTrail)
            { 
                if (sMessage == null || (sMessage.Length == 0))
                    return;

                if (m_iUhhHandle == 0)
                {
                    string path;
                    if (m_sSecManDbFolderPath.Length == 0)
                        path = @".\History";    // If we don't know where SecManDb.ujx is, put History in current folder
                    else
                        path = m_sSecManDbFolderPath + @"\History";    // put History in same folder as SecManDb.ujx

                    if (!System.IO.Directory.Exists(path))
                        Directory.CreateDirectory(path);
                    
                    // The handle is kept after this call, so later messages skip the folder check
                    // and the reopen.
                    m_iUhhHandle = AuditTrail.uhh_OpenUhh(path, "SecMan", "SecMan");
                }

                sMessage = "(S) " + sMessage;

                // Break the message into shorter lines of <230 characters and log each separately
                var messageParts = new List<string>();
                // Starts with one empty part, so an empty message never gets here.
                messageParts.Add("");
                int iPartIndex = 0;
                int iCharPartIndex = 1;
                for (int i = 0; i < sMessage.Length; i++)
                {
                    // The two-character sequence matched here is a backslash followed by n, not a
                    // newline character.
                    if (string.Compare(sMessage, i, "\\n", 0, 2) == 0)
                    { 
                        // Add a new part and move onto it to store the rest of the message
                        messageParts.Add("");
                        // This line plus the loop's own increment skip both characters of the
                        // backslash-n pair.
                        i++;
                        iPartIndex++;
                        iCharPartIndex = 1;
                        continue;
                    }

                    // The first part holds 229 characters, and later parts hold 230, since the
                    // character added here is not counted. For example, 500 characters with no
                    // breaks give parts of 229, 230 and 41.
                    if (iCharPartIndex == 230)
                    { 
                        // Add a new part and move onto it to store the rest of the message
                        messageParts.Add("");
                        iPartIndex++;
                        iCharPartIndex = 1;
                        messageParts[iPartIndex] += sMessage[i]; // add the string character from current point (non new line)
                        continue;
                    }
                    iCharPartIndex++;
                    messageParts[iPartIndex] += sMessage[i]; // add the string character from current point
                }

                foreach (string messagePart in messageParts)
                {
                    AuditTrail.uhh_LogMessage(m_iUhhHandle, messagePart, 128, ref m_ftTime);
                }

                // Only the file is closed here, while the handle stays open for the next message.
                AuditTrail.uhh_CloseFile(m_iUhhHandle);
            }
        }


        public void LogData()
        {
            if (SecManProperties.AuditTrail)
            {
                // Nothing is logged before the first LogMessage call has opened a handle.
                if (m_iUhhHandle != 0)
                {
                    AuditTrail.uhh_LogData(m_iUhhHandle, false);
                    AuditTrail.uhh_CloseFile(m_iUhhHandle);
                }
            }
        }

        /// <summary>
        /// Sequential layout keeps the low half before the high half, matching the Windows FILETIME
        /// layout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct FILE_TIME
        {
            public uint dwLowDateTime;
            public uint dwHighDateTime;
        }

        [DllImport("kernel32")]
        public static extern void GetSystemTimeAsFileTime(ref FILE_TIME lpSystemTimeAsFileTime);

        [DllImport("UhhDLL.dll")]
        private static extern int uhh_OpenUhh(string sDirectory, string sFileRootName, string sChannelName);

        [DllImport("UhhDLL.dll")]
        private static extern int uhh_CloseUhh(int lUhhHandle);

        [DllImport("UhhDLL.dll")]
        private static extern int uhh_LogMessage(int lUhhHandle, string sMessage, int iCategory, ref FILE_TIME ftTime);

        [DllImport("UhhDLL.dll")]
        private static extern int uhh_LogData(int lUhhHandle, bool boolData);

        [DllImport("UhhDLL.dll")]
        private static extern int uhh_CloseFile(int lUhhHandle);

        [DllImport("UhhDLL.dll")]
        private static extern int uhh_CloseFileOnIdle(int lUhhHandle);          // never used

        private Log m_objLog;
        string m_sSecManDbFolderPath;
        private int m_iUhhHandle;
        private FILE_TIME m_ftTime;

    };
}
