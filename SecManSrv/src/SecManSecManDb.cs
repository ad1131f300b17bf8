/*
 * Keeps per-item deployed copies of the security database in step with the master SecManDb held in
 * m_objMstSecManDb. SecManDb_GetRevision reads a deployed copy's revisions and detects whether its
 * path leads to the master file itself. SecManDb_Reconcile pulls newer login-attempt counts and
 * passwords from a copy back into the master. SecManDb_Download records the master's login-attempt
 * counters as deployed values, then overwrites the copy table by table through SetupTableNames,
 * UpdateDatabaseByTable, UpdateDatabaseTable and the column and key helpers. When no copy file
 * exists yet, reconcile and download copy the master file into the item's folder instead; those
 * paths take the master's "Exclusive" lock, and results are the integer codes below, turned into
 * text by GetSecManDBResultText.
 */
using System;
using System.Collections.Generic;
using ADODB;

namespace SecManSrv
{
    /// <summary>
    /// This class encapsulates all of the communications to be made with 
    /// client SecurityDbs
    /// </summary>
    class SecManSecManDb
    {
        /// <summary>
        /// AuditTrail object.
        /// </summary>
        AuditTrail m_objAuditTrail;

        /// <summary>
        /// Log object of the client application that provide batch 
        /// processing for the security.
        /// </summary>
        Log m_objLog;

        /// <summary>
        /// This class encapsulates the master SecurityDb.
        /// </summary>
        SecManDb m_objMstSecManDb;

        /// <summary>
        /// Error code associated with message "Deployed SecManDb version is too old".
        /// </summary>
        private const int ErrCode_SecManDBTooOld = -4;

        /// <summary>
        /// Error code associated with message "Deployed SecManDb version is too new".
        /// </summary>
        private const int ErrCode_SecManDBTooNew = -3;

        /// <summary>
        /// Error code associated with message "Failed to open the deployed SecManDb".
        /// </summary>
        private const int ErrCode_FailOpenSecManDB = -2;

        /// <summary>
        /// Error code associated with message "non-specific error".
        /// </summary>
        private const int ErrCode_GeneralError = -1;

        /// <summary>
        /// Error code associated with message "Success".
        /// </summary>
        private const int ErrCode_Success = 0;

        /// <summary>
        /// Error code associated with message "A newer version of SecManDb has been installed".
        /// </summary>
        private const int ErrCode_NewInstalledSecManDb = 1;

        /// <summary>
        /// Maximum number of tables that are deployed to a slave SecManDb.
        /// </summary>
        private const long MAX_TABLES = 100L;

        /// <summary>
        /// Table names and key fields of the tables that are deployed to a slave SecManDb.
        /// </summary>
        private string[] TableNames = new string[MAX_TABLES];

        /// <summary>
        /// Constructor for the SecManSecManDb.
        /// </summary>
        /// <param name="objLog">Client application Log object.</param>
        /// <param name="objMstSecManDb">The encapsulating master security database.</param>
        public SecManSecManDb(
            Log objLog, AuditTrail objAuditTrail, SecManDb objMstSecManDb)
        {
            // Only stores the collaborators. The master SecManDb is never opened here or in the
            // methods below, which use its Connection, transactions and locks directly, so it has
            // to be open before they run.
            m_objLog = objLog;
            m_objAuditTrail = objAuditTrail;
            m_objMstSecManDb = objMstSecManDb;
        } // constructor

