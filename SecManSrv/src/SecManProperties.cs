/*
 * Keeps four boolean switches in static fields shared across the whole process; any code in this
 * assembly can set or read them through plain properties, and each keeps the last value written.
 */
namespace SecManSrv
{
    internal static class SecManProperties
    {
        #region SecManProperties

        /// <summary>
        /// Each flag starts false, so its setting reads as off until some caller sets it.
        /// </summary>
        private static bool m_boolAuditTrail = false;
        private static bool m_boolSigning = false;
        private static bool m_boolAuthorisation = false;
        private static bool m_boolRecoveryUser = false;

        public static bool AuditTrail
        {
            set { m_boolAuditTrail = value; }
            get { return m_boolAuditTrail; }
        }

        public static bool Signing
        {
            set { m_boolSigning = value; }
            get { return m_boolSigning; }
        }

        public static bool Authorisation
        {
            set { m_boolAuthorisation = value; }
            get { return m_boolAuthorisation; }
        }

        public static bool RecoveryUser
        {
            set { m_boolRecoveryUser = value; }
            get { return m_boolRecoveryUser; }
        }

        #endregion
    }
}
