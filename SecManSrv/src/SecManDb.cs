/*
 * Keeps one ADODB connection to a Jet security database file, the named locks tied to that file's
 * path, and the revision numbers read from its Configuration table. Open closes any earlier
 * connection, connects, and then creates the "SingleUser" and "Exclusive" locks. Close deletes
 * those locks before closing the connection, so GetLock and ReleaseLock only find them between the
 * two calls. Transactions, revision reads and increments, and security-item lookups all run on the
 * same connection. Most methods log failures through the Log object and return false, -1 or an
 * empty string; the transaction methods do not catch exceptions.
 */
using ADODB;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.DirectoryServices.AccountManagement;

namespace SecManSrv
{
    partial class SecManDb
    {
        /// <summary>
        /// Receives every failure message; it is set only by the constructor.
        /// </summary>
        Log m_objLog;

        /// <summary>
        /// Parameter name searched for in a security item's Address text to find the database path.
        /// </summary>
        private const string sSECMANDBPATH_ADDR_PARAM = "Security Db path";
        private const string sCOMPUTERNAME_ADDR_PARAM = "Computer name";

        // Database
        private string m_sSecManDbUjxPath;
        /// <summary>
        /// Null before a successful Open and after Close; the transaction methods and queries use
        /// it without a null check.
        /// </summary>
        private ADODB.Connection m_cnSecManDb;
        /// <summary>
        /// Keyed by lock name; filled by Open through CreateLock and emptied by Close.
        /// </summary>
        private Dictionary<string, Lock> m_colLocks = new Dictionary<string, Lock>();
        /// <summary>
        /// -1 means not read yet, or the last read failed, found no row, or found a null column.
        /// </summary>
        private int m_iConfigurationRevision = -1;
        private int m_iDeployedRevision = -1;

        [DllImport("SecManDLL.dll", EntryPoint = "_SecManDLL71@16")]
        static extern int smd_DecryptPassword(string sUserId, string sEncryptedPassword, StringBuilder sbDecryptedPassword, int iBufferLen);

        public SecManDb(Log objLog)
        {
            m_objLog = objLog;
        }

        /// <summary>
        /// Calls the connection directly, so it throws if the database is not open; finish with
        /// CommitTrans or RollbackTrans on the same connection.
        /// </summary>
        public void BeginTrans()
        {
            m_cnSecManDb.BeginTrans();
        }

        public void CommitTrans()
        {
            m_cnSecManDb.CommitTrans();
        }

        public void RollbackTrans()
        {
            m_cnSecManDb.RollbackTrans();
        }

        public string SecManDbUjxPath
        {
            get
            {
                return m_sSecManDbUjxPath;
            }
        }

        /// <summary>
        /// For example, a stored path of C:\Data\db.ujx gives C:\Data.
        /// </summary>
        public string SecManDbUjxFolderPath
        {
            get
            {
                return Path.GetDirectoryName(m_sSecManDbUjxPath);
            }
        }

        public ADODB.Connection Connection
        {
            get
            {
                return m_cnSecManDb;
            }
        }

        public int ConfigurationRevision
        {
            get
            {
                return m_iConfigurationRevision;
            }
        }

        public int DeployedRevision
        {
            get
            {
                return m_iDeployedRevision;
            }
        }

        /// <summary>
        /// The path is stored before connecting so that the failure message and the locks both use
        /// it; returns true only when the connection and both locks were created.
        /// </summary>
        public Boolean Open(string sSecManDbPath)
        {
            Boolean b_Ret = false;
            // Running Close first releases any earlier connection and empties m_colLocks; without
            // it, Dictionary.Add in CreateLock would throw on the repeated lock names.
            Close();
            m_sSecManDbUjxPath = sSecManDbPath;
            try
            {
                string strCnx = "Provider=MSDataShape.1;Persist Security Info=False;Connect Timeout=15;Data Source=";
                strCnx += m_sSecManDbUjxPath;
                strCnx += ";Jet OLEDB:Database Password=<db-password>;Data Provider=Microsoft.Jet.OLEDB.4.0";

                m_cnSecManDb = new ADODB.Connection();
                m_cnSecManDb.Open(strCnx, null, null, 0);

                // The locks are built from the database path, so they are created only after the
                // connection has opened.
                CreateLock("SingleUser");
                CreateLock("Exclusive");

                b_Ret = true;
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("Failed to open SecManDb " + m_sSecManDbUjxPath + " : " + e.Message);
            }
            return b_Ret;
        }

