// Stand-in for System.DirectoryServices.AccountManagement, which Mono does not ship. It holds only
// the members SecManSrv calls and does the work over System.DirectoryServices (LDAP): a domain
// context names "host[:port]/base DN", as the controls' LDAP:// paths do, and the directory is
// read with the attributes of Active Directory (sAMAccountName, userPrincipalName,
// objectCategory, member, userAccountControl, lockoutTime).
using System.Collections;
using System.Collections.Generic;

namespace System.DirectoryServices.AccountManagement
{
    public enum ContextType
    {
        Machine = 0,
        Domain = 1
    }

    public class PrincipalContext : IDisposable
    {
        private string m_sName;
        private string m_sUserName;
        private string m_sPassword;

        public PrincipalContext(ContextType contextType, string name, string userName, string password)
        {
            m_sName = name;
            m_sUserName = userName;
            m_sPassword = password;
        }

        internal DirectoryEntry GetEntry(string sDistinguishedName)
        {
            string sPath = "LDAP://" + m_sName;
            if (sDistinguishedName != null)
                sPath = "LDAP://" + m_sName.Split('/')[0] + "/" + sDistinguishedName;
            return new DirectoryEntry(sPath, m_sUserName, m_sPassword);
        }

        public void Dispose()
        {
        }
    }

    public class Principal : IDisposable
    {
        internal DirectoryEntry m_objEntry;

        internal object GetProperty(string sName)
        {
            return m_objEntry.Properties.Contains(sName) ? m_objEntry.Properties[sName].Value : null;
        }

        public string SamAccountName
        {
            get { return (string)GetProperty("sAMAccountName"); }
        }

        public string UserPrincipalName
        {
            get { return (string)GetProperty("userPrincipalName"); }
        }

        public void Dispose()
        {
            Close(m_objEntry);
        }

        /// <summary>Closes the connection of an entry or a searcher. Mono's LDAP library sends an
        /// unbind, on which the server closes the socket, and then aborts its reader thread, which
        /// may be stopping by then: Mono ends the whole process when it aborts a stopping thread,
        /// and the library now and then reads the stopped thread as null. So the connection's bind
        /// is forgotten first: no unbind is sent and the reader is aborted while it waits. A
        /// NullReferenceException is still dropped, as the socket is closed by then.</summary>
        internal static void Close(IDisposable objLdap)
        {
            object objConnection = GetField(objLdap, "_conn");
            object objInner = objConnection == null ? null : GetField(objConnection, "conn");
            if (objInner != null)
                objInner.GetType().GetField("bindProperties", Reflection.BindingFlags.NonPublic | Reflection.BindingFlags.Instance).SetValue(objInner, null);
            try
            {
                objLdap.Dispose();
            }
            catch (NullReferenceException)
            {
            }
        }

        private static object GetField(object obj, string sName)
        {
            return obj.GetType().GetField(sName, Reflection.BindingFlags.NonPublic | Reflection.BindingFlags.Instance).GetValue(obj);
        }
    }

    public class UserPrincipal : Principal
    {
        private const int ACCOUNTDISABLE = 2;

        /// <summary>Null when the directory holds no account control flags.</summary>
        public bool? Enabled
        {
            get
            {
                object objFlags = GetProperty("userAccountControl");
                if (objFlags == null)
                    return null;
                return (Convert.ToInt32(objFlags) & ACCOUNTDISABLE) == 0;
            }
        }

        public bool IsAccountLockedOut()
        {
            object objLockoutTime = GetProperty("lockoutTime");
            return objLockoutTime != null && Convert.ToInt64(objLockoutTime) > 0;
        }
    }

    /// <summary>A computer account, which a group can hold beside its users.</summary>
    public class ComputerPrincipal : Principal
    {
    }

    public class GroupPrincipal : Principal
    {
        private PrincipalContext m_objContext;

        /// <summary>Finds a group by its sAMAccountName, common name or distinguished name; null if none.</summary>
        public static GroupPrincipal FindByIdentity(PrincipalContext context, string identityValue)
        {
            // The searcher is left open: under Mono the entries it finds share its connection.
            DirectorySearcher objSearcher = new DirectorySearcher(context.GetEntry(null));
            string sValue = identityValue.Replace("\\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29");
            objSearcher.Filter = "(&(objectCategory=group)(|(sAMAccountName=" + sValue + ")(cn=" + sValue + ")(distinguishedName=" + sValue + ")))";
            SearchResult objResult = objSearcher.FindOne();
            if (objResult == null)
            {
                Close(objSearcher);
                return null;
            }
            return new GroupPrincipal { m_objContext = context, m_objEntry = objResult.GetDirectoryEntry() };
        }

        /// <summary>The users of the group; recursive also takes the users of the groups within it.</summary>
        public PrincipalSearchResult<Principal> GetMembers(bool recursive)
        {
            List<Principal> listMembers = new List<Principal>();
            AddMembers(this, recursive, listMembers, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
            return new PrincipalSearchResult<Principal>(listMembers);
        }

        private void AddMembers(GroupPrincipal objGroup, bool boolRecursive, List<Principal> listMembers, HashSet<string> setSeen)
        {
            if (!objGroup.m_objEntry.Properties.Contains("member"))
                return;
            foreach (object objMember in objGroup.m_objEntry.Properties["member"])
            {
                string sDistinguishedName = objMember.ToString();
                if (!setSeen.Add(sDistinguishedName))
                    continue;
                DirectoryEntry objEntry = m_objContext.GetEntry(sDistinguishedName);
                string sCategory = objEntry.Properties.Contains("objectCategory") ? objEntry.Properties["objectCategory"].Value.ToString() : "";
                if (string.Compare(sCategory, "group", true) == 0)
                {
                    GroupPrincipal objSubGroup = new GroupPrincipal { m_objContext = m_objContext, m_objEntry = objEntry };
                    if (boolRecursive)
                    {
                        AddMembers(objSubGroup, true, listMembers, setSeen);
                        objSubGroup.Dispose();
                    }
                    else
                        listMembers.Add(objSubGroup);
                }
                else if (string.Compare(sCategory, "computer", true) == 0)
                {
                    listMembers.Add(new ComputerPrincipal { m_objEntry = objEntry });
                }
                else
                {
                    listMembers.Add(new UserPrincipal { m_objEntry = objEntry });
                }
            }
        }
    }

    public class PrincipalSearchResult<T> : IEnumerable<T>, IDisposable
    {
        private List<T> m_listResults;

        internal PrincipalSearchResult(List<T> listResults)
        {
            m_listResults = listResults;
        }

        public IEnumerator<T> GetEnumerator()
        {
            return m_listResults.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Dispose()
        {
        }
    }
}