        /// <summary>
        /// Maps a result code from these methods to its message; any code outside -4..1 falls to
        /// the default, so -7 gives "Unknown Error -7".
        /// </summary>
        public string GetSecManDBResultText(int iErrCode)
        {
            string sResult = "";
            switch (iErrCode)
            {
                case ErrCode_SecManDBTooOld:
                    sResult = "Deployed SecManDb version is too old";
                    break;
                case ErrCode_SecManDBTooNew:
                    sResult = "Deployed SecManDb version is too new";
                    break;
                case ErrCode_FailOpenSecManDB:
                    sResult = "Failed to open the deployed SecManDb";
                    break;
                case ErrCode_GeneralError:
                    sResult = "non-specifc error";
                    break;
                case ErrCode_Success:
                    sResult = "Success";
                    break;
                case ErrCode_NewInstalledSecManDb:
                    sResult = "A newer version of SecManDb has been installed";
                    break;
                default:
                    sResult = "Unknown Error " + iErrCode.ToString();
                    break;
            } // end switch

            return sResult;
        }
        /// <summary>
        /// Returns a result code and, through the out values, the deployed copy's revisions and
        /// whether its path is the master file itself. The outs start at -1, -1 and false and keep
        /// those values on every early return, so a missing folder (-2) and a folder without
        /// SecManDb.ujx (0, success) both report revision -1.
        /// </summary>
        public int SecManDb_GetRevision(
            SecurityItem objSecurityItem, out int iConfigurationRevision,
            out int iOperationalRevision, out bool boolIsMaster)
        {
            int retVal = ErrCode_GeneralError;
            int iRetVal;
            SecManDb objSlvSecManDb = null;
            SecManDb objMstSecManDb = null;
            bool boolInTrans = false;
            int iRevisionDB;

            iConfigurationRevision = -1;
            iOperationalRevision = -1;
            boolIsMaster = false;
            // Stays 0 when DeployedRevision is NULL, which makes the operational revision equal to
            // the sequence number.
            iRevisionDB = 0;

            try
            {
                string sSecManDBFolderPath = m_objMstSecManDb.GetSecManDbFolderPath(objSecurityItem.Id);
                // The folder has to exist; a missing folder is an open failure, while a missing
                // file inside it is treated as nothing deployed yet and reported as success.
                if (false == System.IO.Directory.Exists(sSecManDBFolderPath))
                {
                    return ErrCode_FailOpenSecManDB;
                }
                string sSecManDbPath = System.IO.Path.Combine(sSecManDBFolderPath, "SecManDb.ujx");
                if (false == System.IO.File.Exists(sSecManDbPath))
                    return ErrCode_Success;

                objSlvSecManDb = new SecManDb(m_objLog);
                if (objSlvSecManDb.Open(sSecManDbPath) == true)
                {
                    // CheckDBVersionOK result: 0 or 1 lets the reads go ahead (1 later becomes
                    // ErrCode_NewInstalledSecManDb), -1 maps to too new and any other negative
                    // value to too old.
                    iRetVal = objSlvSecManDb.CheckDBVersionOK();

                    if (iRetVal >= 0)
                    {
                        string sSQL;
                        Recordset objRecordSet;
                        object nRcds;

                        Command cmd = new Command();
                        cmd.ActiveConnection = objSlvSecManDb.Connection;
                        cmd.CommandType = CommandTypeEnum.adCmdText;
                        // Only the first Configuration row is read; a NULL field leaves the
                        // matching variable at its default, and an empty table leaves both
                        // defaults.
                        sSQL = "Select Configuration.DbSequenceNumber, Configuration.DeployedRevision FROM Configuration;";
                        cmd.CommandText = sSQL;
                        nRcds = 0;
                        objRecordSet = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                        // MoveFirst is called only on a non-empty set, so an empty Configuration
                        // goes straight to Close.
                        if ((objRecordSet.BOF == false) && (objRecordSet.EOF == false))
                            objRecordSet.MoveFirst();
                        if (objRecordSet.EOF == false)
                        {
                            if (!System.DBNull.Value.Equals(objRecordSet.Fields[0].Value))
                                iConfigurationRevision = Convert.ToInt32(objRecordSet.Fields[0].Value);
                            if (!System.DBNull.Value.Equals(objRecordSet.Fields[1].Value))
                                iRevisionDB = Convert.ToInt32(objRecordSet.Fields[1].Value);
                        }
                        objRecordSet.Close();

                        string sLastTimeAccessed = "";
                        cmd = new Command();
                        cmd.ActiveConnection = objSlvSecManDb.Connection;
                        cmd.CommandType = CommandTypeEnum.adCmdText;
                        // The copy's own LastTimeAccessed marker, read so that a different value
                        // can be written to the master below.
                        sSQL = "SELECT LastTimeAccessed FROM Configuration;";
                        cmd.CommandText = sSQL;
                        nRcds = 0;
                        objRecordSet = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                        if ((objRecordSet.BOF == false) && (objRecordSet.EOF == false))
                            objRecordSet.MoveFirst();
                        if (objRecordSet.EOF == false)
                        {
                            if (!System.DBNull.Value.Equals(objRecordSet.Fields[0].Value))
                                sLastTimeAccessed = objRecordSet.Fields[0].Value;
                        }
                        objRecordSet.Close();

                        // sLastTimeAccessed2 must differ from the copy's current marker, or the
                        // comparison at the end could not tell the two files apart. If the texts
                        // already differ the loop is skipped; if they are equal it spins until the
                        // formatted clock text changes and takes that new value.
                        string sLastTimeAccessed2 = DateTime.Now.ToString();
                        while (string.Compare(sLastTimeAccessed, sLastTimeAccessed2, true) == 0)
                        {
                            if (sLastTimeAccessed2 != DateTime.Now.ToString())
                            {
                                sLastTimeAccessed2 = DateTime.Now.ToString();
                                break;
                            }
                        } // eventually drops through

                        // The new marker is written through the master's connection and committed
                        // at once, so it is stored before the deployed path is read again.
                        m_objMstSecManDb.BeginTrans();
                        boolInTrans = true;

                        cmd = new Command();
                        cmd.ActiveConnection = m_objMstSecManDb.Connection;
                        cmd.CommandType = CommandTypeEnum.adCmdText;
                        sSQL = "UPDATE Configuration SET Configuration.LastTimeAccessed = \"" + sLastTimeAccessed2 + "\";";
                        cmd.CommandText = sSQL;
                        nRcds = 0;
                        cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);

                        m_objMstSecManDb.CommitTrans();
                        boolInTrans = false;

                        // A second, fresh connection to the deployed path reads LastTimeAccessed
                        // back. If that path is the master file, the marker just committed is
                        // seen; if it is a separate copy, its old marker is seen. If this open
                        // fails, sLastTimeAccessed keeps the copy's earlier marker, which differs
                        // from the new one.
                        objMstSecManDb = new SecManDb(m_objLog);
                        if (objMstSecManDb.Open(sSecManDbPath) == true)
                        {
                            cmd = new Command();
                            cmd.ActiveConnection = objMstSecManDb.Connection;
                            cmd.CommandType = CommandTypeEnum.adCmdText;
                            sSQL = "SELECT LastTimeAccessed FROM Configuration;";
                            cmd.CommandText = sSQL;
                            nRcds = 0;
                            objRecordSet = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                            if ((objRecordSet.BOF == false) && (objRecordSet.EOF == false))
                                objRecordSet.MoveFirst();
                            if (objRecordSet.EOF == false)
                            {
                                if (!System.DBNull.Value.Equals(objRecordSet.Fields[0].Value))
                                    sLastTimeAccessed = objRecordSet.Fields[0].Value;
                            }
                            objRecordSet.Close();
                        } // if (objMstSecManDb.Open(sSecManDbPath) == true)
                        objMstSecManDb.Close();
                        objMstSecManDb = null;
                        boolIsMaster = false;
                        // Equal markers mean the deployed path and the master are the same file;
                        // the operational revision is then 0 and the configuration revision stays
                        // the sequence number read earlier.
                        if (string.Compare(sLastTimeAccessed, sLastTimeAccessed2, true) == 0)
                        {
                            iOperationalRevision = 0;
                            boolIsMaster = true;
                        }
                        else
                        {
                            // For a separate copy the gap between sequence number and deployed
                            // revision is reported: DbSequenceNumber 12 and DeployedRevision 9
                            // give an operational revision of 3 and a configuration revision of 9.
                            iOperationalRevision = iConfigurationRevision - iRevisionDB;
                            iConfigurationRevision = iRevisionDB;
                        }

                        // Version result 1 still yields valid revisions but returns
                        // ErrCode_NewInstalledSecManDb (1) instead of 0.
                        if (iRetVal == 1)
                            retVal = ErrCode_NewInstalledSecManDb;
                        else
                            retVal = ErrCode_Success;
                    } // if (iRetVal>=0)
                    else if (iRetVal == -1)
                    {
                        retVal = ErrCode_SecManDBTooNew;
                    }
                    else
                    {
                        retVal = ErrCode_SecManDBTooOld;
                    }

                    // The copy is closed for each version outcome before the code is returned;
                    // after an exception the catch closes it instead.
                    objSlvSecManDb.Close();
                    objSlvSecManDb = null;

                    return retVal;
                } // if (objSlvSecManDb.Open(sSecManDbPath) == true)
                else
                {
                    return ErrCode_FailOpenSecManDB;
                }
            } // try
            catch 
            {
                // The master's transaction is rolled back and both connections to the copy closed.
                if (boolInTrans)
                    m_objMstSecManDb.RollbackTrans();
                if (objMstSecManDb != null)
                    objMstSecManDb.Close();
                if (objSlvSecManDb != null)
                    objSlvSecManDb.Close();
                // Any exception resets the outs to their starting defaults, so callers never see
                // revisions from a half-finished read.
                iConfigurationRevision = -1;
                iOperationalRevision = -1;
                boolIsMaster = false;
                return ErrCode_GeneralError;
            } // catch 
        } // SecManDb_GetRevision()

