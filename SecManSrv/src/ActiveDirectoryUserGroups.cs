/*
 * Synchronises the security database's user ids and group memberships with the members of the
 * directory groups linked to each user group. Update reads two global options and then loads every
 * linked group with its domain, service credentials (the password is decrypted by a native
 * routine) and directory group name. It reports groups dropped since the previous call by
 * comparing against m_listExistingUserGroups. For each group it compares the database members with
 * the directory members and works out which users to update, add and remove. Those changes are
 * applied under an exclusive lock in one transaction per group, by private helpers that run ADO
 * commands on the shared connection and append change messages to a list. The messages reach the
 * log and audit trail only after the commit.
 */
using System;
using System.Collections.Generic;

using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

using ADODB;

using System.DirectoryServices.AccountManagement;

namespace SecManSrv
{
    /// <summary>
    /// Keeps state between calls of Update: the two option values and the group list from the
    /// previous pass. That list is what lets a later call report groups that have disappeared from
    /// the configuration.
    /// </summary>
    class ActiveDirectoryUserGroups
    {
        /// <summary>
        /// Receives one new transaction and one message per committed change made by Update.
        /// </summary>
        private AuditTrail m_objAuditTrail;
        private Log m_objLog;
        /// <summary>
        /// Supplies the shared ADO connection, the exclusive lock, transactions and user lookups
        /// used throughout.
        /// </summary>
        private SecManDb m_objMstSecManDb;
        /// <summary>
        /// Groups loaded by the last successful group read. It starts empty, so the first call
        /// reports no group as removed. Each time the read succeeds, the new list replaces it
        /// wholesale.
        /// </summary>
        private List<UserGroup> m_listExistingUserGroups = new List<UserGroup>();
        /// <summary>
        /// Set from the "Keep retired User Ids" option at the start of each Update. RemoveUser
        /// reads it to choose between disabling and deleting a user that no longer belongs to any
        /// group.
        /// </summary>
        private bool m_boolKeepRetiredUsers;
        /// <summary>
        /// Reset and reloaded from the "Max login attempts" option on each Update. A failed read of
        /// this option aborts the rest of that call.
        /// </summary>
        private int m_iMaxLoginAttempts;

        /// <summary>
        /// Native routine that decrypts a stored password into the caller's StringBuilder, bounded
        /// by the buffer length argument. It returns a count that Update uses as the length of the
        /// password string.
        /// </summary>
        [DllImport("SecManDLL.dll", EntryPoint = "_SecManDLL71@16")]
        private static extern int smd_DecryptPassword(string sUserId, string sEncryptedPassword, StringBuilder sbDecryptedPassword, int iBufferLen);

        /// <summary>
        /// Only stores references to the shared log, audit trail and database wrapper. No database
        /// or directory work happens until Update is called.
        /// </summary>
        public ActiveDirectoryUserGroups(Log objLog, AuditTrail objAuditTrail, SecManDb objMstSecManDb)
        {
            m_objLog = objLog;
            m_objAuditTrail = objAuditTrail;
            m_objMstSecManDb = objMstSecManDb;
        }

        /// <summary>
        /// Clears the last message the shared log holds for this group. It uses the fixed source
        /// tag "ActDir" and the user group id, the same pair LogNewMsg writes under.
        /// </summary>
        private void ClearLastLogMsg(int iId)
        {
            m_objLog.ClearLastMsg("ActDir", iId);
        }

        /// <summary>
        /// Writes a per-group message under source "ActDir", keyed by the user group id, so
        /// messages about different groups are kept apart.
        /// </summary>
        private void LogNewMsg(int iId, string sMsg)
        {
            m_objLog.LogNewMsg("ActDir", iId, sMsg);
        }

