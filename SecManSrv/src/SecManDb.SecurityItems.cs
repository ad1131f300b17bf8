/*
 * Reads every security item that is linked to a security zone and returns them as a SecurityItems
 * collection. One joined query pulls the item columns plus the zone's deployment computer, and
 * each recordset row is copied into a new SecurityItem. A database NULL leaves the matching
 * property untouched. Revision values that fail integer conversion are silently dropped. Errors
 * during the query or the loop are logged through m_objLog, and the method still returns whatever
 * it collected, so callers cannot tell a failure from an empty result.
 */
using System;
using System.Windows;
using ADODB;
namespace SecManSrv
{
    partial class SecManDb
    {

        public SecurityItems GetSecurityItems()
        {
            // Created before the try so that a failed query still returns a collection.
            SecurityItems objRet = new SecurityItems();
            try
            {
                string strSQL;
                ADODB.Recordset rs = new ADODB.Recordset();
                
                // The inner joins skip items that have no zone mapping. An item mapped to several
                // zones comes back once per zone, and each copy carries that zone's
                // DeploymentComputer.
                strSQL = "SELECT SecurityItems.Id, SecurityItems.SecurityItemType, SecurityItems.SecurityItem, SecurityItems.Address, SecurityItems.Enabled, SecurityItems.ConfigurationRevision, SecurityItems.OperationalRevision, SecurityItems.DeployedRevision, SecurityZones.DeploymentComputer ";
                strSQL+= "FROM SecurityZones INNER JOIN(SecurityItems INNER JOIN SecurityZoneSecurityItemMap ON SecurityItems.Id = SecurityZoneSecurityItemMap.SecurityItemId) ON SecurityZones.Id = SecurityZoneSecurityItemMap.SecurityZoneId;";

                rs.Open(strSQL, this.Connection,
                                            CursorTypeEnum.adOpenKeyset,
                                            LockTypeEnum.adLockOptimistic, -1);


                while(!rs.EOF)
                {
                    SecurityItem objSecurityItem = new SecurityItem();
                    
                    // When a column is NULL, the property keeps whatever value SecurityItem's
                    // constructor gave it.
                    if (!System.DBNull.Value.Equals(rs.Fields["Id"].Value))
                        objSecurityItem.Id = rs.Fields["Id"].Value;

                    if (!System.DBNull.Value.Equals(rs.Fields["SecurityItemType"].Value))
                        objSecurityItem.Type = rs.Fields["SecurityItemType"].Value;

                    if (!System.DBNull.Value.Equals(rs.Fields["SecurityItem"].Value))
                        objSecurityItem.Name = rs.Fields["SecurityItem"].Value;

                    if (!System.DBNull.Value.Equals(rs.Fields["Address"].Value))
                        objSecurityItem.Address = rs.Fields["Address"].Value;

                    if (!System.DBNull.Value.Equals(rs.Fields["Enabled"].Value))
                        objSecurityItem.Enabled = rs.Fields["Enabled"].Value;

                    if (!System.DBNull.Value.Equals(rs.Fields["ConfigurationRevision"].Value))
                    {
                        // A value that Convert.ToInt32 rejects, such as non-numeric text, is
                        // ignored and the revision stays unset, rather than aborting the whole
                        // read.
                        try
                        {
                            objSecurityItem.ConfigurationRevision = Convert.ToInt32(rs.Fields["ConfigurationRevision"].Value);
                        }
                        catch { }
                    }

                    if (!System.DBNull.Value.Equals(rs.Fields["OperationalRevision"].Value))
                    {
                        try
                        {
                            objSecurityItem.OperationalRevision = Convert.ToInt32(rs.Fields["OperationalRevision"].Value);
                        }
                        catch { }
                    }

                    if (!System.DBNull.Value.Equals(rs.Fields["DeployedRevision"].Value))
                    {
                        try
                        {
                            objSecurityItem.DeployedRevision = Convert.ToInt32(rs.Fields["DeployedRevision"].Value);
                        }
                        catch{}
                    }

                    if (!System.DBNull.Value.Equals(rs.Fields["DeploymentComputer"].Value))
                        objSecurityItem.DeploymentComputer = rs.Fields["DeploymentComputer"].Value.ToString();
                
                    objRet.Add(objSecurityItem);

                    // Without advancing, EOF never becomes true and the loop never ends.
                    rs.MoveNext();
                }

                rs.Close();
            }
            catch(Exception ex)
            {
                // Rows added before the failure stay in objRet and are returned.
                m_objLog.LogMsg("EXCEPTION GetSecurityItems: " + ex.Message);
            }
            return objRet;
        }
    }
}