        /// <summary>
        /// Pulls 'Login attempts' and 'Password' values that changed in the item's deployed copy
        /// back into the master, under the master's exclusive lock and one master transaction.
        /// Returns 0 on success, -3 or -4 for a copy of the wrong version, -2 if the copy cannot be
        /// opened, and -1 if the lock is refused or an exception stops it before a result is set.
        /// When no copy file exists, the master file is copied into the item's folder and that
        /// result is returned.
        /// </summary>
        public int SecManDb_Reconcile(SecurityItem objSecurityItem)
        {
            int retVal = ErrCode_GeneralError;
            SecManDb objSlvSecManDb = null;
            bool boolInTrans = false;

            try
            {
                string sSecManDbFolderPath = m_objMstSecManDb.GetSecManDbFolderPath(objSecurityItem.Id);
                string sSecManDbPath = System.IO.Path.Combine(sSecManDbFolderPath, "SecManDb.ujx");
                if (System.IO.File.Exists(sSecManDbPath))
                {
                    // If the lock is not granted nothing is opened or changed and retVal stays at
                    // the general error code.
                    if (m_objMstSecManDb.GetLock("Exclusive", 0))
                    {
                        objSlvSecManDb = new SecManDb(m_objLog);
                        if (objSlvSecManDb.Open(sSecManDbPath) == true)
                        {
                            int iRetVal = objSlvSecManDb.CheckDBVersionOK();
                            if (iRetVal >= 0)
                            {
                                // Users whose master properties were changed, keyed by user Id;
                                // ReconcileUserProperty adds each user at most once.
                                Dictionary<long, User> dicChangedUsers = new Dictionary<long,User>();
                                // Gathers messages for both successful and failed updates; they
                                // are written out only after the commit below.
                                List<string> listChangeMsgs = new List<string>();
                                // The property updates and the revision bump commit together or
                                // roll back together.
                                m_objMstSecManDb.BeginTrans();
                                boolInTrans = true;
                                // count changes
                                if (ReconcileUserProperty(objSlvSecManDb, objSecurityItem, "Login attempts", dicChangedUsers, listChangeMsgs) +
                                    ReconcileUserProperty(objSlvSecManDb, objSecurityItem, "Password", dicChangedUsers, listChangeMsgs) > 0)
                                {   // Increment configuration revision of the master SecManDb
                                    // The two counts are added rather than joined with ||, so both
                                    // properties are always reconciled before this test. The
                                    // revision bump runs inside the same transaction as the
                                    // property updates, and the messages are written only in this
                                    // branch, after the commit.
                                    m_objMstSecManDb.IncrementSecManDbConfigurationRevision();
                                    m_objMstSecManDb.CommitTrans();
                                    boolInTrans = false;
                                    foreach (string sMsg in listChangeMsgs)
                                    {
                                        m_objLog.LogMsg(sMsg);
                                        // Each message gets its own audit transaction, so one
                                        // reconciliation touching several users produces several
                                        // audit entries.
                                        m_objAuditTrail.NewTransaction();
                                        m_objAuditTrail.LogMessage(sMsg);
                                    }
                                }
                                else
                                {
                                    // No successful update: the transaction opened above is still
                                    // committed so it does not stay open, and the revision is left
                                    // unchanged.
                                    m_objMstSecManDb.CommitTrans();
                                    boolInTrans = false;
                                }
                                retVal = ErrCode_Success;
                            } // if (iRetVal>=0)
                            else if (iRetVal == -1)
                            {
                                retVal = ErrCode_SecManDBTooNew;
                            }
                            else
                            {
                                retVal = ErrCode_SecManDBTooOld;
                            }

                            // Reached for each version outcome; the lock release below follows it.
                            objSlvSecManDb.Close();
                        } // if (objSlvSecManDb.Open(sSecManDbPath) == true)
                        else
                        {
                            retVal = ErrCode_FailOpenSecManDB;
                        }
                        // The lock is released on every path that reached this block; after an
                        // exception the catch below releases it.
                        m_objMstSecManDb.ReleaseLock("Exclusive");
                    } // if (m_objMstSecManDb.GetLock("Exclusive", 0))
                }
                else
                {
                    // No copy yet: the master file itself is copied into the folder, and that
                    // helper takes and releases the lock on its own.
                    return CopyMstSecManDbToFolder(sSecManDbFolderPath);
                }
            }
            catch (Exception e)
            {
                // Master users changed before the exception are rolled back with the transaction.
                if (boolInTrans)
                    m_objMstSecManDb.RollbackTrans();
                m_objLog.LogMsg("EXCEPTION SecManDb_Reconcile: " + e.Message);
                if (objSlvSecManDb != null)
                    objSlvSecManDb.Close();
                m_objMstSecManDb.ReleaseLock("Exclusive");
            }
            return retVal;
        } // SecManDb_Reconcile()

