/*
 * Describes a named group that keeps domain, user id, password and Active Directory group strings
 * plus a set of User objects keyed by string. Every string setter trims its value, Password
 * included, and a null throws. Users hands out the dictionary itself, so callers add and remove
 * members on it directly.
 */
using System;
using System.Collections.Generic;

namespace SecManSrv
{
    class UserGroup
    {
        private string m_sName = "";
        private string m_sDomainName = "";
        private string m_sUserId = "";
        private string m_sPassword = "";
        private string m_sActiveDirectoryUserGroup = "";
        private int m_iId;
        /// <summary>
        /// Created once per group and never replaced, so references obtained through Users stay
        /// valid.
        /// </summary>
        private Dictionary<string, User> m_dicUsers = new Dictionary<string, User>();

        public Dictionary<string, User> Users
        {
            get
            {
                return m_dicUsers;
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

        public string Name
        {
            get
            {
                return m_sName;
            }
            set
            {
                m_sName = value.Trim();
            }
        }

        public string DomainName
        {
            get
            {
                return m_sDomainName;
            }
            set
            {
                m_sDomainName = value.Trim();
            }
        }

        public string UserId
        {
            get
            {
                return m_sUserId;
            }
            set
            {
                m_sUserId = value.Trim();
            }
        }

        public string Password
        {
            get
            {
                return m_sPassword;
            }
            // Unlike User.Password, this value is trimmed, so leading or trailing spaces are lost.
            set
            {
                m_sPassword = value.Trim();
            }
        }

        public string ActiveDirectoryUserGroup
        {
            get
            {
                return m_sActiveDirectoryUserGroup;
            }
            set
            {
                m_sActiveDirectoryUserGroup = value.Trim();
            }
        }

    }
}
