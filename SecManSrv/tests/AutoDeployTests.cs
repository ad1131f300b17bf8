/*
 * Builds a master database whose zone holds a SecMan item, a PC item deploying into a Slave folder
 * and a T800 item, then drives AutoDeploy over it. One test checks three things: Update copies the
 * master into the PC folder, a later revision reaches every item, and each download gets a History
 * line. The other test makes the copy disagree with the master and checks that the master's
 * exclusive lock is free afterwards. SetUp rebuilds the folder and opens the master before each
 * test, and TearDown closes it.
 */
using System.IO;
using System.Linq;
using NUnit.Framework;

namespace SecManSrv.Tests
{
    [TestFixture]
    public class AutoDeployTests
    {
        private string m_sFolder;
        private Log m_objLog;
        private SecManDb m_objDb;
        private AuditTrail m_objAuditTrail;

        [SetUp]
        public void SetUp()
        {
            m_sFolder = TestDb.Folder("AutoDeploy");
            if (Directory.Exists(m_sFolder))
                Directory.Delete(m_sFolder, true);
            string sSlave = Path.Combine(m_sFolder, "Slave");
            // Created up front because item 2's database path points into this folder.
            Directory.CreateDirectory(sSlave);
            string sPath = TestDb.Create(Path.Combine(m_sFolder, "Master"), TestDb.Items(sSlave));
            m_objLog = new Log();
            m_objDb = new SecManDb(m_objLog);
            Assert.IsTrue(m_objDb.Open(sPath));
            // Loads the master's properties, among them the audit-trail flag that the zone turns
            // on and that the first test expects to be set.
            m_objDb.UpdateSecManProperties();
            m_objAuditTrail = new AuditTrail(m_objLog, m_objDb);
        }

        [TearDown]
        public void TearDown()
        {
            m_objDb.Close();
        }

        [Test]
        public void UpdateCopiesThenDownloadsToEveryItem()
        {
            Assert.IsTrue(SecManProperties.AuditTrail);
            AutoDeploy objAutoDeploy = new AutoDeploy(m_objLog, m_objAuditTrail, m_objDb);
            string sSlave = Path.Combine(m_sFolder, "Slave", "SecManDb.ujx");
            // The first Update is expected to create the copy in the slave folder.
            objAutoDeploy.Update();
            Assert.IsTrue(File.Exists(sSlave));

            // Raising the revision and adding bob directly gives the second Update something new
            // to deploy: revision 2, which the copy must then hold along with bob.
            Assert.IsTrue(m_objDb.IncrementSecManDbConfigurationRevision());
            new ADODB.Command { ActiveConnection = m_objDb.Connection, CommandText = "INSERT INTO UserIds (UserId) VALUES ('bob');" }.Execute(out object o);
            Assert.IsTrue(objAutoDeploy.Update());
            objAutoDeploy.Unload();

            Assert.AreEqual(2, m_objDb.GetConfigurationRevision());
            Assert.AreEqual(2, m_objDb.DeployedRevision);
            SecManDb objSlave = new SecManDb(m_objLog);
            Assert.IsTrue(objSlave.Open(sSlave));
            Assert.AreEqual(2, objSlave.GetConfigurationRevision());
            Assert.AreNotEqual(0, objSlave.GetUserIdId("bob"));
            objSlave.Close();

            // Each deployment is expected to leave a line ending in its "(S) ..." message. The
            // whole history goes into the failure text, to show what was written instead.
            string[] history = File.ReadAllLines(Path.Combine(m_sFolder, "Master", "History", "SecMan.uhh"));
            Assert.IsTrue(history.Any(s => s.EndsWith("(S) Downloaded revision 2 to PC1")), string.Join("\n", history));
            Assert.IsTrue(history.Any(s => s.EndsWith("(S) Downloaded revision 2 to Eycon1")), string.Join("\n", history));
            Assert.IsTrue(history.Any(s => s.EndsWith("(S) T800: item 3 holds revision 2")), string.Join("\n", history));
        }

        [Test]
        public void FailedReconcileLeavesTheMasterUnlocked()
        {
            const string sLoginAttempts = "UPDATE UserProperties SET Value = '{0}' WHERE PropertyDefId = (SELECT Id FROM PropertyDefs WHERE Name = 'Login attempts');";
            // Written with plain SQLite on the file, not through m_objDb; every user's
            // login-attempts value on the master is set empty.
            TestDb.Execute(m_objDb.SecManDbUjxPath, "INSERT INTO UserIds (Id, UserId) VALUES (5, 'ann');" +
                "INSERT INTO UserProperties (UserIdId, PropertyDefId, Value, UpdateTime) SELECT 5, Id, DefaultValue, 0 FROM qSMUserPropertyDefs;" +
                string.Format(sLoginAttempts, ""));
            AutoDeploy objAutoDeploy = new AutoDeploy(m_objLog, m_objAuditTrail, m_objDb);
            objAutoDeploy.Update();
            // The copy counts failed logins of its own, which the master's empty count cannot be compared with.
            TestDb.Execute(Path.Combine(m_sFolder, "Slave", "SecManDb.ujx"), string.Format(sLoginAttempts, "3") + "UPDATE Configuration SET DbSequenceNumber = DbSequenceNumber + 1;");
            objAutoDeploy.Update();
            objAutoDeploy.Unload();

            SecManDb objOther = new SecManDb(m_objLog);
            Assert.IsTrue(objOther.Open(m_objDb.SecManDbUjxPath));
            // A second connection on the same file can take Exclusive only if the failed run gave
            // it back.
            Assert.IsTrue(objOther.GetLock("Exclusive", 0), "the master's exclusive lock is released");
            objOther.Close();
        }
    }
}
