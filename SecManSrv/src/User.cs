/*
 * Holds one user account in memory. Most properties store their value unchanged. UserId and
 * FullName trim what they are given, and FullName falls back to the current UserId when it ends up
 * empty. The class pairs plain and encrypted forms of both the local and the remote password but
 * never converts between them, so callers keep each pair consistent themselves.
 */
using System;

namespace SecManSrv
{
    class User
    {
        public User()
        {

        }

        /// <summary>
        /// Sets only Id; every other field keeps its default (empty strings, false, 0).
        /// </summary>
        public User(long lUserIdId)
        {
            m_lId = lUserIdId;
        }

        public long Id
        {
            get
            {
                return m_lId;
            }

            set
            {
                m_lId = value;
            }
        }

        // User Id
        public string UserId
        {
          get
          {
            return m_sUserId;
          }

          set
          {
            // Trim throws on null, so null cannot be stored; surrounding blanks are removed from
            // the stored value.
            m_sUserId = value.Trim();
          }
        }

        // Full name
        public string FullName
        {
            get
            {
                return m_sFullName;
            }

            set
            {
                // Only surrounding whitespace counts as empty, so "   " trims to "" and triggers
                // the fallback.
                m_sFullName = value.Trim();
                if (m_sFullName.Length == 0)
                {
                    // Copies UserId as it stands at this moment, so UserId must be set first: with
                    // UserId "abc", FullName " " becomes "abc", but set before UserId it stays "".
                    // Later changes to UserId do not carry over.
                    m_sFullName = m_sUserId;
                }
            }
        }

        // Some users should be disabled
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

        // Some users should be locked
        public bool LockedOut
        {
          get
          {
            return m_boolLockedOut;
          }

          set
          {
            m_boolLockedOut = value;
          }
        }

        public string EncryptedPassword
        {
          get
          {
            return m_sEncryptedPassword;
          }

          set
          {
            m_sEncryptedPassword = value;
          }
        }

        /// <summary>
        /// Unlike UserId, neither password property is trimmed, so surrounding spaces are kept.
        /// </summary>
        public string Password
        {
          get
          {
            return m_sPassword;
          }

          set
          {
            m_sPassword = value;
          }
        }

        public bool ChangePassword
        {
            get
            {
                return m_boolChangePassword;
            }

            set
            {
                m_boolChangePassword = value;
            }
        }

        /// <summary>
        /// Stored as a raw long; the class applies no unit or range to it.
        /// </summary>
        public long PasswordExpiry
        {
            get
            {
                return m_lPasswordExpiry;
            }

            set
            {
                m_lPasswordExpiry = value;
            }
        }

        public string RemoteUserId
        {
          get
          {
              return m_sRemoteUserId;
          }

          set
          {
              m_sRemoteUserId = value;
          }
        }

        public string EncryptedRemotePassword
        {
            get
            {
                return m_sEncryptedRemotePassword;
            }

            set
            {
                m_sEncryptedRemotePassword = value;
            }
        }

        public string RemotePassword
        {
            get
            {
                return m_sRemotePassword;
            }

            set
            {
                m_sRemotePassword = value;
            }
        }

        public bool System
        {
            get
            {
                return m_boolSystem;
            }

            set
            {
                m_boolSystem = value;
            }
        }

        public bool Retired
        {
            get
            {
                return m_boolRetired;
            }

            set
            {
                m_boolRetired = value;
            }
        }

        public string Reason
        {
            get
            {
                return m_sReason;
            }

            set
            {
                m_sReason = value;
            }
        }

        /// <summary>
        /// A plain counter with no limit or reset logic in this class.
        /// </summary>
        public long LoginAttempts
        {
            get
            {
                return m_lLoginAttempts;
            }

            set
            {
                m_lLoginAttempts = value;
            }
        }

        public string Domain
        {
          get
          {
            return m_sDomain;
          }

          set
          {
            m_sDomain = value;
          }
        }

        private long m_lId;
        private string m_sUserId = "";
        private string m_sFullName = "";
        private bool m_boolEnabled;
        private bool m_boolLockedOut;
        private string m_sPassword = "", m_sEncryptedPassword = "";
        private bool m_boolChangePassword;
        private long m_lPasswordExpiry;
        private string m_sRemoteUserId = "";
        private string m_sRemotePassword = "", m_sEncryptedRemotePassword = "";
        private bool m_boolSystem;
        private bool m_boolRetired;
        private string m_sReason = "";
        private long m_lLoginAttempts;
        private string m_sDomain = "";
    }
}