        /// <summary>
        /// Prepares a deployed copy from the master under the exclusive lock: resets the item's
        /// DeployedUserProperties rows, records each reachable user's current master 'Login
        /// attempts' value there, then rewrites the copy table by table. Returns 0 only if the
        /// table copy succeeds, and -1 if the lock is refused, the table copy fails or any step
        /// throws. When the copy file does not exist, the master file is copied into the folder
        /// instead.
        /// </summary>
        public int SecManDb_Download(long lSecurityItemId, string sSignUserId, string sSignPassword,
            string sAuthUserId, string sAuthPassword)
        {
            int retVal = ErrCode_GeneralError;
            Recordset rsUsers = null;

            try
            {
                string sSecManDbFolderPath = m_objMstSecManDb.GetSecManDbFolderPath(lSecurityItemId);
                string sSecManDbPath = System.IO.Path.Combine(sSecManDbFolderPath, "SecManDb.ujx");
                if (System.IO.File.Exists(sSecManDbPath))
                {
                    if (m_objMstSecManDb.GetLock("Exclusive", 0))
                    {
                        Command cmd = new Command();
                        cmd.ActiveConnection = m_objMstSecManDb.Connection;
                        cmd.CommandType = CommandTypeEnum.adCmdText;
                        // This parameter stays on cmd, and cmd is reused for the next statements,
                        // so each [SecurityItemIdParam] in them binds to this item Id.
                        cmd.Parameters.Append(cmd.CreateParameter("SecurityItemIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, lSecurityItemId));
                        // Every deployed property row of this item is first set to Null; rows not
                        // refilled below stay Null and are deleted afterwards.
                        string sSQL = "UPDATE DeployedUserProperties SET DeployedUserProperties.[Value] = Null ";
                        sSQL += "WHERE (((DeployedUserProperties.SecurityItemId)=[SecurityItemIdParam]));";
                        cmd.CommandText = sSQL;
                        object nRcds = 0;
                        cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);

                        long lPropertyDefId = m_objMstSecManDb.GetPropertyDefId("USER", "NULL", "Login attempts");

                        // Finds the users reachable from the item: item to zones through
                        // SecurityZoneSecurityItemMap, zones to user groups through
                        // SecurityZoneUserGroupMap, groups to users through UserGroupUserIdMap. A
                        // user in several such groups or zones appears once per path.
                        sSQL = "SELECT UserGroupUserIdMap.UserIdId ";
                        sSQL += "FROM (UserGroups INNER JOIN ((SecurityZones INNER JOIN (SecurityItems ";
                        sSQL += "INNER JOIN SecurityZoneSecurityItemMap ON SecurityItems.Id = SecurityZoneSecurityItemMap.SecurityItemId) ON SecurityZones.Id = SecurityZoneSecurityItemMap.SecurityZoneId) ";
                        sSQL += "INNER JOIN SecurityZoneUserGroupMap ON SecurityZones.Id = SecurityZoneUserGroupMap.SecurityZoneId) ON UserGroups.Id = SecurityZoneUserGroupMap.UserGroupId) ";
                        sSQL += "INNER JOIN UserGroupUserIdMap ON UserGroups.Id = UserGroupUserIdMap.UserGroupId ";
                        sSQL += "WHERE (((SecurityItems.Id)=[SecurityItemIdParam]));";
                        cmd.CommandText = sSQL;
                        nRcds = 0;
                        rsUsers = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                        if ((rsUsers.BOF == false) && (rsUsers.EOF == false))
                            rsUsers.MoveFirst();
                        while (rsUsers.EOF == false)
                        {
                            if (!System.DBNull.Value.Equals(rsUsers.Fields["UserIdId"].Value))
                            {
                                long lUserIdId = Convert.ToInt32(rsUsers.Fields["UserIdId"].Value);
                                // copy the master login attempt counter to the deployed user properties
                                long lValueUpdateTime = 0;
                                string sValue = "";
                                // A user reached twice just has the same row written again,
                                // because UpdateDeployedUserProperty updates an existing row
                                // instead of inserting. A false return or an empty value leaves
                                // the row Null, so the delete below removes it.
                                if (true == m_objMstSecManDb.GetUserPropertyValue(lUserIdId, lPropertyDefId, out sValue, out lValueUpdateTime))
                                {
                                    if (sValue!="")
                                        UpdateDeployedUserProperty(lSecurityItemId, lUserIdId, lPropertyDefId, sValue);
                                }
                            } // if UserId not System.DBNull
                            rsUsers.MoveNext();
                        } // while (rsUsers.EOF == false)
                        rsUsers.Close();

                        // Removes rows for users no longer reachable from the item and for users
                        // whose master value was empty or could not be read.
                        sSQL = "DELETE FROM DeployedUserProperties ";
                        sSQL += "WHERE (((DeployedUserProperties.[SecurityItemId])=[SecurityItemIdParam]) AND ((DeployedUserProperties.[Value]) is Null));";
                        cmd.CommandText = sSQL;
                        nRcds = 0;
                        cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);

                        // A table-copy failure is logged here and only leaves retVal at -1, so
                        // execution still reaches the lock release below.
                        try
                        {
                            // TableNames must be filled before UpdateDatabaseByTable reads it.
                            SetupTableNames();
                            if (UpdateDatabaseByTable(m_objMstSecManDb.SecManDbUjxPath,
                                System.IO.Path.Combine(sSecManDbFolderPath, "SecManDb.ujx")))
                            {
                                retVal = ErrCode_Success;
                            }
                        }
                        catch (Exception e)
                        {
                            m_objLog.LogMsg("EXCEPTION UpdateDatabaseByTable: " + e.Message);
                        }

                        m_objMstSecManDb.ReleaseLock("Exclusive");
                    } // if (m_objMstSecManDb.GetLock("Exclusive", 0))
                }
                else
                {
                    return CopyMstSecManDbToFolder(sSecManDbFolderPath);
                }
            }
            catch
            {
                // State 0 is the closed state, so only a recordset still open when the exception
                // hit is closed before the lock is released.
                if (rsUsers != null && rsUsers.State != 0)
                    rsUsers.Close();
                m_objMstSecManDb.ReleaseLock("Exclusive");
            }

            return retVal;
        }

