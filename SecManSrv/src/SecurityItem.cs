/*
 * Holds the in-memory records for security items and a list of them. SecurityItems wraps a List
 * and exposes adding, counting, indexed reads and indexed removal, with no lookup by Id.
 * SecurityItem is a plain property bag except for DeploymentComputer. Its setter trims the name
 * and at once recomputes DeployableFromThisComputer, which has no setter of its own, so it only
 * changes when DeploymentComputer is written.
 */
using System;
using System.Collections.Generic;
using System.ServiceProcess;
using System.Configuration.Install;
using System.Net.Sockets;
using System.DirectoryServices.AccountManagement;
using System.Security.Principal;


namespace SecManSrv
{
    /// <summary>
    /// Keeps items in insertion order and accepts duplicates; indexes shift down after Remove.
    /// </summary>
    class SecurityItems
    {
        public void Add (SecurityItem objSecurityItem)
        {
            m_SecurityItems.Add(objSecurityItem);
        }

        public int Count
        {
            get
            {
                return m_SecurityItems.Count;
            }
        }

        /// <summary>
        /// An index outside 0..Count-1 throws ArgumentOutOfRangeException from the List, and Remove
        /// behaves the same way.
        /// </summary>
        public SecurityItem Get (int iIdx)
        {
            return m_SecurityItems[iIdx];
        }

        public void Remove (int iIdx)
        {
            m_SecurityItems.RemoveAt(iIdx);
        }


        private List<SecurityItem> m_SecurityItems = new List<SecurityItem>();
    }

    class SecurityItem
    {
        public bool IsMaster
        {
          get
          {
            return m_boolIsMaster;
          }

          set
          {
            m_boolIsMaster = value;
          }
        }

        public int Id
        {
          get
          {
            return m_iId;
          }

          set
          {
            m_iId = value;
          }
        }

        public string Address
        {
          get
          {
            return m_sAddress;
          }

          set
          {
            m_sAddress = value;
          }
        }

        public string Name
        {
          get
          {
            return m_sName;
          }

          set
          {
            m_sName = value;
          }
        }

        public string Type
        {
          get
          {
            return m_sType;
          }

          set
          {
            m_sType = value;
          }
        }

        public bool Enabled
        {
          get
          {
            return m_boolEnabled;
          }

          set
          {
            m_boolEnabled = value;
          }
        }

        public int ConfigurationRevision
        {
          get
          {
            return m_iConfigurationRevision;
          }

          set
          {
            m_iConfigurationRevision = value;
          }
        }

        public int OperationalRevision
        {
          get
          {
            return m_iOperationalRevision;
          }

          set
          {
            m_iOperationalRevision = value;
          }
        }

        public int DeployedRevision
        {
          get
          {
            return m_iDeployedRevision;
          }

          set
          {
            m_iDeployedRevision = value;
          }
        }

        /// <summary>
        /// The getter returns the trimmed value, not the text that was assigned.
        /// </summary>
        public string DeploymentComputer
        {
          get
          {
            return m_sDeploymentComputer;
          }

          set
          {
            // Assigning null throws here, before the flag is recomputed.
            m_sDeploymentComputer = value.Trim();

            // An empty name means no computer is specified, and the item counts as deployable from
            // here.
            if (m_sDeploymentComputer == "")
            {
              m_boolDeployableFromThisComputer = true;
            }
            else if (String.Compare(m_sDeploymentComputer, System.Environment.MachineName, true) == 0)
            {
              m_boolDeployableFromThisComputer = true;
            }
            else
            {
              m_boolDeployableFromThisComputer = false;
            }
          }
        }

        public bool DeployableFromThisComputer
        {
          get
          {
            return m_boolDeployableFromThisComputer;
          }
        }

        private bool m_boolIsMaster;
        private int m_iId;
        private bool m_boolEnabled;
        private string m_sType = "";
        private string m_sName = "";
        private string m_sAddress = "";
        /// <summary>
        /// The three revisions start at -1 until assigned.
        /// </summary>
        private int m_iConfigurationRevision = -1;
        private int m_iOperationalRevision = -1;
        private int m_iDeployedRevision = -1;
        private string m_sDeploymentComputer = "";
        /// <summary>
        /// Starts true to agree with the empty default DeploymentComputer, as the setter would
        /// compute.
        /// </summary>
        private bool m_boolDeployableFromThisComputer = true;
    }
}
