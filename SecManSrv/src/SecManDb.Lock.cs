/*
 * Loads four boolean secman switches from the database, and provides Lock, a named lock held
 * through a pessimistic edit on the table "Lock" plus the lock name, over a dedicated Jet
 * connection. A Lock is used by calling Create to open its connection, Get to take the lock and
 * Clear to release it, with Delete closing everything. Get keeps the lock by leaving an edit
 * pending inside an open transaction, and Clear releases it by cancelling that edit and rolling
 * the transaction back. Failures are logged and reported as false rather than thrown.
 */
using System;
using ADODB;
namespace SecManSrv
{
  /// <summary>
  /// Encapsulates all secman database operations.
  /// </summary>
  partial class SecManDb
  {
    /// <summary>
    /// Reads the secman property settings from the database.
    /// </summary>
    public void UpdateSecManProperties()
    {
      try
      {
        Recordset rsSecManPropertyDefs = new Recordset();

        // The joins keep only property values of security zones mapped to the security item
        // 'SecMan'; if several such zones set the same property, the row read last wins.
        string sQry = "SELECT qSMPropertyDefs.*, SecurityZoneProperties.Value, SecurityItems.SecurityItem ";
        sQry += "FROM (SecurityZones INNER JOIN (qSMPropertyDefs INNER JOIN SecurityZoneProperties ON qSMPropertyDefs.Id = SecurityZoneProperties.PropertyDefId) ON SecurityZones.Id = SecurityZoneProperties.SecurityZoneId) INNER JOIN (SecurityItems INNER JOIN SecurityZoneSecurityItemMap ON SecurityItems.Id = SecurityZoneSecurityItemMap.SecurityItemId) ON SecurityZones.Id = SecurityZoneSecurityItemMap.SecurityZoneId ";
        sQry += "WHERE (((SecurityItems.SecurityItem)='SecMan'));";

        rsSecManPropertyDefs.Open(sQry, Connection, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, -1);
        // On an empty result MoveFirst is skipped, the loop runs zero times and the flags keep
        // their previous values.
        if (!(rsSecManPropertyDefs.BOF || rsSecManPropertyDefs.EOF))
        {
          rsSecManPropertyDefs.MoveFirst();
        }
        while (!rsSecManPropertyDefs.EOF)
        {
          // Only rows whose ValueType is Boolean, ignoring case, with a non-null Value are
          // applied; other rows leave the flags untouched.
          if (!DBNull.Value.Equals(rsSecManPropertyDefs.Fields["ValueType"].Value)
            && string.Compare(rsSecManPropertyDefs.Fields["ValueType"].Value, "Boolean", true) == 0
            && !DBNull.Value.Equals(rsSecManPropertyDefs.Fields["Value"].Value))
          {
            bool boolVal = false;
            // Any value other than True in some letter case, e.g. "yes" or "1", yields false.
            if (string.Compare(rsSecManPropertyDefs.Fields["Value"].Value, "True", true) == 0)
            {
              boolVal = true;
            }

            string sName = "";

            if (!DBNull.Value.Equals(rsSecManPropertyDefs.Fields["Name"].Value))
            {
              sName = rsSecManPropertyDefs.Fields["Name"].Value;
            }
            // Null or unknown names fall to default and are ignored.
            switch (sName)
            {
              case "Audit trail":
                SecManProperties.AuditTrail = boolVal;
                break;
              case "Signing":
                SecManProperties.Signing = boolVal;
                break;
              case "Authorisation":
                SecManProperties.Authorisation = boolVal;
                break;
              case "Recovery user":
                SecManProperties.RecoveryUser = boolVal;
                break;
              default:
                break;
            }
          }
          rsSecManPropertyDefs.MoveNext();
        }

        rsSecManPropertyDefs.Close();
      }
      catch (Exception ex)
      {
        m_objLog.LogMsg("EXCEPTION UpdateSecManProperties: " + ex.Message);

        // A failure part way through the rows also resets flags already read in this call.
        SecManProperties.AuditTrail = false;
        SecManProperties.Signing = false;
        SecManProperties.Authorisation = false;
        SecManProperties.RecoveryUser = false;
      }
    }

    /// <summary>
    /// Named lock whose record stays locked while its edit is pending inside an open transaction on
    /// its own connection.
    /// </summary>
    class Lock
    {
      private Log m_objLog = null;

      public string m_sName;
      private string m_sSecManDbUjxPath;
      public Connection m_cnLock;
      public Recordset m_rsLock;
      /// <summary>
      /// Nesting level returned by BeginTrans; Clear rolls back that many times.
      /// </summary>
      public long m_lTransactionLevel;
      /// <summary>
      /// True only between a successful Get and the next Clear.
      /// </summary>
      public bool m_boolLocked;

      /// <summary>
      /// Initializes the lock object.
      /// </summary>
      public Lock(Log objLog, string sSecManDbPath, string sName)
      {
        m_objLog = objLog;

        m_sSecManDbUjxPath = sSecManDbPath;
        m_sName = sName;
      }

      /// <summary>
      /// Finalizes the lock object.
      /// </summary>
      ~Lock()
      {
        // Releases a held lock if the object is collected without Clear or Delete being called.
        Clear();
      }