        /// <summary>
        /// Also returns true when nothing was open; if an exception occurs part way, false is
        /// returned and the connection field may stay set.
        /// </summary>
        public bool Close()
        {
            Boolean b_Ret = false;
            try
            {
                if (m_cnSecManDb != null)
                {
                    foreach (Lock objLock in m_colLocks.Values)
                        objLock.Delete();
                    m_colLocks.Clear();
                    m_cnSecManDb.Close();
                    m_cnSecManDb = null;
                }
                b_Ret = true;
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("Failed to close SecManDb " + m_sSecManDbUjxPath + " : " + e.Message);
            }
            return b_Ret;
        }

        /// <summary>
        /// Throws if a lock of that name is already in the dictionary, which Open prevents by
        /// calling Close first.
        /// </summary>
        void CreateLock(string sLockName)
        {
            Lock objLock = new Lock(m_objLog, m_sSecManDbUjxPath, sLockName);
            objLock.Create();
            m_colLocks.Add(sLockName, objLock);
        }

        Int64 GetLocksCount()
        {
            try
            {
                return m_colLocks.Count;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Entry point for native callers: the pointer is read as a VARIANT and cast to string; a
        /// non-string value throws, which is logged and returned as false.
        /// </summary>
        public bool GetLock(IntPtr vLockName, int iTimeout)
        {
            try
            {
                string sLockName = (string)Marshal.GetObjectForNativeVariant(vLockName);
                return GetLock(sLockName, iTimeout);
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION SecManDb::GetLock(IntPtr vLockName, Int32 iTimeout): " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// An unknown name makes the indexer throw KeyNotFoundException, which is logged and
        /// returned as false; otherwise the result is whatever Lock.Get returns for the timeout.
        /// </summary>
        public bool GetLock(string sLockName, int iTimeout)
        {
            try
            {
                return m_colLocks[sLockName].Get(iTimeout);
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION SecManDb::GetLock(string sLockName, Int32 iTimeout): " + e.Message);
                return false;
            }
        }

        public bool ReleaseLock(IntPtr vLockName)
        {
            try
            {
                string sLockName = (string)Marshal.GetObjectForNativeVariant(vLockName);
                return ReleaseLock(sLockName);
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION SecManDb::ReleaseLock(IntPtr vLockName): " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Same lookup rule as GetLock: an unknown name is logged and returns false; otherwise the
        /// result comes from Lock.Clear.
        /// </summary>
        public bool ReleaseLock(string sLockName)
        {
            try
            {
                return m_colLocks[sLockName].Clear();
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION SecManDb::ReleaseLock(string sLockName): " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Both revisions are reset to -1 first, so a failed or empty read leaves -1 rather than
        /// stale values. Only the first row is read, and both values are cached for the properties.
        /// </summary>
        public int GetConfigurationRevision()
        {
            m_iConfigurationRevision = -1;
            m_iDeployedRevision = -1;

            ADODB.Recordset rs = new ADODB.Recordset();
            try
            {
                string sqlString = "Select DbSequenceNumber, DeployedRevision FROM Configuration";

                rs.Open(sqlString, m_cnSecManDb, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, -1);

                if (!rs.EOF)
                {
                    if (!DBNull.Value.Equals(rs.Fields["DbSequenceNumber"].Value))
                        m_iConfigurationRevision = rs.Fields["DbSequenceNumber"].Value;

                    if (!DBNull.Value.Equals(rs.Fields["DeployedRevision"].Value))
                        m_iDeployedRevision = rs.Fields["DeployedRevision"].Value;
                }
                rs.Close();
            }
            catch (Exception err)
            {
                m_objLog.LogMsg("EXCEPTION GetConfigurationRevision: " + err.Message);
            }
            return m_iConfigurationRevision;
        }

        /// <summary>
        /// Runs two separate UPDATEs over all Configuration rows without its own transaction; if
        /// the second fails, the timestamp has changed but the revision has not, and false is
        /// returned.
        /// </summary>
        public bool IncrementSecManDbConfigurationRevision()
        {
            Boolean b_Ret = false;
            try
            {
                ADODB.Command cmd = new ADODB.Command();
                cmd.ActiveConnection = m_cnSecManDb;
                cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                // The timestamp is the local time in the current culture's default format, placed
                // in the SQL as a literal.
                string Sql = "UPDATE Configuration SET Configuration.LastTimeAccessed = '" + DateTime.Now.ToString() + "';";
                cmd.CommandText = Sql;
                object RecordsAffected = 0;
                object Parameters = Type.Missing;
                cmd.Execute(out RecordsAffected, ref Parameters, -1);

                // Wraps around: a value below 99999999 goes up by one (41 becomes 42), and
                // 99999999 becomes 1.
                Sql = "UPDATE Configuration SET Configuration.DbSequenceNumber = IIf([DbSequenceNumber]<99999999,[DbSequenceNumber]+1,1);";
                cmd.CommandText = Sql;
                RecordsAffected = 0;
                Parameters = Type.Missing;
                cmd.Execute(out RecordsAffected, ref Parameters, -1);

                b_Ret = true;
            }
            catch (Exception e)
            {

                m_objLog.LogMsg("Failed to increment SecManDb Configuration Revision : " + e.Message);
            }
            return b_Ret;
        }

        /// <summary>
        /// Finds the security item by Id, reads the database path from its Address, and returns the
        /// folder part; it returns "" when the row, the address or the parameter is missing, or
        /// when the query fails.
        /// </summary>
        public string GetSecManDbFolderPath(long lSecurityItemId)
        {
            string sAddr = "";

            try
            {
                ADODB.Command cmd = new ADODB.Command();
                cmd.ActiveConnection = this.Connection;
                cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;

                // The Id is sent as a varchar of up to 255 characters and bound to the bracketed
                // SecurityItemIdParam in the query.
                cmd.Parameters.Append(cmd.CreateParameter("SecurityItemIdParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, lSecurityItemId));
                string sSQL = "SELECT SecurityItems.* From SecurityItems WHERE (((SecurityItems.Id)=[SecurityItemIdParam]));";
                cmd.CommandText = sSQL;

                object RecordsAffected = 0;
                ADODB.Recordset rs1 = cmd.Execute(out RecordsAffected);
                if (!rs1.BOF && !rs1.EOF)
                    rs1.MoveFirst();

                if (!rs1.EOF)
                {
                    if (!DBNull.Value.Equals(rs1.Fields["Address"].Value))
                    {
                        // Get Security DB path from Security item address
                        sAddr = GetSecurityItemAddrParam(rs1.Fields["Address"].Value, sSECMANDBPATH_ADDR_PARAM);         // Security DB path
                    }
                }
                rs1.Close();
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION GetSecManDbPath: " + e.Message);
            }

            // Extract the SecMan DB folder from the path
            if (sAddr.Contains('.'))        // Check if it is only a folder or a full path with file name
                sAddr = Path.GetDirectoryName(sAddr);

            // Because any dot counts, a folder such as D:\Sec.v2 is also cut back to D:\; an empty
            // value stays empty.
            return sAddr;
        }

        /// <summary>
        /// Example: with sAddr "/Security Db path = C:\Db\x.ujx /Computer name = PC1", the text
        /// after the first marker is " C:\Db\x.ujx /Computer name = PC1"; it is cut at the slash
        /// before the next " =", and trimming gives "C:\Db\x.ujx".
        /// </summary>
        public string GetSecurityItemAddrParam(string sAddr, string sParam)
        {
            string sRet = "";
            string sSearchFor = "/" + sParam + " =";
            // Matching ignores case under the current culture, and the space before "=" is
            // required, so "/Computer name=" is not found.
            int iId = sAddr.IndexOf(sSearchFor, StringComparison.CurrentCultureIgnoreCase);
            if (iId >= 0)
            {
                sRet = sAddr.Substring(iId + sSearchFor.Length);
                // The value ends where the next "/<param> =" marker starts, or at the end of the
                // string if there is none. If the marker is never found, the result is "".
                iId = sRet.IndexOf(" =");
                if (iId >= 0)
                    iId = sRet.LastIndexOf('/', iId);
                if (iId >= 0)
                {
                    sRet = sRet.Substring(0, iId);
                }
            }
            return sRet.Trim();
        }
    }
}
