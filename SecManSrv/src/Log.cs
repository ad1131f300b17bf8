/*
 * Keeps a rolling in-memory copy of a shared log file, capped at 20000 entries, and rewrites the
 * whole file for each new message. A named machine-wide mutex serialises access to the buffer and
 * the file. Before each write, the buffer is reloaded from disk when the file's last-write time
 * differs from the one this instance recorded, so lines written by another process are picked up
 * before the file is rewritten. LogNewMsg adds suppression of repeated messages per type and id on
 * top of LogMsg. MsgsEnumeration walks a circular buffer given its array, count, first and last
 * indexes, and LogEvent pairs a message with its creation time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace SecManSrv
{
    internal class Log
    {
        /// <summary>
        /// Named "SecManLog", so every process that opens this name shares one lock. The
        /// constructor grants full control to the world SID so that processes running under other
        /// accounts can open it too.
        /// </summary>
        private System.Threading.Mutex m_BufferMutex;
        private string m_sLogFilePath;

        /// <summary>
        /// Circular buffer: m_iFirstIdx is the oldest entry, m_iLastIdx the newest, and m_iCount
        /// the number of slots in use. The array starts at 100 slots and grows up to m_iMaxLength.
        /// </summary>
        private string[] m_Buffer;
        private int m_iFirstIdx;
        private int m_iLastIdx;
        private int m_iCount;
        private int m_iMaxLength = 20000;
        /// <summary>
        /// The same encoding is used for reading and writing the file, so reloaded text matches
        /// what was written.
        /// </summary>
        private Encoding m_Encoding = Encoding.Default;
        /// <summary>
        /// File last-write time (local time) compared in LogPrefixedMsg to decide whether the file
        /// must be reloaded before writing.
        /// </summary>
        private DateTime m_dtLastUpdateTime = DateTime.MinValue;
        
        
        /// <summary>
        /// For each message type, the last text logged for each id. Only LogNewMsg and ClearLastMsg
        /// use it, and the mutex does not guard it.
        /// </summary>
        private Dictionary<string, Dictionary<int, string>> dicLastMsgs = new Dictionary<string, Dictionary<int, string>>();

        public Log()
        {
            bool isNew = false;

            System.Security.AccessControl.MutexSecurity objMxSecurity = new System.Security.AccessControl.MutexSecurity();
            System.Security.AccessControl.MutexAccessRule objMxAccessRule = new System.Security.AccessControl.MutexAccessRule
            (
                    new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, null),
                    System.Security.AccessControl.MutexRights.FullControl,
                    System.Security.AccessControl.AccessControlType.Allow
            );

            objMxSecurity.AddAccessRule(objMxAccessRule);

            m_BufferMutex = new System.Threading.Mutex(false, "SecManLog", out isNew, objMxSecurity);

            m_sLogFilePath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"Evritor\PAC\SecManSrv\SecMan.log");

            // Loads any existing file, so the first write keeps the earlier history instead of
            // overwriting it.
            InitBuffer();
        }

        public void Clear()
        {
            // A Mutex can be acquired again by the thread that already owns it. This matters
            // because LogPrefixedMsg calls Clear and InitBuffer while holding it, and each nested
            // acquire is matched by its own release.
            try { m_BufferMutex.WaitOne(); } catch (System.Threading.AbandonedMutexException) { }

            m_Buffer = new string[100];
            m_iCount = 0;
            m_iFirstIdx = 0;
            m_iLastIdx = 0;
            try
            {
                // A delete failure is ignored, so the in-memory reset still happens.
                File.Delete(m_sLogFilePath);
            }
            catch { }

            m_BufferMutex.ReleaseMutex();

        }

        private void InitBuffer()
        {
            // The indexes are not reset here; AddToBuffer sets them to 0 when the count is zero.
            try { m_BufferMutex.WaitOne(); } catch (System.Threading.AbandonedMutexException) { }

            m_Buffer = new string[100];
            m_iCount = 0;

            // Initialise log from file
            try
            {
                if (File.Exists(m_sLogFilePath))
                {
                    using (StreamReader sr = new StreamReader(m_sLogFilePath, m_Encoding))
                    {
                        string line;
                        while ((line = sr.ReadLine()) != null)
                        {
                            // Each file line becomes one entry with its newline restored, so a
                            // message that contained line breaks comes back as several entries. If
                            // the file holds more than 20000 lines, only the last 20000 remain.
                            AddToBuffer(line + Environment.NewLine);
                        }
                    }
                }
            }
            catch { }

            m_BufferMutex.ReleaseMutex();

        }

        public void LogMsg(string sMsg)
        {
            Console.WriteLine(sMsg);
            // The message goes to the console as well as to the log file, without the timestamp
            // prefix.
            LogPrefixedMsg(sMsg, true);
        }

        private void LogPrefixedMsg(string sMsg, bool boolTimeStamp)
        {
            // A mutex abandoned by a process that ended while holding it is acquired all the same.
            try { m_BufferMutex.WaitOne(); } catch (System.Threading.AbandonedMutexException) { }

            try
            {
                string sMsgToLog = "";
                if (boolTimeStamp)
                {
                    // "G" gives the current culture's short date followed by the long time.
                    sMsgToLog = DateTime.Now.ToString("G");
                    sMsgToLog += ": ";
                }
                else
                {
                    // Indent
                    sMsgToLog = "        ";
                }

                sMsgToLog += sMsg;
                sMsgToLog += Environment.NewLine;

                // Updates log in case another process wrote to the file
                DateTime dtFileLastWriteTime = DateTime.MinValue;
                if (File.Exists(m_sLogFilePath))
                {
                    dtFileLastWriteTime = File.GetLastWriteTime(m_sLogFilePath);
                    // Any difference in the file's time makes the buffer reload from disk,
                    // replacing its contents with what is in the file.
                    if (m_dtLastUpdateTime != dtFileLastWriteTime)
                    {
                        InitBuffer();
                    }
                }
                else
                {
                    // Log file doesn't exist but buffer does => dtFileLastWriteTime > m_dtLastUpdateTime
                    //                                        => refresh buffer
                    Clear();
                }
                // Stores the time read before this call's own write, or MinValue when the file was
                // absent.
                m_dtLastUpdateTime = dtFileLastWriteTime;

                AddToBuffer(sMsgToLog);

                // The whole buffer is written out each time, so the file always holds exactly the
                // buffered entries.
                WriteToFile();

            }
            catch { }

            // Reached even when formatting or writing throws, because the catch above swallows the
            // error, so the mutex is always released.
            m_BufferMutex.ReleaseMutex();
        }

        private void AddToBuffer(string sMsg)
        {
            try
            {
                // Growth happens only when the array is full and still below the cap: 100, 200,
                // 400 and so on up to 12800, then 25600 is capped to 20000. Until the cap is
                // reached the buffer has never wrapped, so the first entry sits at slot 0 and a
                // straight copy keeps the order.
                if ((m_iCount == m_Buffer.Length) && (m_Buffer.Length < m_iMaxLength))
                {
                    // Make Buffer bigger
                    int iNewSize = m_Buffer.Length * 2;
                    if (iNewSize > m_iMaxLength)
                    {
                        iNewSize = m_iMaxLength;
                    }
                    string[] NewBuffer = new string[iNewSize];
                    Array.Copy(m_Buffer, 0, NewBuffer, 0, m_Buffer.Length);
                    m_Buffer = NewBuffer;

                }

                // At the cap the oldest entry is overwritten. With 20000 slots, first 0 and last
                // 19999, the new entry goes to slot 0 and the first index moves to 1.
                if (m_iCount == m_Buffer.Length)
                {
                    // Buffer is full, store message at Buffer[m_iFirstIdx]
                    m_Buffer[m_iFirstIdx] = null;
                    m_iLastIdx = m_iFirstIdx;

                    m_iFirstIdx = (m_iFirstIdx + 1) % m_Buffer.Length;

                }
                else
                {
                    // Buffer is not full, store message at Buffer[m_iLastIdx + 1]
                    if (m_iCount == 0)
                    {
                        // An empty buffer always restarts at slot 0, so first and last point to
                        // the single new entry.
                        m_iFirstIdx = 0;
                        m_iLastIdx = 0;
                    }
                    else
                    {
                        m_iLastIdx = (m_iLastIdx + 1) % m_Buffer.Length;
                    }
                    m_iCount++;

                }

                m_Buffer[m_iLastIdx] = sMsg;
            }
            catch { }
        }

        /// <summary>
        /// Called with the mutex held. Exceptions from creating or writing the file propagate to
        /// LogPrefixedMsg's catch.
        /// </summary>
        private void WriteToFile()
        {
            MemoryStream msBuffer = new MemoryStream();

            // Store all messages in a MemoryStream
            if (m_iCount > 0)
            {
                // Walks from the oldest entry to the newest, wrapping at the array end, and stops
                // right after writing the slot at m_iLastIdx.
                int iIdx = m_iFirstIdx;
                while (true)
                {
                    byte[] sLogLine = m_Encoding.GetBytes(m_Buffer[iIdx]);
                    msBuffer.Write(sLogLine, 0, sLogLine.Length);

                    if (iIdx == m_iLastIdx)
                        break;

                    iIdx = (iIdx + 1) % m_Buffer.Length;
                }
            }

            // Overwrite Log file
            Directory.CreateDirectory(Path.GetDirectoryName(m_sLogFilePath));
            // File.Create truncates an existing file, so the file is replaced rather than appended
            // to.
            using (FileStream fsLogFile = File.Create(m_sLogFilePath))
            {
                fsLogFile.Write(msBuffer.ToArray(), 0, msBuffer.ToArray().Length);
            }
        }

        // Clear history
        public void ClearLastMsg(string sType, int iId)
        {
            // Forgetting the stored text for this type and id makes the next LogNewMsg call for
            // them log its message whatever it is. An unknown type or id is ignored.
            Dictionary<int, string> dicLastMsgsType = null;
            if (dicLastMsgs.ContainsKey(sType))
            {
                dicLastMsgsType = dicLastMsgs[sType];
                if (dicLastMsgsType.ContainsKey(iId))
                {
                    dicLastMsgsType.Remove(iId);
                }
            }
        }

        // Returns true if this message is different to the last one logged for that type and id
        public bool LogNewMsg(string sType, int iId, string sMsg)
        {
            // An empty message is never logged or stored and returns false. Example: ("x", 1, "A")
            // logs and returns true, repeating "A" returns false, and then "B" logs and returns
            // true.
            bool isNewMsg = false;

            if (sMsg.Length > 0)
            {
                Dictionary<int, string> dicLastMsgsType = null;
                if (dicLastMsgs.ContainsKey(sType))
                {
                    dicLastMsgsType = dicLastMsgs[sType];
                    
                }
                else
                {
                    dicLastMsgsType = new Dictionary<int, string>();
                    dicLastMsgs.Add(sType, dicLastMsgsType);
                }

                if (dicLastMsgsType.ContainsKey(iId))
                {
                    if (dicLastMsgsType[iId] != sMsg)
                    {
                        isNewMsg = true;
                        dicLastMsgsType[iId] = sMsg;
                        LogMsg(sMsg);
                    }
                }
                else
                {
                    isNewMsg = true;
                    dicLastMsgsType.Add(iId, sMsg);
                    LogMsg(sMsg);
                }

            }

            return isNewMsg;
        }
    }

    /// <summary>
    /// Holds a message and the local time of its creation; both can be changed afterwards.
    /// </summary>
    internal class LogEvent
    {
        private DateTime m_dtTimeStamp;
        private string m_sMsg;

        public LogEvent(string sMsg)
        {
            m_dtTimeStamp = DateTime.Now;
            m_sMsg = sMsg;
        }

        public DateTime TimeStamp
        {
            get
            {
                return m_dtTimeStamp;
            }
            set
            {
                m_dtTimeStamp = value;
            }
        }

        public string Msg
        {
            get
            {
                return m_sMsg;
            }
            set
            {
                m_sMsg = value;
            }
        }
    }

    /// <summary>
    /// A single object serves as both the sequence and its cursor, so GetEnumerator returns itself
    /// without resetting. A second pass needs Reset first.
    /// </summary>
    internal class MsgsEnumeration : System.Collections.IEnumerator, System.Collections.IEnumerable
    {
        private string[] m_Buffer;
        private int m_iMsgIdx;
        private int m_iCount;

        private int m_iFirstIdx;
        private int m_iLastIdx;



        public MsgsEnumeration(string[] Buffer, int iCount, int iFirstIdx, int iLastIdx)
        {
            m_Buffer = Buffer;
            m_iCount = iCount;
            m_iFirstIdx = iFirstIdx;
            m_iLastIdx = iLastIdx;
            // Starting at -1 means the first MoveNext lands on the first index, and reading
            // Current before that throws.
            Reset();
        }


        public System.Collections.IEnumerator GetEnumerator()
        {
            return this;
        }

        public void Reset()
        {
            m_iMsgIdx = -1;
        }

        /// <summary>
        /// With 100 slots, first 98 and last 1, the calls visit 98, 99, 0 and 1, then return false.
        /// A count of 0 yields nothing.
        /// </summary>
        public bool MoveNext()
        {
            bool boolRes = false;

            if (m_iCount > 0)
            {
                if (m_iMsgIdx < 0)
                {
                    m_iMsgIdx = m_iFirstIdx;
                    boolRes = true;
                }
                else if (m_iMsgIdx != m_iLastIdx)
                {
                    m_iMsgIdx = (m_iMsgIdx + 1) % m_Buffer.Length;
                    boolRes = true;
                }
            }

            return boolRes;
        }

        public object Current
        {
            get
            {
                if (m_iMsgIdx < 0)
                {
                    throw new System.InvalidOperationException();
                }

                // An empty slot throws rather than returning null.
                if (m_Buffer[m_iMsgIdx] == null)
                {
                    throw new System.InvalidOperationException();
                }

                // TrimEnd with an empty character array trims whitespace, which removes the
                // newline stored at the end of each entry.
                return m_Buffer[m_iMsgIdx].TrimEnd(new char[0]);
            }
        }
    }
}