      /// <summary>
      /// Deletes the lock object.
      /// </summary>
      public bool Delete()
      {
        bool boolRetVal = false;
        try
        {
          if (m_rsLock != null)
          {
            // Clear cancels the pending edit and rolls back before the recordset reference is
            // dropped.
            Clear();
            m_rsLock = null;
          }

          if (m_cnLock != null)
          {
            m_cnLock.Close();
            m_cnLock = null;
          }
          boolRetVal = true;
        }
        catch (Exception ex)
        {
          m_objLog.LogMsg("EXCEPTION Lock::Delete: " + ex.Message);
        }

        return boolRetVal;
      }

      /// <summary>
      /// Creates the lock in the secman database.
      /// </summary>
      public bool Create()
      {
        bool boolRetVal = false;
        try
        {
          m_cnLock = new Connection();

          // Each Lock opens its own connection, so its transaction and record lock stay apart from
          // SecManDb's Connection.
          string sConn = "Provider=Microsoft.Jet.OLEDB.4.0;";
          sConn += "Jet OLEDB:Database Password=<db-password>;";
          sConn += "Data Source=" + m_sSecManDbUjxPath + ";";

          m_cnLock.Open(sConn, null, null, 0);

          // Sets the commit mode property to 1 and the lock delay to 1000 only where the provider
          // exposes them.
          foreach (Property objProp in m_cnLock.Properties)
          {
            if (objProp.Name == "Jet OLEDB:Transaction Commit Mode")
            {
              objProp.Value = 1;
            }
            if (objProp.Name == "Jet OLEDB:Lock Delay")
            {
              objProp.Value = 1000;
            }
          }

          m_rsLock = new Recordset();
          // Get must follow Create, since it uses m_rsLock and m_cnLock.
          m_boolLocked = false;

          boolRetVal = true;
        }
        catch (Exception ex)
        {
          m_objLog.LogMsg("EXCEPTION Lock::Create: " + ex.Message);
        }

        return boolRetVal;
      }

      /// <summary>
      /// Tries to get the lock.
      /// </summary>
      /// <param name="lTimeout">The maximum number of retries to get the lock. 
      /// A negative value means no retry.</param>
      public bool Get(long lTimeout)
      {
        // Calling Get while already locked returns true at once without touching the database.
        if (!m_boolLocked)
        {
          bool boolAgain = true;
          try
          {
            // open the recordset
            m_rsLock.Open("Lock" + m_sName, m_cnLock, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, (int)ADODB.CommandTypeEnum.adCmdTableDirect);

            // now place record into transaction
            m_lTransactionLevel = m_cnLock.BeginTrans();
          }
          catch
          {
            // If the table cannot be opened or the transaction cannot start, no attempt is made
            // and the failure path below unwinds.
            boolAgain = false;
          }

          long lRetry = 0;

          // retry until we have the lock or until lTimeout
          while (boolAgain)
          {
            try
            {
              // Writing the Lock field starts an edit, which under pessimistic locking locks the
              // record and throws while another holder has it; a leftover edit is cancelled first.
              if (m_rsLock.EditMode == ADODB.EditModeEnum.adEditInProgress)
              {
                m_rsLock.CancelUpdate();
              }
              m_rsLock.Fields["Lock"].Value = 0;
              m_boolLocked = true;
              return true;
            }
            catch
            {
              // With lTimeout = 0 there are two attempts (lRetry 0 becomes 1, then 1 > 0 stops),
              // with lTimeout = 2 four, and a negative value gives one; attempts follow each other
              // without any wait in this loop.
              if (lTimeout < 0)
              {
                boolAgain = false;
              }
              else
              {
                if (lRetry > lTimeout)
                {
                  boolAgain = false;
                }
                else
                {
                  lRetry++;
                }
              }
            }
          }

          // get lock failed
          if (!m_boolLocked && !boolAgain)
          {
            // lock attempt failed, try and unwind the transaction
            Clear();
          }
        }
        // After a failed attempt Clear has reset m_boolLocked, so false is returned.
        return m_boolLocked;
      }

      /// <summary>
      /// Clears the lock.
      /// </summary>
      public bool Clear()
      {
        bool boolRetVal = false;
        try
        {
          if (m_rsLock != null)
          {
            // State 0 means closed; only an open recordset is cancelled and closed.
            if (m_rsLock.State != 0)
            {
              if (m_rsLock.EditMode == ADODB.EditModeEnum.adEditInProgress)
              {
                m_rsLock.CancelUpdate();
              }
              m_rsLock.Close();
            }
          }

          // Rolling back releases the record lock taken by Get; the counter drops even without a
          // connection, so the loop ends.
          while (m_lTransactionLevel > 0)
          {
            if (m_cnLock != null)
            {
              m_cnLock.RollbackTrans();
            }
            m_lTransactionLevel--;
          }

          // Reached only if nothing above threw; after an exception the flag keeps its value and
          // false is returned.
          m_boolLocked = false;
          boolRetVal = true;
        }
        catch (Exception ex)
        {
          m_objLog.LogMsg("EXCEPTION Lock::Clear: " + ex.Message);
        }

        return boolRetVal;
      }
    }
  }
}