        /// <summary>
        /// Writes one DeployedUserProperties value for the item, user and property: the row is
        /// updated if it exists and inserted otherwise, so repeated calls for the same three ids
        /// leave one row. Exceptions are logged and not rethrown, so the caller continues without a
        /// failure signal.
        /// </summary>
        public void UpdateDeployedUserProperty(long lSecurityItemId, long lUserIdId, long lPropertyDefId, string sValue)
        {
            try
            {
                bool fUpdate = false;
                Command cmd = new Command();
                cmd.ActiveConnection = m_objMstSecManDb.Connection;
                cmd.CommandType = CommandTypeEnum.adCmdText;
                // Only whether a matching row exists matters; its current value is not used.
                string sSQL = "SELECT DeployedUserProperties.Value FROM DeployedUserProperties WHERE (((DeployedUserProperties.SecurityItemId)=" +
                    lSecurityItemId.ToString() + ") AND ((DeployedUserProperties.UserIdId)=" + lUserIdId.ToString() +
                    ") AND ((DeployedUserProperties.PropertyDefId)=" + lPropertyDefId.ToString() + "));";
                cmd.CommandText = sSQL;
                object nRcds = 0;
                Recordset rsProperty = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                if ((rsProperty.BOF == false) && (rsProperty.EOF == false))
                    rsProperty.MoveFirst();
                if (rsProperty.EOF == false)
                {
                    fUpdate = true;
                }
                rsProperty.Close();
                if (fUpdate)
                {
                    sSQL = "UPDATE DeployedUserProperties SET DeployedUserProperties.[Value] = [ValueParam] ";
                    sSQL += "WHERE (((DeployedUserProperties.[SecurityItemId])=" + lSecurityItemId.ToString() + ") ";
                    sSQL += "AND ((DeployedUserProperties.[UserIdId])=" + lUserIdId.ToString() + ") ";
                    sSQL += "AND ((DeployedUserProperties.[PropertyDefId])=" + lPropertyDefId.ToString() + "));";
                }
                else
                {
                    sSQL = "INSERT INTO DeployedUserProperties ([SecurityItemId], [UserIdId], [PropertyDefId], [Value]) VALUES (" + lSecurityItemId.ToString() + ", ";
                    sSQL += lUserIdId.ToString() + ", " + lPropertyDefId.ToString() + ", [ValueParam]);";
                }
                // A null value is stored as an empty string, and the size is at least 1 so an
                // empty string still gets a positive size: 'abc' gives 3, '' gives 1.
                string sParamValue = sValue ?? "";
                cmd.Parameters.Append(cmd.CreateParameter("ValueParam", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, sParamValue.Length), sParamValue));
                cmd.CommandText = sSQL;
                nRcds = 0;
                cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION UpdateDeployedUserProperty: " + e.Message);
            }
        } // UpdateDeployedUserProperty()

        /// <summary>
        /// Returns 0 only when the destination folder exists, the exclusive lock was taken and the
        /// copy succeeded. File.Copy does not overwrite, so an existing file at the destination
        /// ends in the catch, which releases the lock.
        /// </summary>
        private int CopyMstSecManDbToFolder(string sDestFolderPath)
        {
            int iRtnCd = ErrCode_GeneralError;
            try
            {
                // A missing destination folder or a refused lock leaves the result at -1 with
                // nothing copied.
                if (System.IO.Directory.Exists(sDestFolderPath))
                {
                    if (m_objMstSecManDb.GetLock("Exclusive", 0))
                    {
                        // The copy keeps the master file's own name, placed inside the destination
                        // folder.
                        System.IO.File.Copy(m_objMstSecManDb.SecManDbUjxPath,
                            System.IO.Path.Combine(sDestFolderPath, System.IO.Path.GetFileName(m_objMstSecManDb.SecManDbUjxPath)));
                        iRtnCd = 0;
                        m_objMstSecManDb.ReleaseLock("Exclusive");
                    }
                }
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("Failed to copy " + m_objMstSecManDb.SecManDbUjxPath + " to " + sDestFolderPath + ": " + e.Message);
                m_objMstSecManDb.ReleaseLock("Exclusive");
            }
            return iRtnCd;
        }

        /// <summary>
        /// Applies one user property from a deployed copy to the master. The same query runs
        /// against the copy (RsNew) and the master (RsOld); each copy user is paired with the
        /// master user of the same UserId text, and the master value is overwritten when the copy's
        /// value wins by the rules below. Each attempted update adds a message; only successful
        /// ones add to the returned count and to dicChangedUsers.
        /// </summary>
        public long ReconcileUserProperty(SecManDb objSlvSecManDb, SecurityItem objSecurityItem, string sProperty, Dictionary<long, User> dicChangedUsers, List<string> listChangeMsgs)
        {
            long lCount = 0;

            // Columns by index: 0 is the user's Id, 1 the UserId text, 2 the property value and 3
            // its UpdateTime; the loops below read them by these positions.
            string sSQL = "SELECT UserIds.Id, UserIds.UserId, UserProperties.Value, UserProperties.UpdateTime ";
            sSQL += "FROM UserIds INNER JOIN (PropertyDefs INNER JOIN UserProperties ";
            sSQL += "ON PropertyDefs.Id = UserProperties.PropertyDefId) ";
            sSQL += "ON UserIds.Id = UserProperties.UserIdId ";
            sSQL += "WHERE (((PropertyDefs.Name) = [PropertyNameParam])AND ((PropertyDefs.Type)= 'User') AND ((PropertyDefs.SubType)= 'NULL')) ";
            sSQL += "ORDER BY UserIds.UserId;";

            Command cmd = new Command();
            cmd.ActiveConnection = objSlvSecManDb.Connection;
            cmd.CommandType = CommandTypeEnum.adCmdText;
            cmd.Parameters.Append(cmd.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sProperty));
            cmd.CommandText = sSQL;
            object nRcds = 0;
            Recordset RsNew = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
            if ((RsNew.BOF == false) && (RsNew.EOF == false))
            {
                // Walks to the end and back so the set has been traversed before RecordCount is
                // used as a loop bound.
                RsNew.MoveLast();
                RsNew.MoveFirst();
            }

            // A fresh Command needs its own name parameter even though the SQL text is the same.
            cmd = new Command();
            cmd.ActiveConnection = m_objMstSecManDb.Connection;
            cmd.CommandType = CommandTypeEnum.adCmdText;
            cmd.Parameters.Append(cmd.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sProperty));
            cmd.CommandText = sSQL;
            nRcds = 0;
            Recordset RsOld = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
            if ((RsOld.BOF == false) && (RsOld.EOF == false))
            {
                RsOld.MoveLast();
                RsOld.MoveFirst();
            }

            // No rows for this property in the copy means nothing to reconcile; both sets are
            // closed and 0 is returned.
            if (RsNew.RecordCount == 0)
            {
                RsNew.Close();
                RsOld.Close();
                return 0;
            }

            for (int ii = 0; ii < RsNew.RecordCount; ii++)
            {
                bool bUpdate = false;
                // The master scan restarts for each copy row, so the work grows with the product
                // of both row counts; a copy user with no master counterpart is simply skipped.
                RsOld.MoveFirst();
                for (int jj = 0; jj < RsOld.RecordCount; jj++)
                {
                    if (!System.DBNull.Value.Equals(RsOld.Fields[1].Value) && !System.DBNull.Value.Equals(RsNew.Fields[1].Value))
                    {
                        // Only the first master row with the same UserId is used; the break below
                        // ends the scan whether or not an update happens.
                        if (RsOld.Fields[1].Value == RsNew.Fields[1].Value)
                        {   // same user in the master and the slave SecManDb
                            long lUserIdId = Convert.ToInt32(RsOld.Fields[0].Value);
                            string sUserId = RsOld.Fields[1].Value;
                            User objUser = m_objMstSecManDb.GetUser(lUserIdId);
                            // A NULL value in the copy never overwrites the master.
                            if (!System.DBNull.Value.Equals(RsNew.Fields[2].Value))
                            {
                                string sNewValue = RsNew.Fields[2].Value;
                                // Login attempts: the copy wins only when its count is higher than
                                // the master's and differs from the count recorded as deployed for
                                // this item, or none is recorded. Example: master 2, copy 5,
                                // deployed 2 updates the master to 5; master 0, copy 5, deployed 5
                                // means the copy has not counted since deployment, so the master's
                                // 0 is kept.
                                if (sProperty == "Login attempts")
                                {
                                    // A NULL master count is never replaced by this rule.
                                    if (!System.DBNull.Value.Equals(RsOld.Fields[2].Value))
                                    {
                                        string sOldValue = RsOld.Fields[2].Value;
                                        if (Convert.ToInt64(sNewValue) > Convert.ToInt64(sOldValue))
                                        {   // more attempts in the slave - check against the deployed value
                                            cmd = new Command();
                                            cmd.ActiveConnection = m_objMstSecManDb.Connection;
                                            cmd.CommandType = CommandTypeEnum.adCmdText;
                                            cmd.Parameters.Append(cmd.CreateParameter("SecurityItemIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objSecurityItem.Id));
                                            cmd.Parameters.Append(cmd.CreateParameter("UserIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sUserId));
                                            cmd.Parameters.Append(cmd.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sProperty));

                                            // Reads this item's deployed value for the user and
                                            // property, joined through PropertyDefs and UserIds so
                                            // the user is matched by UserId text rather than by
                                            // Id.
                                            sSQL = "SELECT DeployedUserProperties.Value ";
                                            sSQL += "FROM (DeployedUserProperties INNER JOIN PropertyDefs ";
                                            sSQL += "ON DeployedUserProperties.PropertyDefId = PropertyDefs.Id) ";
                                            sSQL += "INNER JOIN UserIds ON DeployedUserProperties.UserIdId = UserIds.Id ";
                                            sSQL += "WHERE (((DeployedUserProperties.SecurityItemId)=[SecurityItemIdParam]) ";
                                            sSQL += "AND ((UserIds.UserId)=[UserIdParam]) AND ((PropertyDefs.Type)='User') ";
                                            sSQL += "AND ((PropertyDefs.SubType)='NULL') AND ((PropertyDefs.Name)=[PropertyNameParam]));";
                                            cmd.CommandText = sSQL;
                                            nRcds = 0;
                                            Recordset RsErrCount = cmd.Execute(out nRcds, System.Type.Missing, (int)CommandTypeEnum.adCmdUnspecified);
                                            if ((RsErrCount.BOF == false) && (RsErrCount.EOF == false))
                                            {   // User already exists in database
                                                RsErrCount.MoveFirst();
                                                if (RsErrCount.EOF == false)
                                                {   // Record retrieved
                                                    // Compared as numbers, so a deployed '05' and a copy
                                                    // '5' count as equal and cause no update.
                                                    if (Convert.ToInt64(RsErrCount.Fields[0].Value) != Convert.ToInt64(sNewValue))
                                                        bUpdate = true;
                                                }
                                            }
                                            else
                                            {   // user not found in deployed database
                                                bUpdate = true;
                                            }
                                            RsErrCount.Close();
                                        }
                                    }
                                }
                                else
                                {
                                    // Other properties, such as Password, go by UpdateTime: the
                                    // copy wins when its time is later or when only the copy has
                                    // one. Example: master 100, copy 150 updates; copy 90 or a
                                    // NULL copy time keeps the master.
                                    if (!System.DBNull.Value.Equals(RsOld.Fields[3].Value) && !System.DBNull.Value.Equals(RsNew.Fields[3].Value))
                                    {
                                        if (Convert.ToInt64(RsOld.Fields[3].Value) < Convert.ToInt64(RsNew.Fields[3].Value))
                                            bUpdate = true;
                                    }
                                    else if (System.DBNull.Value.Equals(RsOld.Fields[3].Value) && !System.DBNull.Value.Equals(RsNew.Fields[3].Value))
                                    {
                                        bUpdate = true;
                                    }
                                }
                                if (bUpdate)
                                {   // update user properties
                                    string szMsg = "";

                                    // objUser came from the master's Id for this UserId; the value
                                    // written is the copy's text.
                                    if (m_objMstSecManDb.UpdateUserProperty(objUser, sProperty, sNewValue))
                                    {
                                        lCount++;
                                        if (!dicChangedUsers.ContainsKey(objUser.Id))
                                            dicChangedUsers.Add(objUser.Id, objUser);
                                        szMsg = "Reconciliation of " + objSecurityItem.Name + " set " + sProperty + " of " + sUserId;
                                        // Password values never appear in the message (the name
                                        // test ignores case); other properties include the new
                                        // value.
                                        if (string.Compare(sProperty, "Password", true) != 0)
                                            szMsg += " to " + RsNew.Fields[2].Value;
                                    }
                                    else
                                    {
                                        // A failed update still adds a message but adds nothing to
                                        // the count or the dictionary.
                                        szMsg = "Failed reconciliation of " + objSecurityItem.Name + " to set " + sProperty + " of " + sUserId;
                                        if (string.Compare(sProperty, "Password", true) != 0)
                                            szMsg += " to " + RsNew.Fields[2].Value;
                                    } // set value succeeded
                                    listChangeMsgs.Add(szMsg);
                                } // changes found
                            }
                            // Leaving the scan here skips RsOld.MoveNext; the next copy row
                            // restarts it with MoveFirst.
                            break;
                        } // same user
                    }
                    RsOld.MoveNext();
                } // for all master users
                RsNew.MoveNext();
            } // for all slave users

            RsNew.Close();
            RsOld.Close();

            return lCount;
        } // ReconcileUserProperty()

        /// <summary>
        /// Fills TableNames with the tables copied to a deployed database, in processing order.
        /// Each entry is a table name followed by the key fields that sort and match its rows,
        /// comma separated; an empty string ends the list.
        /// </summary>
        private void SetupTableNames()
        {
            Int64 tableno = 0;
            TableNames[tableno] = "Computers,Computer";
            tableno++;
            TableNames[tableno] = "PropertyValueTypes,ValueType";
            tableno++;
            // Configuration has no key fields, so no sort is applied and MatchingRecord accepts
            // any row: master and copy rows are paired in their existing order.
            TableNames[tableno] = "Configuration";
            tableno++;
            TableNames[tableno] = "SecurityZones,Id";
            tableno++;
            TableNames[tableno] = "ActiveDirectoryServers,Id";
            tableno++;
            TableNames[tableno] = "ActiveDirectoryUserGroups,Id";
            tableno++;
            TableNames[tableno] = "UserGroups,Id";
            tableno++;
            TableNames[tableno] = "UserIds,Id";
            tableno++;
            TableNames[tableno] = "SecurityItemTypes,SecurityItemType";
            tableno++;
            TableNames[tableno] = "Regulations,Id";
            tableno++;
            TableNames[tableno] = "PropertyDefs,Id";
            tableno++;
            TableNames[tableno] = "RegulationPropertyDefs,RegulationId,PropertyDefId";
            tableno++;
            TableNames[tableno] = "SecurityItems,Id";
            tableno++;
            // Several key fields together identify a row; here creation date, user and password.
            TableNames[tableno] = "UserPasswordHistory,PasswordCreationDate,UserIdId,Password";
            tableno++;
            TableNames[tableno] = "UserGlobalProperties,Id";
            tableno++;
            TableNames[tableno] = "UserProperties,Id";
            tableno++;
            TableNames[tableno] = "UserGroupUserIdMap,UserGroupId,UserIdId";
            tableno++;
            TableNames[tableno] = "SecurityZoneProperties,Id";
            tableno++;
            TableNames[tableno] = "SecurityZoneSecurityItemMap,SecurityZoneId,SecurityItemId";
            tableno++;
            TableNames[tableno] = "SecurityZoneUserGroupMap,UserGroupSecurityZoneMapId";
            tableno++;
            TableNames[tableno] = "UserGroupProperties,Id";
            tableno++;
            TableNames[tableno] = "UserGroupPropertiesMultiValues,UserGroupPropertiesId,Value";
            tableno++;
            // The terminator lands at index 22 after 22 tables, inside the MAX_TABLES array of
            // 100.
            TableNames[tableno] = "";
        }

        /// <summary>
        /// Copies each listed table from the master connection into the database at strDbPathSlv
        /// inside one transaction on that database. A failing table rolls the whole copy back and
        /// returns false; a failed open also returns false.
        /// </summary>
        private bool UpdateDatabaseByTable(string strDbPathMst, string strDbPathSlv)
        {
            bool retVal = false;
            SecManDb objSlvSecManDb;
            objSlvSecManDb = new SecManDb(m_objLog);
            if (objSlvSecManDb.Open(strDbPathSlv) == true)
            {
                objSlvSecManDb.BeginTrans();
                Int64 tblno=0;
                // Stops at the empty terminator or after MAX_TABLES entries, whichever comes
                // first.
                for (tblno=0; tblno<MAX_TABLES; tblno++)
                {
                    if (TableNames[tblno]=="")
                        break;
                    if (!UpdateDatabaseTable(objSlvSecManDb, tblno))
                    {
                        objSlvSecManDb.RollbackTrans();
                        objSlvSecManDb.Close();
                        return false;
                    }
                }
                // Commit happens only after every listed table succeeded.
                objSlvSecManDb.CommitTrans();
                retVal = true;
                objSlvSecManDb.Close();
            }
            return retVal;
        }

        /// <summary>
        /// Makes one table of the copy equal to the master's through a sorted merge. Both sets are
        /// sorted by the entry's key fields; master rows found in the copy have differing fields
        /// overwritten, copy rows with no master counterpart are deleted, and master rows missing
        /// from the copy are appended at the end. Returns false when the column layouts differ or
        /// any step throws.
        /// </summary>
        private bool UpdateDatabaseTable(SecManDb objSlvSecManDb, Int64 lTableNo)
        {
            bool retVal = true;
            double nBookMark;
            // Bookmarks of master rows that had no match; they are added to the copy only after
            // the walk ends.
            List<double> EmptyDBRecords = new List<double>();
            string strMstTableName = "";
            Recordset rsSlv = null;
            Recordset rsMst = null;
            try
            {
                string strTable = TableNames[lTableNo];
                // An entry starting with '###' is skipped and counted as success.
                if (strTable.Substring(0, 3) == "###")
                    return retVal;

                string[] strTableArray = strTable.Split(',');
                strMstTableName = strTableArray[0].Trim();

                string strSQL = "SELECT * from " + strMstTableName + ";";
                rsSlv = new Recordset();
                // Client-side cursors are what allow the Sort property used below; keyset cursors
                // with optimistic locking let rows be updated, deleted and added through rsSlv.
                rsSlv.CursorLocation = CursorLocationEnum.adUseClient;
                rsSlv.CursorType = CursorTypeEnum.adOpenKeyset;
                rsSlv.LockType = LockTypeEnum.adLockOptimistic;
                rsSlv.Open(strSQL, objSlvSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, (int)CommandTypeEnum.adCmdUnspecified);
                
                if ((rsSlv.BOF == false) && (rsSlv.EOF == false))
                    rsSlv.MoveFirst();

                rsMst = new Recordset();
                rsMst.CursorLocation = CursorLocationEnum.adUseClient;
                rsMst.CursorType = CursorTypeEnum.adOpenKeyset;
                rsMst.LockType = LockTypeEnum.adLockOptimistic;
                rsMst.Open(strSQL, m_objMstSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, (int)CommandTypeEnum.adCmdUnspecified);
                if ((rsMst.BOF == false) && (rsMst.EOF == false))
                    rsMst.MoveFirst();

                // Same column names in the same order are required, because fields are copied by
                // index below.
                if (CheckColumns(rsMst, rsSlv) == false)
                {
                    m_objLog.LogMsg("Unable to deploy to the slave database '" + objSlvSecManDb.SecManDbUjxPath);
                    m_objLog.LogMsg("The master and slave databases contain different definitions of the table '" + strMstTableName);
                    retVal = false;
                }
                else
                {
                    // Create sort object
                    List<string> sKeyFields = new List<string>();
                    string strSort = "";
                    // Builds the sort text from the key fields:
                    // 'RegulationPropertyDefs,RegulationId,PropertyDefId' gives 'RegulationId
                    // ASC,PropertyDefId ASC'. With no key fields the text stays empty.
                    for (int jj = 1; jj < strTableArray.Length; jj++)
                    {
                        string strKeyField = strTableArray[jj].Trim();
                        if (strSort != "")
                            strSort += ",";
                        strSort += strKeyField + " ASC";

                        sKeyFields.Add(strKeyField);
                    }
                    rsMst.Sort = strSort;
                    rsSlv.Sort = strSort;

                    // Trace with master keys 1,3,4 and copy keys 1,2,4,5: 1 matches and is
                    // updated; 3 is not found, so the cursor returns to 2 and 3 is queued; 4 is
                    // found after skipping 2, which is deleted; after the master ends, 5 is
                    // deleted; finally 3 is appended, leaving 1,3,4.
                    while (rsMst.EOF==false)
                    {
                        // check to see if we are at the end of the database being updated
                        if (rsSlv.EOF == true)
                            nBookMark = double.NaN;
                        else
                        {
                            // Remembers where this search starts; NaN marks that the copy cursor
                            // is already at its end.
                            nBookMark = rsSlv.Bookmark;
                        }

                        bool bMatch = false;

                        // search for matching record in the database being updated
                        while (rsSlv.EOF == false)
                        {
                            // The search only moves forward, which relies on both sets being
                            // sorted by the same keys.
                            if (MatchingRecord(rsMst, rsSlv, sKeyFields) == true)
                            {
                                bMatch = true;
                                break;
                            }
                            rsSlv.MoveNext();
                        }

                        // found a match
                        if (bMatch == true)
                        {
                            // delete the records that were skipped before the matching record
                            if (rsSlv.Bookmark != nBookMark)
                            {
                                // Copy rows between the remembered position and the match sort
                                // before the match but matched no master row, so they are deleted
                                // walking backwards down to the remembered row, which is deleted
                                // last; MoveNext then lands back on the matching row.
                                rsSlv.MovePrevious();
                                while (rsSlv.Bookmark != nBookMark)
                                {
                                    rsSlv.Delete(AffectEnum.adAffectCurrent);
                                    rsSlv.MovePrevious();
                                }
                                rsSlv.Delete(AffectEnum.adAffectCurrent);
                                rsSlv.MoveNext();
                            }

                            // now update the record
                            for (int kk = 0; kk < rsMst.Fields.Count; kk++)
                            {
                                // A field is copied when exactly one side is NULL or the values
                                // differ; Update then writes the row even when no field changed.
                                if ((System.DBNull.Value.Equals(rsSlv.Fields[kk].Value) && !System.DBNull.Value.Equals(rsMst.Fields[kk].Value)) ||
                                    (System.DBNull.Value.Equals(rsMst.Fields[kk].Value) && !System.DBNull.Value.Equals(rsSlv.Fields[kk].Value)) ||
                                    (rsSlv.Fields[kk].Value != rsMst.Fields[kk].Value))
                                {   // values are different - need to update the slave database record
                                    rsSlv.Fields[kk].Value = rsMst.Fields[kk].Value;
                                }
                            } // for (int kk = 0; kk < rsMst.Fields.Count; kk++)

                            rsSlv.Update(System.Type.Missing, System.Type.Missing);
                            rsSlv.MoveNext();
                        }
                        else	// add to empty database records
                        {
                            // No match: the cursor goes back to where this search began, so the
                            // next master row searches the same copy rows again; at the end (NaN)
                            // it stays at EOF.
                            if (!double.IsNaN(nBookMark))
                            {	// goto the record where we left off
                                rsSlv.Bookmark = nBookMark;
                            }
                            EmptyDBRecords.Add(rsMst.Bookmark);
                        }
                        rsMst.MoveNext();
                    } // while (rsMst.EOF==false)

                    // Delete anything at the end of rsSlv because the master does not have them.
                    while (rsSlv.EOF == false)
                    {
                        // Copy rows left after the last master row have no master counterpart and
                        // are removed.
                        rsSlv.Delete(AffectEnum.adAffectCurrent);
                        rsSlv.MoveNext();
                    }

                    // Check to see if there are empty records
                    if (EmptyDBRecords.Count > 0)
                    {
                        for (int ii = 0; ii < EmptyDBRecords.Count; ii++)
                        {
                            // goto the record to be added
                            rsMst.Bookmark = EmptyDBRecords[ii];
                            // Fields are copied by index, which CheckColumns made possible by
                            // requiring the same names in the same order.
                            rsSlv.AddNew(System.Type.Missing, System.Type.Missing);
                            for (int jj = 0; jj < rsMst.Fields.Count; jj++)
                            {
                                rsSlv.Fields[jj].Value = rsMst.Fields[jj].Value;
                            }
                            rsSlv.Update(System.Type.Missing, System.Type.Missing);
                        }
                    }
                }
                // Both recordsets are closed on the normal path, whether or not the columns
                // matched.
                rsSlv.Close();
                rsMst.Close();
            }
            catch (Exception e)
            {
                if (rsSlv!=null)
                    rsSlv.Close();
                if (rsMst!=null)
                    rsMst.Close();
                // Any exception marks the table as failed, which makes UpdateDatabaseByTable roll
                // back the whole copy.
                retVal = false;
                m_objLog.LogMsg("Error updating table " + strMstTableName + ": " + e.Message);
            }

            return retVal;
        } // UpdateDatabaseTable()

        /// <summary>
        /// Tables are treated as compatible only when their column counts are equal and their names
        /// match position by position.
        /// </summary>
        bool CheckColumns(Recordset rs1, Recordset rs2)
        {
            bool retVal = true;
            try {
                if (rs1.Fields.Count != rs2.Fields.Count)
                {
                    retVal = false;
                }
                else
                {
                    for (int jj=0; jj<rs1.Fields.Count; jj++)
                    {
                        if (rs1.Fields[jj].Name != rs2.Fields[jj].Name)
                        {
                            retVal = false;
                            break;
                        }
                    }
                }
            }
            catch
            {
                // Any exception while reading field information counts as incompatible.
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// True when each named key field holds the same value in the current master and copy rows.
        /// An empty key list matches any pair, and an exception such as a missing field name gives
        /// false.
        /// </summary>
        bool MatchingRecord(Recordset rsMst, Recordset rsSlv, List<string> sKeyFieldsArray)
        {
            bool retVal = true;
            try
            {
                for (int ii = 0; ii < sKeyFieldsArray.Count; ii++)
                {
                    if (rsMst.Fields[sKeyFieldsArray[ii]].Value != rsSlv.Fields[sKeyFieldsArray[ii]].Value)
                    {
                        retVal = false;
                        break;
                    }
                }
            }
            catch
            {
                retVal = false;
            }
            return retVal;
        } // MatchingRecord()
    }
}
