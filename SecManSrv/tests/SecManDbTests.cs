/*
 * Opens a master database seeded with one zone, one review item (id 7) and a user ann (id 5). The
 * tests check SecManDb's reads and writes on it: the configuration revision and its wrap, the item
 * list, user properties, named locks, and Open on a missing file. SetUp gives each test a freshly
 * created database, and TearDown closes it.
 */
using System.IO;
using NUnit.Framework;

namespace SecManSrv.Tests
{
    [TestFixture]
    public class SecManDbTests
    {
        private Log m_objLog;
        private SecManDb m_objDb;

        [SetUp]
        public void SetUp()
        {
            m_objLog = new Log();
            m_objDb = new SecManDb(m_objLog);
            // Item 7 carries its database path and computer name in one option string. The test
            // below expects the following columns to give Enabled true and revision 3. The zone's
            // empty DeploymentComputer goes with the item being deployable from this computer.
            string sPath = TestDb.Create(TestDb.Folder("SecManDb"),
                "INSERT INTO SecurityZones (Id, SecurityZone, DeploymentComputer) VALUES (1, 'Zone', '');" +
                "INSERT INTO SecurityItems VALUES (7, 'Review S/W', 'PC7', '/Security Db path = C:\\Data\\Slave\\SecManDb.ujx /Computer name = PC7', 1, 3, 0, 2);" +
                "INSERT INTO SecurityZoneSecurityItemMap VALUES (1, 7);" +
                "INSERT INTO UserIds (Id, UserId) VALUES (5, 'ann');" +
                "INSERT INTO UserProperties (UserIdId, PropertyDefId, Value, UpdateTime) SELECT 5, Id, DefaultValue, 0 FROM qSMUserPropertyDefs;");
            Assert.IsTrue(m_objDb.Open(sPath));
        }

        [TearDown]
        public void TearDown()
        {
            m_objDb.Close();
        }

        [Test]
        public void RevisionIsReadAndIncremented()
        {
            // A database fresh from the schema is at revision 1 and has nothing deployed yet.
            Assert.AreEqual(1, m_objDb.GetConfigurationRevision());
            Assert.AreEqual(0, m_objDb.DeployedRevision);
            Assert.IsTrue(m_objDb.IncrementSecManDbConfigurationRevision());
            Assert.AreEqual(2, m_objDb.GetConfigurationRevision());
        }

        [Test]
        public void RevisionWrapsPastEightDigits()
        {
            Assert.IsTrue(m_objDb.IncrementSecManDbConfigurationRevision());
            // Set straight in the table after the first increment. The next increment is expected
            // to take 99999999 to 1 rather than to the nine-digit 100000000.
            new ADODB.Command { ActiveConnection = m_objDb.Connection, CommandText = "UPDATE Configuration SET DbSequenceNumber = 99999999;" }.Execute(out object o);
            Assert.IsTrue(m_objDb.IncrementSecManDbConfigurationRevision());
            Assert.AreEqual(1, m_objDb.GetConfigurationRevision());
        }

        [Test]
        public void SecurityItemsAreReadWithTheirZone()
        {
            SecurityItems objItems = m_objDb.GetSecurityItems();
            Assert.AreEqual(1, objItems.Count);
            SecurityItem objItem = objItems.Get(0);
            Assert.AreEqual(7, objItem.Id);
            Assert.AreEqual("Review S/W", objItem.Type);
            Assert.IsTrue(objItem.Enabled);
            Assert.AreEqual(3, objItem.ConfigurationRevision);
            Assert.IsTrue(objItem.DeployableFromThisComputer);
            // The expected folder also goes through Path.GetDirectoryName, so it matches however
            // the running platform splits a backslash path.
            Assert.AreEqual(Path.GetDirectoryName(@"C:\Data\Slave\SecManDb.ujx"), m_objDb.GetSecManDbFolderPath(7));
        }

        [Test]
        public void UserPropertyIsUpdatedAndReadBack()
        {
            User objUser = new User(5);
            // The lookup of "ANN" finds 'ann', so names match without regard to case.
            Assert.AreEqual(5, m_objDb.GetUserIdId("ANN"));
            Assert.IsTrue(m_objDb.UpdateUserProperty(objUser, "FullName", "Ann Smith"));
            string sValue;
            long lUpdateTime;
            Assert.IsTrue(m_objDb.GetUserPropertyValue(objUser, "FullName", out sValue, out lUpdateTime));
            Assert.AreEqual("Ann Smith", sValue);
            // The defaults were inserted with UpdateTime 0, so a positive time shows that the
            // update stamped the row.
            Assert.Greater(lUpdateTime, 0);
            bool boolValue;
            // The same call, read into a bool, expects the default of Enabled to come back as
            // true.
            Assert.IsTrue(m_objDb.GetUserPropertyValue(objUser, "Enabled", out boolValue, out lUpdateTime));
            Assert.IsTrue(boolValue);
        }

        [Test]
        public void LockIsHeldUntilReleased()
        {
            SecManDb objOther = new SecManDb(m_objLog);
            Assert.IsTrue(objOther.Open(m_objDb.SecManDbUjxPath));
            try
            {
                // Exclusive held by one connection blocks it for the other, while SingleUser is
                // separate and stays free. Releasing hands Exclusive over, and a name with no lock
                // fails.
                Assert.IsTrue(m_objDb.GetLock("Exclusive", 0));
                Assert.IsFalse(objOther.GetLock("Exclusive", 0));
                Assert.IsTrue(objOther.GetLock("SingleUser", 0));
                Assert.IsTrue(m_objDb.ReleaseLock("Exclusive"));
                Assert.IsTrue(objOther.GetLock("Exclusive", 0));
                Assert.IsFalse(m_objDb.GetLock("NoSuchLock", 0));
            }
            finally
            {
                objOther.Close();
            }
        }

        [Test]
        public void MissingDatabaseDoesNotOpen()
        {
            // A path with no file makes Open return false rather than throw.
            Assert.IsFalse(new SecManDb(m_objLog).Open(Path.Combine(TestDb.Folder("SecManDb"), "None.ujx")));
        }
    }
}