        /// <summary>
        /// Runs one synchronisation pass, in which each stage runs only if the previous one
        /// succeeded: read the options, read the group configuration, report dropped groups, then
        /// for each group read database members, read directory members, diff and apply. boolResult
        /// is set back to true at the start of each group, so a failure in one group does not stop
        /// the others. The flag chooses the SAM account name over the UPN prefix when an account
        /// has both.
        /// </summary>
        public void Update(bool boolActiveDirectoryPreWindows2000)
        {
            bool boolResult = true;

            List<UserGroup> listObtainedUserGroups;

            #region "Keep retired User Ids"

            // Get "Keep retired User Ids" configuration option...........................
            m_boolKeepRetiredUsers = false;
            // The flag is cleared before the read. A missing row, a NULL value or any value other
            // than "True" therefore leaves users that belong to no group to be deleted rather than
            // kept.
            try
            {
                Recordset objRecordset = new Recordset();

                // Select keep retired user ids configuration option property value
                string sSQL;
                // Looks up a global user property through its definition name; only the first
                // matching row's Value is used.
                sSQL = "SELECT UserGlobalProperties.Value ";
                sSQL += "FROM PropertyDefs INNER JOIN UserGlobalProperties ON PropertyDefs.Id = UserGlobalProperties.PropertyDefId ";
                sSQL += "WHERE(((PropertyDefs.Name) = 'Keep retired User Ids'));";

                // Opens a keyset cursor with optimistic locking on the shared connection; every
                // recordset read in this method uses the same Open pattern.
                objRecordset.Open(sSQL, m_objMstSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, -1);

                // Moves to the first row only when the recordset has rows. The EOF test that
                // follows then tells an empty result apart from a found value.
                if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                {
                    objRecordset.MoveFirst();
                }

                // The comparison below ignores case, so "true" and "TRUE" also turn on keeping
                // retired users, while values such as "Yes" or "1" do not.
                if (objRecordset.EOF == false)
                {
                    if (!System.DBNull.Value.Equals(objRecordset.Fields[0].Value)) // Safety first
                    {
                        // If the value is 'True' then keep retired user in the database, else delete it
                        if (string.Compare(objRecordset.Fields[0].Value, "True", true) == 0)
                        {
                            m_boolKeepRetiredUsers = true;
                        }
                    }
                }

                objRecordset.Close();
            }
            catch (Exception objException)
            {
                // Any exception here, such as a lost connection, skips every later stage of this
                // call. m_listExistingUserGroups is left as it was.
                boolResult = false;
                m_objLog.LogMsg("EXCEPTION Keep retired User Ids: " + objException.Message);
            }
            #endregion

            # region "Max login attempts"
            // Reached only if the first option was read without an exception.
            if (boolResult)
            {
                // Get "Max login attempts" configuration option........................
                m_iMaxLoginAttempts = 0;
                try
                {
                    Recordset objRecordset = new Recordset();

                    // Select max login attempts configuration option property value
                    string sSQL;
                    sSQL = "SELECT UserGlobalProperties.Value ";
                    sSQL += "FROM PropertyDefs INNER JOIN UserGlobalProperties ON PropertyDefs.Id = UserGlobalProperties.PropertyDefId ";
                    sSQL += "WHERE(((PropertyDefs.Name) = 'Max login attempts'));";

                    objRecordset.Open(sSQL, m_objMstSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, -1);

                    if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                    {
                        objRecordset.MoveFirst();
                    }

                    if (objRecordset.EOF == false)
                    {
                        if (!System.DBNull.Value.Equals(objRecordset.Fields[0].Value)) // Safety first
                        {
                            // A non-numeric value makes Convert.ToInt32 throw. The catch below
                            // turns that into an aborted pass.
                            m_iMaxLoginAttempts = Convert.ToInt32(objRecordset.Fields[0].Value);
                        }
                    }

                    objRecordset.Close();

                }
                catch (Exception objException)
                {
                    boolResult = false;
                    m_objLog.LogMsg("EXCEPTION Max login attempts: " + objException.Message);
                }
            }
            #endregion

            // Obtain data from ADODB...............................................
            listObtainedUserGroups = new List<UserGroup>();
            if (boolResult)
            {
                // Cleared first and set back to true only after the whole recordset has been read.
                // An exception mid-read therefore leaves it false, and the group list from the
                // previous pass stays in place.
                boolResult = false;
                try
                {
                    Recordset objRecordset = new Recordset();

                    // Obtain group domain users info
                    string sSQL;
                    // Returns one row per user group linked to a directory group: the user group's
                    // id and name, the directory server's domain name and service credentials, and
                    // the directory group name to look up.
                    sSQL = "SELECT UserGroups.Id, UserGroups.UserGroup, ActiveDirectoryServers.DomainName, ActiveDirectoryServers.UserId, ActiveDirectoryServers.UserPassword, ActiveDirectoryUserGroups.UserGroup ";
                    sSQL += "FROM (ActiveDirectoryServers INNER JOIN ActiveDirectoryUserGroups ON ActiveDirectoryServers.Id = ActiveDirectoryUserGroups.ActiveDirectoryServerId) INNER JOIN UserGroups ON ActiveDirectoryUserGroups.Id = UserGroups.ActiveDirectoryUserGroupId;";

                    objRecordset.Open(sSQL, m_objMstSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, -1);

                    if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                    {
                        objRecordset.MoveFirst();
                    }

                    // Every row yields a UserGroup, even when some columns are NULL. A NULL column
                    // leaves that property at whatever UserGroup starts it with.
                    while (objRecordset.EOF == false)
                    {
                        // Copy active directory user group info
                        UserGroup objUserGroup = new UserGroup();

                        if (!System.DBNull.Value.Equals(objRecordset.Fields[0].Value)) // Safety first
                        {
                            objUserGroup.Id = Convert.ToInt32(objRecordset.Fields[0].Value);
                        }

                        if (!System.DBNull.Value.Equals(objRecordset.Fields[1].Value)) // Safety first
                        {
                            objUserGroup.Name = Convert.ToString(objRecordset.Fields[1].Value);
                        }

                        if (!System.DBNull.Value.Equals(objRecordset.Fields[2].Value)) // Safety first
                        {
                            objUserGroup.DomainName = Convert.ToString(objRecordset.Fields[2].Value);
                        }

                        if (!System.DBNull.Value.Equals(objRecordset.Fields[3].Value)) // Safety first
                        {
                            objUserGroup.UserId = Convert.ToString(objRecordset.Fields[3].Value);
                        }

                        if (!System.DBNull.Value.Equals(objRecordset.Fields[4].Value)) // Safety first
                        {
                            // The returned count is used directly as the length. A count below
                            // zero or above the buffer's content length makes ToString throw; the
                            // catch below logs it and abandons the whole group read for this pass.
                            StringBuilder sbPassword = new StringBuilder(255);
                            // objUserGroup.UserId is filled from column 3 just above, so that
                            // column must be read before this call, which passes it as the first
                            // argument.
                            int iResult = smd_DecryptPassword(objUserGroup.UserId, Convert.ToString(objRecordset.Fields[4].Value), sbPassword, 255);

                            objUserGroup.Password = sbPassword.ToString(0, iResult);
                        }

                        if (!System.DBNull.Value.Equals(objRecordset.Fields[5].Value)) // Safety first
                        {
                            objUserGroup.ActiveDirectoryUserGroup = Convert.ToString(objRecordset.Fields[5].Value);
                        }

                        listObtainedUserGroups.Add(objUserGroup);
                        objRecordset.MoveNext();
                    }

                    // Close the recordset
                    objRecordset.Close();
                    boolResult = true;
                }
                catch (Exception objException)
                {
                    m_objLog.LogMsg("EXCEPTION Getting active directory user groups: " + objException.Message);
                }
            }


            // Remove old user groups
            if (boolResult)
            {
                // Removes from the previous pass's list every group whose id is still configured,
                // leaving only the groups that have gone. For example, previous ids {1,2,3} and
                // current ids {2,3,4} leave {1}, which the next loop reports.
                for (int t = 0; t < listObtainedUserGroups.Count; t++)
                {
                    UserGroup objNewUserGroup = listObtainedUserGroups[t];

                    // RemoveAt(i--) steps the index back so the element that slides into slot i is
                    // not skipped.
                    for (int i = 0; i < m_listExistingUserGroups.Count; i++)
                    {
                        UserGroup objOldUserGroup = m_listExistingUserGroups[i];

                        // Find old user groups
                        if (objNewUserGroup.Id == objOldUserGroup.Id)
                        {
                            // Remove old user group
                            m_listExistingUserGroups.RemoveAt(i--);
                        }
                    }
                }

                // For each dropped group, the per-group log message is cleared and a plain log
                // line is written. Nothing in the database is changed for that group here.
                for (int i = 0; i < m_listExistingUserGroups.Count; i++)
                {
                    UserGroup objOldUserGroup = m_listExistingUserGroups[i];
                    ClearLastLogMsg(objOldUserGroup.Id);
                    m_objLog.LogMsg("Active directory group " + objOldUserGroup.ActiveDirectoryUserGroup + " on domain " + objOldUserGroup.DomainName + " no longer configured");
                }

                // The new list becomes the baseline the next call compares against.
                m_listExistingUserGroups = listObtainedUserGroups;
            }

            if (boolResult)
            {
                // Each configured group is processed independently, using the same objects now
                // held in m_listExistingUserGroups.
                foreach (UserGroup objUserGroup in listObtainedUserGroups)
                {
                    // Reset per group so that a failure in an earlier group does not skip the
                    // later ones.
                    boolResult = true;

                    // Get database user information............................................
                    try
                    {
                        // Obtain users info
                        Recordset objRecordset = new Recordset();

                        string sSQL;
                        // Reads the current database members of this group through the
                        // UserGroupUserIdMap link table.
                        sSQL = "SELECT UserIds.Id, UserIds.UserId ";
                        sSQL += "FROM UserIds INNER JOIN(UserGroups INNER JOIN UserGroupUserIdMap ON UserGroups.Id = UserGroupUserIdMap.UserGroupId) ON UserIds.Id = UserGroupUserIdMap.UserIdId ";
                        sSQL += "WHERE(((UserGroups.Id) = {0}));";

                        // The group id is an integer read from the database and is formatted
                        // straight into the SQL text.
                        objRecordset.Open(string.Format(sSQL, objUserGroup.Id), m_objMstSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, -1);

                        if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                        {
                            objRecordset.MoveFirst();
                        }

                        while (objRecordset.EOF == false)
                        {
                            User objUser = null;

                            if (!System.DBNull.Value.Equals(objRecordset.Fields[0].Value)) // Safety first
                            {
                                // Loads the full user, including Retired, Enabled and
                                // LoginAttempts, which the diff below compares.
                                objUser = m_objMstSecManDb.GetUser(objRecordset.Fields[0].Value);
                            }

                            // Members are keyed by upper-cased user id, so comparison with the
                            // directory ids ignores case.
                            if (objUser != null)
                            {
                                // Add user..............
                                objUserGroup.Users.Add(objUser.UserId.ToUpper(), objUser);
                            }

                            objRecordset.MoveNext();
                        }

                        objRecordset.Close();
                    }
                    catch (Exception objException)
                    {
                        // An error here skips the directory lookup and the diff for this group
                        // only.
                        m_objLog.LogMsg("EXCEPTION Getting existing users for group " + objUserGroup.Name + ": " + objException.Message);
                        boolResult = false;
                    }

                    // Holds the directory members of this group, keyed by upper-cased derived user
                    // id. It is filled only when the directory lookup succeeds.
                    Dictionary<string, User> dictUsers = new Dictionary<string, User>();

                    // Connect to active directory and get "users".............................
                    if (boolResult)
                    {
                        // Binds to the domain with the stored service credentials. A bad domain
                        // name, bad credentials or an unreachable server show up as an exception,
                        // which the catch below logs as a per-group message.
                        try
                        {
                            // Connect to ActiveDirectory
                            using (PrincipalContext objPrincipalContext = new PrincipalContext(ContextType.Domain, objUserGroup.DomainName, objUserGroup.UserId, objUserGroup.Password))
                            {
                                // Find group
                                using (GroupPrincipal objGroup = GroupPrincipal.FindByIdentity(objPrincipalContext, objUserGroup.ActiveDirectoryUserGroup))
                                {
                                    // FindByIdentity returns null when no group matches the
                                    // configured name. That case is logged and the diff is
                                    // skipped, so no database users are removed because of an
                                    // unresolved group.
                                    if (objGroup == null)
                                    {
                                        string sMsg;
                                        sMsg = "Failed to communicate to active directory group " + objUserGroup.ActiveDirectoryUserGroup + " on domain " + objUserGroup.DomainName;
                                        LogNewMsg(objUserGroup.Id, sMsg);

                                        boolResult = false;
                                    }
                                    else
                                    {
                                        string sMsg;
                                        sMsg = "Communicated to active directory group " + objUserGroup.ActiveDirectoryUserGroup + " on domain " + objUserGroup.DomainName;
                                        LogNewMsg(objUserGroup.Id, sMsg);

                                        // Get members of a group
                                        using (PrincipalSearchResult<Principal> objMembers = objGroup.GetMembers(true))
                                        {
                                            // GetMembers(true) also returns members of nested
                                            // groups, so a user reached through a subgroup counts
                                            // as a member of this group.
                                            for (int i = 0; i < objMembers.Count(); i++)
                                            {
                                                // Get member
                                                using (Principal objPrincipal = objMembers.ElementAt(i))
                                                {
                                                    // Convert to a user member; other members, such as
                                                    // computer accounts, are skipped
                                                    using (UserPrincipal objUser = objPrincipal as UserPrincipal)
                                                    {
                                                        // Non-user principals are skipped. continue still
                                                        // disposes the principal, because leaving the using
                                                        // blocks disposes it.
                                                        if (objUser == null)
                                                            continue;
                                                        // Add the user
                                                        User objDBUser = new User();

                                                        // Prepare user UPN and SAM account and use the domain version
                                                        string sUserPrincipalName = "";
                                                        if (objUser.UserPrincipalName != null)
                                                        {
                                                            sUserPrincipalName = objUser.UserPrincipalName;
                                                            int iIndex = sUserPrincipalName.IndexOf("@");
                                                            if (iIndex >= 0)
                                                            {
                                                                sUserPrincipalName = sUserPrincipalName.Remove(iIndex);
                                                            }
                                                            sUserPrincipalName = sUserPrincipalName.Trim();
                                                        }
                                                        string sSamAccountName = "";
                                                        if (objUser.SamAccountName != null)
                                                        {
                                                            sSamAccountName = objUser.SamAccountName.Trim();
                                                        }

                                                        // We can only handle operators using up 1-255 single byte characters so we need to stick to users satisfying this
                                                        // For Windows 2000 and below we need to use the SamAccountName
                                                        // So a simple check is to see if both UPN (without domain) and SAM exist and are the same - if so ideal
                                                        // Else handled SAM and UPN differently
                                                        if ((sUserPrincipalName.Length > 0) && (sSamAccountName.Length > 0))
                                                        {
                                                            // When both names exist, the flag decides: true uses
                                                            // the SAM account name, false the UPN prefix. When
                                                            // only the SAM name exists it is used; otherwise the
                                                            // UPN prefix is used, which is an empty string when
                                                            // there is no UPN either.
                                                            if (boolActiveDirectoryPreWindows2000)
                                                            {
                                                                objDBUser.UserId = sSamAccountName;
                                                            }
                                                            else
                                                            {
                                                                objDBUser.UserId = sUserPrincipalName;
                                                            }
                                                        }
                                                        else if (sSamAccountName.Length > 0)
                                                        {
                                                            objDBUser.UserId = sSamAccountName;
                                                        }
                                                        else
                                                        {
                                                            objDBUser.UserId = sUserPrincipalName;
                                                        }

                                                        // FullName mirrors the chosen id, including its
                                                        // case. A change of case in the directory therefore
                                                        // shows up as a FullName difference in the diff,
                                                        // even though the key stays the same.
                                                        objDBUser.FullName = objDBUser.UserId;
                                                        // A directory account whose Enabled value is null is
                                                        // treated as enabled.
                                                        objDBUser.Enabled = (!(objUser.Enabled.HasValue) || objUser.Enabled.Value);
                                                        // Only two values result: -1 for a locked-out
                                                        // account and 0 otherwise. These are the values
                                                        // written to "Login attempts".
                                                        objDBUser.LoginAttempts = (objUser.IsAccountLockedOut()) ? -1 : 0; // Unfortunately AD doesn't indicate how many failed attempts
                                                        objDBUser.Domain = objUserGroup.DomainName;

                                                        // If more than one user is mapped to the same UserId, ignore the user
                                                        // There is not other way that we can map a user to AD user
                                                        string sKey = objDBUser.UserId.ToUpper();
                                                        // When two members produce the same key, the first
                                                        // one enumerated wins and later ones are dropped
                                                        // without a log entry. For example, one account's
                                                        // SAM name "abc" and another account's UPN prefix
                                                        // "ABC" both map to key "ABC".
                                                        if (dictUsers.ContainsKey(sKey) == false)
                                                        {
                                                            dictUsers.Add(sKey, objDBUser);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception objException)
                        {
                            // Any failure inside the directory block, including errors while
                            // enumerating members, abandons the diff for this group. dictUsers may
                            // be partly filled but is not used.
                            string sMsg;
                            sMsg = "Failed to communicate to active directory group " + objUserGroup.ActiveDirectoryUserGroup + " on domain " + objUserGroup.DomainName + ": " + objException.Message;
                            LogNewMsg(objUserGroup.Id, sMsg);
                            boolResult = false;
                        }
                    }


                    // Manage the difference in users between AD and SM
                    if (boolResult)
                    {
                        // Build list of active directory user ids
                        List<string> listActiveDirectoryUserIds = new List<string>();
                        // Both lists hold upper-cased keys, so Contains and the dictionary lookups
                        // below match regardless of case.
                        for (int i = 0; i < dictUsers.Count; i++)
                        {
                            listActiveDirectoryUserIds.Add(dictUsers.Keys.ElementAt(i));
                        }


                        // Build list of database user ids
                        List<string> listExistingUserIds = new List<string>();
                        for (int i = 0; i < objUserGroup.Users.Count; i++)
                        {
                            listExistingUserIds.Add(objUserGroup.Users.Keys.ElementAt(i));
                        }
                        // Collects ids present on both sides whose stored values differ from the
                        // directory values.
                        List<string> listUserIdsToBeUpdated = new List<string>();

                        // List the user ids in both list
                        for (int i = 0; i < listExistingUserIds.Count; i++)
                        {
                            // Find the corresponding active directory
                            string sDBUserId = listExistingUserIds[i];
                            // Ids found on both sides are taken out of both lists. Afterwards the
                            // directory list holds ids to add and the database list holds ids to
                            // remove. For example, database {A,B} and directory {B,C}: B is
                            // compared, A stays for removal and C stays for addition.
                            if (listActiveDirectoryUserIds.Contains(sDBUserId))
                            {
                                // Retired users are matched here, so they are neither added nor
                                // removed, but they are never scheduled for an update.
                                User objDBUser = objUserGroup.Users[sDBUserId];

                                // Ignore retired user...
                                if (objDBUser.Retired == false)
                                {
                                    User objADUser = dictUsers[sDBUserId];

                                    // Only the three fields the directory side sets are compared.
                                    if ((objDBUser.FullName != objADUser.FullName) ||
                                        (objDBUser.Enabled != objADUser.Enabled) ||
                                        (objDBUser.LoginAttempts != objADUser.LoginAttempts))
                                    {
                                        // Schedule user for update
                                        listUserIdsToBeUpdated.Add(sDBUserId);
                                    }
                                }

                                listActiveDirectoryUserIds.Remove(sDBUserId);
                                listExistingUserIds.RemoveAt(i);
                                // Steps the index back after RemoveAt so that the next id is not
                                // skipped.
                                i--;
                            }
                        }

                        // Remove any retired users from lists..............................
                        for (int i = 0; i < listActiveDirectoryUserIds.Count; i++)
                        {
                            string sUserId = listActiveDirectoryUserIds[i];

                            // A directory id whose existing database record is retired is not
                            // added to this group. An id with no record counts as not retired and
                            // stays in the list for adding.
                            if (UserIsRetired(sUserId))
                            {
                                listActiveDirectoryUserIds.RemoveAt(i);
                                i--;
                            }
                        }

                        for (int i = 0; i < listExistingUserIds.Count; i++)
                        {
                            string sUserId = listExistingUserIds[i];

                            // Retired database members are left mapped to the group rather than
                            // removed.
                            if (objUserGroup.Users[sUserId].Retired == true)
                            {
                                listExistingUserIds.RemoveAt(i);
                                i--;
                            }
                        }

                        // Nothing is locked or written when the group already matches the
                        // directory.
                        if ((listExistingUserIds.Count > 0) || (listActiveDirectoryUserIds.Count > 0) || (listUserIdsToBeUpdated.Count > 0))
                        {
                            // If the exclusive lock cannot be obtained, the group's changes are
                            // not applied in this pass. ReleaseLock is called only on the path
                            // where GetLock succeeded.
                            if (m_objMstSecManDb.GetLock("Exclusive", 0))
                            {
                                try
                                {
                                    // Make sure that the UserGroup still exists since we are updating it
                                    Recordset objRecordset = new Recordset();

                                    string sSQL;
                                    // Under the lock, checks again that the group is still linked
                                    // to a directory group. A stored link id of zero or less
                                    // cancels the changes, while a missing row or a NULL value
                                    // leaves boolResult true and the changes go ahead.
                                    sSQL = "SELECT UserGroups.ActiveDirectoryUserGroupId FROM UserGroups WHERE (((UserGroups.Id) = {0}));";

                                    objRecordset.Open(string.Format(sSQL, objUserGroup.Id), m_objMstSecManDb.Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, -1);

                                    if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                                    {
                                        objRecordset.MoveFirst();
                                    }

                                    if (objRecordset.EOF == false)
                                    {
                                        if (!System.DBNull.Value.Equals(objRecordset.Fields[0].Value)) // Safety first
                                        {
                                            if (Convert.ToInt32(objRecordset.Fields[0].Value) <= 0)
                                            {
                                                boolResult = false;
                                            }
                                        }
                                    }

                                    objRecordset.Close();

                                }
                                catch
                                {
                                    // Any error in this check skips the changes but still reaches
                                    // ReleaseLock below.
                                    boolResult = false;
                                }

                                if (boolResult)
                                {
                                    // List changes
                                    List<string> listMsg = new List<string>();

                                    // All database changes for this group share one transaction.
                                    // Change messages are collected in listMsg and published only
                                    // after the commit, so a rollback leaves no log or audit
                                    // entries for changes that were undone.
                                    m_objMstSecManDb.BeginTrans();
                                    try
                                    {
                                        // Update the existing users
                                        for (int i = 0; i < listUserIdsToBeUpdated.Count; i++)
                                        {
                                            string sUserId = listUserIdsToBeUpdated[i];
                                            User objDBUser = objUserGroup.Users[sUserId];
                                            User objADUser = dictUsers[sUserId];

                                            // The first failing update stops the loop. Every later
                                            // stage then sees boolResult false, and the
                                            // transaction is rolled back.
                                            boolResult = UpdateUser(objDBUser, objADUser, listMsg);

                                            if (boolResult == false)
                                            {
                                                break;
                                            }
                                        }

                                        // Add new user
                                        if (boolResult)
                                        {
                                            // Add the new users
                                            for (int i = 0; i < listActiveDirectoryUserIds.Count; i++)
                                            {
                                                string sUserId = listActiveDirectoryUserIds[i];
                                                User objADUser = dictUsers[sUserId];

                                                User objUser = null;

                                                // See if the user has already been added
                                                long lUserIdId = m_objMstSecManDb.GetUserIdId(objADUser.UserId);
                                                if (lUserIdId != 0)
                                                {
                                                    // Get the user
                                                    objUser = m_objMstSecManDb.GetUser(lUserIdId);

                                                    if (objUser != null)
                                                    {
                                                        // Update
                                                        boolResult = UpdateUser(objUser, objADUser, listMsg);
                                                    }
                                                    else
                                                    {
                                                        // A record id whose user cannot be loaded counts as
                                                        // a failure and rolls back the whole group.
                                                        boolResult = false;
                                                    }
                                                }
                                                else
                                                {
                                                    // Add user
                                                    objUser = AddUser(objADUser, listMsg);
                                                    // AddUser also returns null for reserved ids and for
                                                    // ids with invalid characters. A single such
                                                    // directory member therefore makes this group's
                                                    // whole transaction roll back.
                                                    if (objUser == null)
                                                    {
                                                        boolResult = false;
                                                    }
                                                }

                                                if (boolResult)
                                                {
                                                    // Associate the user to a group user group
                                                    boolResult = AddUserToGroup(objUser, objUserGroup, listMsg);
                                                }

                                                // If failed to add user and or map it to group
                                                if (boolResult == false)
                                                {
                                                    break;
                                                }
                                            }
                                        }

                                        // Remove existing users
                                        if (boolResult == true)
                                        {
                                            // Remove the existing users
                                            for (int i = 0; i < listExistingUserIds.Count; i++)
                                            {
                                                string sUserId = listExistingUserIds[i];

                                                // Remove mapping between a user and the user group
                                                User objUser = objUserGroup.Users[sUserId];
                                                // The mapping is removed before the membership check
                                                // below, so UserAllocatedToGroups sees only the
                                                // user's other groups.
                                                boolResult = RemoveUserFromGroup(objUserGroup, objUser, listMsg);
                                                if (boolResult == false)
                                                {
                                                    break;
                                                }

                                                // If user is not allocated to any other groups, delete the user
                                                if (UserAllocatedToGroups(objUser) == false)
                                                {
                                                    boolResult = RemoveUser(objUser, listMsg);
                                                    if (boolResult == false)
                                                    {
                                                        break;
                                                    }
                                                }
                                            }
                                        }

                                        if (boolResult == true)
                                        {
                                            // Update SecManDb configuration revision number
                                            boolResult = m_objMstSecManDb.IncrementSecManDbConfigurationRevision();
                                        }

                                        if (boolResult == true)
                                        {
                                            m_objMstSecManDb.CommitTrans();

                                            // Each message is logged and given its own audit-trail
                                            // transaction. They appear in the order the changes
                                            // were made: updates, then additions, then removals.
                                            foreach (string sMsg in listMsg)
                                            {
                                                m_objLog.LogMsg(sMsg);

                                                m_objAuditTrail.NewTransaction();
                                                m_objAuditTrail.LogMessage(sMsg);
                                            }
                                        }
                                        else
                                        {
                                            // Failed to update user details
                                            m_objMstSecManDb.RollbackTrans();
                                        }

                                    }
                                    catch (Exception objException)
                                    {
                                        // Rolls back everything done for this group; the messages
                                        // collected so far are discarded.
                                        m_objMstSecManDb.RollbackTrans();
                                        m_objLog.LogMsg("EXCEPTION Failed to update user group: '" + objUserGroup.Name + "': " + objException.Message);
                                    }
                                }


                                // Reached on every path after a successful GetLock, including a
                                // failed check and a rolled-back transaction.
                                m_objMstSecManDb.ReleaseLock("Exclusive");
                            }
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Returns false for an id that has no user record or whose record cannot be loaded.
        /// </summary>
        private bool UserIsRetired(string sUserId)
        {
            bool boolResult = false;

            // A zero record id is taken to mean there is no such user, which is reported as not
            // retired.
            long lUserIdId = m_objMstSecManDb.GetUserIdId(sUserId);
            if (lUserIdId != 0)
            {
                User objUser = m_objMstSecManDb.GetUser(lUserIdId);

                if (objUser != null)
                    boolResult = objUser.Retired;
            }

            return boolResult;
        }

        /// <summary>
        /// Writes to the database only the properties that differ between the stored user and the
        /// directory values, one UPDATE per property, adding a message for each change. A retired
        /// user is left untouched, yet the method still returns true. It returns false only after a
        /// logged exception, and the caller then rolls back the group.
        /// </summary>
        private bool UpdateUser(User objUser, User objADUser, List<string> sMsgs)
        {
            bool boolResult = false;
            try
            {
                if (objUser.Retired == false)
                {
                    // Command object used to executes multiple statements
                    Command objCommand = new Command();
                    objCommand.ActiveConnection = m_objMstSecManDb.Connection;
                    objCommand.CommandType = CommandTypeEnum.adCmdText;

                    // The three parameters are appended in the order their bracketed names appear
                    // in the SQL below. ADO binds command parameters by position unless named
                    // binding is enabled, so this order has to match.
                    objCommand.Parameters.Append(objCommand.CreateParameter("ValueParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, ""));
                    objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));
                    objCommand.Parameters.Append(objCommand.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, ""));

                    // Update user properties
                    string sSQL;
                    // One statement is reused for every property. The timestamp is fixed into the
                    // text once, and only ValueParam and PropertyNameParam change between
                    // executions.
                    sSQL = "UPDATE PropertyDefs INNER JOIN UserProperties ON PropertyDefs.Id = UserProperties.PropertyDefId SET UserProperties.[Value] = [ValueParam], UserProperties.UpdateTime = {0} ";
                    sSQL += "WHERE (((UserProperties.UserIdId)=[UserIdIdParam]) AND ((PropertyDefs.Name)=[PropertyNameParam]));";
                    objCommand.CommandText = string.Format(sSQL, m_objMstSecManDb.SecondsSince1970());

                    object lRecordsAffected = 0;

                    // The full-name and login-attempt messages are added after their Execute,
                    // while the enabled message is added before it. An exception in any Execute
                    // makes the method return false, and the caller's rollback discards all of
                    // them.
                    if (objUser.FullName != objADUser.FullName)
                    {
                        // Update full name
                        objCommand.Parameters["ValueParam"].Value = objADUser.FullName;
                        objCommand.Parameters["PropertyNameParam"].Value = "FullName";

                        objCommand.Execute(out lRecordsAffected, Type.Missing, -1);
                        sMsgs.Add("User " + objUser.UserId + " full name changed to " + objADUser.FullName);
                    }

                    if (objUser.Enabled != objADUser.Enabled)
                    {
                        // Update enabled/disable
                        if (objADUser.Enabled)
                        {
                            // Enabled is stored as the string "True" or "False".
                            objCommand.Parameters["ValueParam"].Value = "True";
                            sMsgs.Add("Enabled user " + objUser.UserId);
                        }
                        else
                        {
                            objCommand.Parameters["ValueParam"].Value = "False";
                            sMsgs.Add("Disabled user " + objUser.UserId);
                        }

                        objCommand.Parameters["PropertyNameParam"].Value = "Enabled";

                        objCommand.Execute(out lRecordsAffected, Type.Missing, -1);
                    }

                    if (objUser.LoginAttempts != objADUser.LoginAttempts)
                    {
                        // Update login attempts
                        objCommand.Parameters["ValueParam"].Value = objADUser.LoginAttempts;
                        objCommand.Parameters["PropertyNameParam"].Value = "Login attempts";

                        objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                        // The directory side produces only -1 or 0, so -1 is reported as locked
                        // and any other value as unlocked.
                        if (objADUser.LoginAttempts == -1)
                        {
                            sMsgs.Add("User " + objUser.UserId + " locked in domain");
                        }
                        else
                        {
                            sMsgs.Add("User " + objUser.UserId + " unlocked in domain");
                        }
                    }
                }

                boolResult = true;
            }
            catch (Exception objException)
            {
                m_objLog.LogMsg("EXCEPTION UpdateUser UserId = " + objUser.UserId + ": " + objException.Message);
            }

            return boolResult;
        }

        /// <summary>
        /// Inserts one UserGroupUserIdMap row linking the user to the group, inside the caller's
        /// transaction. Retired users are skipped but still reported as success. The caller reaches
        /// this only for directory ids that are not already mapped to this group.
        /// </summary>
        private bool AddUserToGroup(User objUser, UserGroup objUserGroup, List<string> sMsgs)
        {
            bool boolResult = false;
            try
            {
                if (objUser.Retired == false)
                {
                    // Command object used to executes multiple statements
                    Command objCommand = new Command();
                    objCommand.ActiveConnection = m_objMstSecManDb.Connection;
                    objCommand.CommandType = CommandTypeEnum.adCmdText;

                    // Parameter order matches the order the placeholders appear in the INSERT ...
                    // SELECT below.
                    objCommand.Parameters.Append(objCommand.CreateParameter("UserGroupIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUserGroup.Id));
                    objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));

                    // Map the user to the group
                    string sSQL;
                    sSQL = "INSERT INTO UserGroupUserIdMap ( UserGroupId, UserIdId ) ";
                    sSQL += "SELECT [UserGroupIdParam] AS UserGroupId, [UserIdIdParam] AS UserIdId;";
                    objCommand.CommandText = sSQL;

                    object lRecordsAffected = 0;
                    objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                    sMsgs.Add("Allocated user " + objUser.UserId + " to group " + objUserGroup.Name);
                }

                boolResult = true;
            }
            catch (Exception objException)
            {
                m_objLog.LogMsg("EXCEPTION AddUserToGroup UserId = " + objUser.UserId + ", group = " + objUserGroup.Name + ": " + objException.Message);
            }

            return boolResult;
        }

        /// <summary>
        /// Deletes the mapping row for this user and group. There is no retired check here, and the
        /// message is added whether or not a row matched.
        /// </summary>
        private bool RemoveUserFromGroup(UserGroup objUserGroup, User objUser, List<string> sMsgs)
        {
            bool boolResult = false;
            try
            {
                // Command object used to executes multiple statements
                Command objCommand = new Command();
                objCommand.ActiveConnection = m_objMstSecManDb.Connection;
                objCommand.CommandType = CommandTypeEnum.adCmdText;

                objCommand.Parameters.Append(objCommand.CreateParameter("UserGroupIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUserGroup.Id));
                objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));

                // Remove the mapping between the user and the group
                string sSQL;
                sSQL = "DELETE UserGroupUserIdMap.UserGroupId, UserGroupUserIdMap.UserIdId ";
                sSQL += "From UserGroupUserIdMap ";
                sSQL += "WHERE (((UserGroupUserIdMap.UserGroupId)=[UserGroupIdParam]) AND ((UserGroupUserIdMap.UserIdId)=[UserIdIdParam]));";
                objCommand.CommandText = sSQL;

                object lRecordsAffected = 0;
                objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                sMsgs.Add("Deallocated user " + objUser.UserId + " from group " + objUserGroup.Name);

                boolResult = true;
            }
            catch (Exception objException)
            {
                m_objLog.LogMsg("EXCEPTION RemoveUserFromGroup UserId = " + objUser.UserId + ", group = " + objUserGroup.Name + ": " + objException.Message);
            }

            return boolResult;
        }

        /// <summary>
        /// Returns true when at least one mapping row still exists for the user. An exception is
        /// logged and returns false, which the caller treats as the user being in no group, so it
        /// goes on to RemoveUser.
        /// </summary>
        private bool UserAllocatedToGroups(User objUser)
        {
            bool boolResult = false;
            try
            {
                // Command object used to executes multiple statements
                Command objCommand = new Command();
                objCommand.ActiveConnection = m_objMstSecManDb.Connection;
                objCommand.CommandType = CommandTypeEnum.adCmdText;

                objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));

                // Check for user group mappings
                string sSQL;
                sSQL = "SELECT UserGroupUserIdMap.UserGroupId, UserGroupUserIdMap.UserIdId ";
                sSQL += "FROM UserGroupUserIdMap ";
                sSQL += "WHERE (((UserGroupUserIdMap.UserIdId) =[UserIdIdParam]));";
                objCommand.CommandText = sSQL;

                object lRecordsAffected = 0;
                // Execute returns the recordset of the SELECT; only whether it has a row is
                // checked.
                Recordset objRecordset = objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                {
                    objRecordset.MoveFirst();
                }

                if (objRecordset.EOF == false)
                {
                    boolResult = true;
                }

                objRecordset.Close();
            }
            catch (Exception objException)
            {
                m_objLog.LogMsg("EXCEPTION UserAllocatedToGroups UserId " + objUser.UserId + ": " + objException.Message);
            }

            return boolResult;
        }

        /// <summary>
        /// With keep-retired on, a non-retired user is kept but disabled by setting Enabled to
        /// 'False', while an already retired user gets no change and no message. With it off, the
        /// user's UserIds row is deleted. It returns false only after a logged exception.
        /// </summary>
        private bool RemoveUser(User objUser, List<string> sMsgs)
        {
            bool boolResult = false;
            try
            {
                // Command object used to executes multiple statements
                Command objCommand = new Command();
                objCommand.ActiveConnection = m_objMstSecManDb.Connection;
                objCommand.CommandType = CommandTypeEnum.adCmdText;

                if (m_boolKeepRetiredUsers)
                {
                    if (objUser.Retired == false)
                    {
                        // Disable user properties
                        {
                            string sSQL;
                            sSQL = "UPDATE PropertyDefs INNER JOIN UserProperties ON PropertyDefs.Id = UserProperties.PropertyDefId SET UserProperties.[Value] = 'False', UserProperties.UpdateTime = {0} ";
                            sSQL += "WHERE (((UserProperties.UserIdId)= {1}) AND ((PropertyDefs.Name)='Enabled'));";
                            // The timestamp and record id are formatted into the SQL text; this
                            // Command has no parameters.
                            objCommand.CommandText = string.Format(sSQL, m_objMstSecManDb.SecondsSince1970(), objUser.Id);

                            object lRecordsAffected = 0;

                            objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                            sMsgs.Add("Disabled user " + objUser.UserId);
                        }
                    }
                }
                else
                {
                    // Delete user id
                    string sSQL;
                    // Deletes by record id; UserId is used only in the message.
                    sSQL = "DELETE UserIds.Id From UserIds WHERE UserIds.Id = {0};";
                    objCommand.CommandText = string.Format(sSQL, objUser.Id);

                    object lRecordsAffected = 0;
                    objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                    sMsgs.Add("Deleted user " + objUser.UserId);
                }

                boolResult = true;
            }
            catch (Exception objException)
            {
                m_objLog.LogMsg("EXCEPTION RemoveUser UserId " + objUser.UserId + ": " + objException.Message);
            }

            return boolResult;
        }

        /// <summary>
        /// Creates the user id and its property rows and returns the new User. It returns null when
        /// the id already exists, is reserved, contains an invalid character, cannot be read back,
        /// or an exception occurs. It runs inside the caller's transaction, so a null return makes
        /// the caller roll back any inserts made here.
        /// </summary>
        private User AddUser(User objADUser, List<string> sMsgs)
        {
            User objUser = null;
            // Checks again that the id does not exist. A non-zero id here returns null with no log
            // entry.
            if (m_objMstSecManDb.GetUserIdId(objADUser.UserId) == 0)
            {
                // Reserved ids are compared ignoring case, so "admin.local" and "esdatasrv" are
                // also refused.
                bool boolOKToAddUser = true;

                // Check for reserved user Ids
                if (string.Compare(objADUser.UserId, "ESDataSrv", true) == 0)
                {
                    boolOKToAddUser = false;
                    m_objLog.LogMsg("Failed to add user 'ESDataSrv': Reserved name");
                }
                else if (string.Compare(objADUser.UserId, "Logged Out", true) == 0)
                {
                    boolOKToAddUser = false;
                    m_objLog.LogMsg("Failed to add user 'Logged Out': Reserved name");
                }
                else if (string.Compare(objADUser.UserId, "ADMIN.LOCAL", true) == 0)
                {
                    boolOKToAddUser = false;
                    m_objLog.LogMsg("Failed to add user 'ADMIN.LOCAL': Reserved name");
                }

                if (boolOKToAddUser)
                {
                    // Check for invalid characters
                    bool boolFoundInvalidChar = false;
                    // Refuses ids containing a comma, a double quote, an equals sign or a
                    // backslash, so "a=b" is rejected. All other characters, including spaces,
                    // pass.
                    for (int i = 0; i < objADUser.UserId.Length; i++)
                    {
                        char cChar = objADUser.UserId[i];

                        if ((cChar == ',') || (cChar == '\"') || (cChar == '=') || (cChar == '\\'))
                        {
                            boolFoundInvalidChar = true;
                            break;
                        }
                    }

                    if (boolFoundInvalidChar)
                    {
                        boolOKToAddUser = false;
                        m_objLog.LogMsg("Failed to add user " + objADUser.UserId + ": Contains invalid character(s)");
                    }
                }

                if (boolOKToAddUser)
                {
                    boolOKToAddUser = false;

                    // Add the user
                    try
                    {
                        // Command object used to executes multiple statements
                        Command objCommand = new Command();
                        objCommand.ActiveConnection = m_objMstSecManDb.Connection;
                        objCommand.CommandType = CommandTypeEnum.adCmdText;

                        objCommand.Parameters.Append(objCommand.CreateParameter("UserIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objADUser.UserId));

                        // Add user id
                        string sSQL;
                        // The id is inserted through UserIdParam, the only parameter in the
                        // collection at this point.
                        sSQL = "INSERT INTO UserIds ( UserId ) SELECT [UserIdParam] AS UserId;";
                        objCommand.CommandText = sSQL;

                        object lRecordsAffected = 0;
                        objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                        sSQL = "INSERT INTO UserProperties ( UserIdId, PropertyDefId, [Value], UpdateTime ) ";
                        // Cross-joins the property definitions query with the single new UserIds
                        // row, giving one property row per definition. The "User Id" property gets
                        // the id itself, and every other property gets its default value.
                        sSQL += "SELECT UserIds.Id, qSMUserPropertyDefs.Id, IIf([Name]='User Id',[UserId],[DefaultValue]) AS [Value], {0} AS UpdateTime ";
                        sSQL += "From qSMUserPropertyDefs, UserIds ";
                        sSQL += "WHERE (((UserIds.UserId)=[UserIdParam]));";
                        objCommand.CommandText = string.Format(sSQL, m_objMstSecManDb.SecondsSince1970());

                        lRecordsAffected = 0;
                        objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                        // Get user id...
                        Recordset objRecordset = null;

                        // The new record id is read back by UserId, because the insert does not
                        // return it.
                        sSQL = "SELECT UserIds.Id From UserIds ";
                        sSQL += "WHERE (((UserIds.UserId)=[UserIdParam]));";
                        objCommand.CommandText = sSQL;

                        lRecordsAffected = 0;
                        objRecordset = objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                        if ((objRecordset.BOF == false) && (objRecordset.EOF == false))
                        {
                            objRecordset.MoveFirst();
                        }

                        // If no error, get the user
                        if (objRecordset.EOF == false)
                        {
                            // The User is built from the new record id. Only UserId is set at this
                            // point; the other fields are filled as each property update below is
                            // prepared.
                            if (!System.DBNull.Value.Equals(objRecordset.Fields[0].Value)) // Safety first
                            {
                                // Create a user object
                                objUser = new User(objRecordset.Fields[0].Value);
                                objUser.UserId = objADUser.UserId;
                            }
                        }

                        objRecordset.Close();

                        // Removing UserIdParam empties the collection, so the three parameters
                        // appended next line up by position with the three placeholders of the
                        // UPDATE.
                        objCommand.Parameters.Delete("UserIdParam");

                        if (objUser != null)
                        {
                            // Update user properties
                            sSQL = "UPDATE PropertyDefs INNER JOIN UserProperties ON PropertyDefs.Id = UserProperties.PropertyDefId SET UserProperties.[Value] = [ValueParam], UserProperties.UpdateTime = {0} ";
                            sSQL += "WHERE (((UserProperties.UserIdId)=[UserIdIdParam]) AND ((PropertyDefs.Name)=[PropertyNameParam]));";
                            // Uses the same per-property UPDATE as UpdateUser. Four executions set
                            // FullName, Domain, Enabled and Login attempts, each replacing the
                            // value the insert above gave that property.
                            objCommand.CommandText = string.Format(sSQL, m_objMstSecManDb.SecondsSince1970());

                            // Set full name
                            objUser.FullName = objADUser.FullName;
                            objCommand.Parameters.Append(objCommand.CreateParameter("ValueParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.FullName));
                            objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));
                            objCommand.Parameters.Append(objCommand.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, "FullName"));

                            lRecordsAffected = 0;
                            objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                            // Set domain name
                            objUser.Domain = objADUser.Domain;
                            objCommand.Parameters["ValueParam"].Value = objUser.Domain;
                            objCommand.Parameters["PropertyNameParam"].Value = "Domain";

                            lRecordsAffected = 0;
                            objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                            // Set enabled/disabled
                            objUser.Enabled = objADUser.Enabled;
                            // Enabled is turned into its stored text by
                            // SecManDb.ConvertBoolToString, and login attempts is stored as the -1
                            // or 0 value taken from the directory.
                            objCommand.Parameters["ValueParam"].Value = SecManDb.ConvertBoolToString(objUser.Enabled);
                            objCommand.Parameters["PropertyNameParam"].Value = "Enabled";

                            lRecordsAffected = 0;
                            objCommand.Execute(out lRecordsAffected, Type.Missing, -1);

                            // Set login attempts
                            objUser.LoginAttempts = objADUser.LoginAttempts;
                            objCommand.Parameters["ValueParam"].Value = objUser.LoginAttempts;
                            objCommand.Parameters["PropertyNameParam"].Value = "Login attempts";

                            lRecordsAffected = 0;
                            objCommand.Execute(out lRecordsAffected, Type.Missing, -1);


                            sMsgs.Add("Added user " + objADUser.UserId);
                        }
                        else
                        {
                            // The read-back found no row, so null is returned without an exception
                            // and the caller rolls back.
                            m_objLog.LogMsg("FAILED AddUser UserId " + objADUser.UserId);
                        }
                    }
                    catch (Exception objException)
                    {
                        // Any exception discards the half-built User, so the caller sees null and
                        // rolls back the group.
                        objUser = null;
                        m_objLog.LogMsg("EXCEPTION AddUser UserId " + objADUser.UserId + ": " + objException.Message);
                    }
                }
            }

            return objUser;
        }
    }
}
