using System.ServiceProcess;

namespace SecManSrv {
    public class Service1 : ServiceBase {
        #region Subroutines and Functions

        public Service1() {
            InitializeComponent();
            // The timer ticks every 1000 ms but stays disabled until OnStart starts it.
            m_tUpdate.Interval = 1000.0;
            m_tUpdate.Enabled = false;
            m_tUpdate.Elapsed += new System.Timers.ElapsedEventHandler(this.Update_Tick);
        }

        /// <summary>When implemented in a derived class, executes when a Start command is sent to the service by the Service Control Manager (SCM) or when the operating system starts (for a service that starts automatically). Specifies actions to take when the service starts.</summary>
        /// <param name="args">Data passed by the start command.</param>
        protected override void OnStart(string[] args) {
            m_objLog = new Log();
            m_objLog.LogMsg("SecManSrv started");
            m_objConfigXml = new ConfigXml(m_objLog);
            m_objConfigXml.Refresh(true);
            m_objMstSecManDb = new SecManDb(m_objLog);
            m_objMstSecManDb.Open(m_objConfigXml.UjxPath);
            m_objMstSecManDb.UpdateSecManProperties();
            m_objAuditTrail = new AuditTrail(m_objLog, m_objMstSecManDb);
            // Set to Now so the first tick checks the revision at once.
            m_dtSecManDbConfigurationRevision = System.DateTime.Now;
            if (m_objConfigXml.AutoDeployEnabled) {
                m_objLog.LogMsg("Auto deployment enabled: rate = " + m_objConfigXml.AutoDeployRate.ToString() + " minutes");
                m_objAutoDeploy = new AutoDeploy(m_objLog, m_objAuditTrail, m_objMstSecManDb);
                m_dtAutoDeployUpdate = System.DateTime.Now;
            }
            if (m_objConfigXml.ActiveDirectoryEnabled) {
                m_objLog.LogMsg("Active directory monitoring enabled: rate = " + m_objConfigXml.ActiveDirectoryRate.ToString() + " minutes");
                m_objActiveDirectoryUserGroups = new ActiveDirectoryUserGroups(m_objLog, m_objAuditTrail, m_objMstSecManDb);
                m_dtActiveDirectoryUpdate = System.DateTime.Now;
            }
            m_tUpdate.Start();
        }

        /// <summary>When implemented in a derived class, executes when a Stop command is sent to the service by the Service Control Manager (SCM). Specifies actions to take when a service stops running.</summary>
        protected override void OnStop() {
            m_tUpdate.Stop();
            if (m_objAutoDeploy != null) {
                m_objAutoDeploy.Unload();
            }
            m_objLog.LogMsg("SecManSrv stopped");
        }

        private void Update_Tick(object sender, System.Timers.ElapsedEventArgs e) {
            try {
                // Stopping the timer keeps a slow deployment or directory pass from overlapping
                // the next one-second tick. The timer is started again once the pass finishes or fails.
                m_tUpdate.Stop();
                bool AnyDatabaseChanged = false;
                // The revision is read at most once a minute. The first tick reads it right away
                // because OnStart sets this time to Now.
                if (System.DateTime.Now > m_dtSecManDbConfigurationRevision) {
                    int iSecManDbConfigurationRevision = m_objMstSecManDb.GetConfigurationRevision();
                    // A revision of zero is ignored and leaves the stored revision unchanged.
                    if (iSecManDbConfigurationRevision != 0) {
                        // The stored revision starts at 0, so the first non-zero read counts as a
                        // change.
                        if (iSecManDbConfigurationRevision != m_iSecManDbConfigurationRevision) {
                            m_iSecManDbConfigurationRevision = iSecManDbConfigurationRevision;
                            AnyDatabaseChanged = true;
                        }
                    }
                    m_dtSecManDbConfigurationRevision = System.DateTime.Now.AddMinutes(1.0);
                }
                // Auto deploy
                if (m_objConfigXml.AutoDeployEnabled) {
                    // && binds tighter than ||. A database change triggers an update only if the
                    // last Update returned false. An elapsed interval always triggers one.
                    if (AnyDatabaseChanged && !m_boolDownloads || System.DateTime.Now > m_dtAutoDeployUpdate) {
                        m_boolDownloads = m_objAutoDeploy.Update();
                        // The next run is measured from when this one finishes. For example, a
                        // rate of 15 schedules it 15 minutes later.
                        m_dtAutoDeployUpdate = System.DateTime.Now.AddMinutes(m_objConfigXml.AutoDeployRate);
                    }
                }
                // Active directory
                if (m_objConfigXml.ActiveDirectoryEnabled) {
                    if (AnyDatabaseChanged || System.DateTime.Now > m_dtActiveDirectoryUpdate) {
                        m_objActiveDirectoryUserGroups.Update(m_objConfigXml.ActiveDirectoryPreWindows2000);
                        m_dtActiveDirectoryUpdate = System.DateTime.Now.AddMinutes(m_objConfigXml.ActiveDirectoryRate);
                    }
                }
                m_tUpdate.Start();
            }
            catch (System.Exception ex) {
                m_objLog.LogMsg("EXCEPTION Update_Tick: " + ex.Message);
                m_tUpdate.Start();
            }
        }
        #endregion
        #region Components

        /// <summary>Clean up any resources being used.</summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "Service1";
        }

        /// <summary>
        /// MaxValue means a comparison with Now never passes until OnStart sets a real time.
        /// </summary>
        private System.DateTime m_dtSecManDbConfigurationRevision = System.DateTime.MaxValue;
        private int m_iSecManDbConfigurationRevision;
        private System.DateTime m_dtAutoDeployUpdate = System.DateTime.MaxValue;
        private System.DateTime m_dtActiveDirectoryUpdate = System.DateTime.MaxValue;
        private static System.Timers.Timer m_tUpdate = new System.Timers.Timer();
        private ConfigXml m_objConfigXml;
        private SecManDb m_objMstSecManDb;
        private Log m_objLog;
        private AuditTrail m_objAuditTrail;
        private ActiveDirectoryUserGroups m_objActiveDirectoryUserGroups;
        private AutoDeploy m_objAutoDeploy;
        private bool m_boolDownloads;
        private System.ComponentModel.IContainer components;
    }
}
