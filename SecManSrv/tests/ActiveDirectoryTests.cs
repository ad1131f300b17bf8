/*
 * Seeds a fresh master database with one directory server, two local groups tied to directory
 * groups and an existing member, dave. It then runs the directory sync twice. The test checks the
 * users the sync creates, enables, disables, locks out and removes, and the configuration revision
 * after each run.
 */
using System;
using System.IO;
using NUnit.Framework;

namespace SecManSrv.Tests
{
    /// <summary>Runs against the test directory that stubs/ldap/start-slapd.sh starts.</summary>
    [TestFixture]
    public class ActiveDirectoryTests
    {
        [Test]
        public void SyncAddsUpdatesAndRemovesUsers()
        {
            string sFolder = TestDb.Folder("ActiveDirectory");
            // Removes whatever an earlier run left in the folder, so the database and any files
            // beside it start new.
            if (Directory.Exists(sFolder))
                Directory.Delete(sFolder, true);
            Log objLog = new Log();
            SecManDb objDb = new SecManDb(objLog);
            // Group 1 (Operators) and group 2 (Engineers) are each tied to a directory group of
            // the same name on server 1. Dave, id 9, starts in Operators with every property at
            // its default, and then property def 1 is set to 'dave'.
            Assert.IsTrue(objDb.Open(TestDb.Create(sFolder,
                "INSERT INTO ActiveDirectoryServers VALUES (1, 'localhost/DC=secman,DC=test', 'CN=admin,DC=secman,DC=test', 'secret');" +
                "INSERT INTO ActiveDirectoryUserGroups VALUES (1, 1, 'Operators');" +
                "INSERT INTO UserGroups VALUES (1, 'Operators', 1);" +
                "INSERT INTO ActiveDirectoryUserGroups VALUES (2, 1, 'Engineers');" +
                "INSERT INTO UserGroups VALUES (2, 'Engineers', 2);" +
                "INSERT INTO UserIds (Id, UserId) VALUES (9, 'dave');" +
                "INSERT INTO UserGroupUserIdMap VALUES (1, 9);" +
                "INSERT INTO UserProperties (UserIdId, PropertyDefId, Value, UpdateTime) SELECT 9, Id, DefaultValue, 0 FROM qSMUserPropertyDefs;" +
                "UPDATE UserProperties SET Value = 'dave' WHERE UserIdId = 9 AND PropertyDefId = 1;")));
            ActiveDirectoryUserGroups objSync = new ActiveDirectoryUserGroups(objLog, new AuditTrail(objLog, objDb), objDb);
            objSync.Update(true);

            User objAnn = objDb.GetUser(objDb.GetUserIdId("ann"));
            User objBob = objDb.GetUser(objDb.GetUserIdId("bob"));
            User objCarl = objDb.GetUser(objDb.GetUserIdId("carl"));
            Assert.AreEqual("ann", objAnn.UserId);
            Assert.IsTrue(objAnn.Enabled);
            Assert.IsFalse(objBob.Enabled);
            Assert.AreEqual(-1, objCarl.LoginAttempts, "carl, a member through Shift Leads, is locked out");
            Assert.AreEqual("localhost/DC=secman,DC=test", objAnn.Domain);
            // A database built from the same schema starts at revision 1 (see SecManDbTests), so 3
            // here means the first sync raised it twice.
            Assert.AreEqual(3, objDb.GetConfigurationRevision());
            // GetUserIdId gives 0 for a name with no user, so this checks that dave's user id is
            // gone altogether.
            Assert.AreEqual(0, objDb.GetUserIdId("dave"), "dave is no longer in the group");
            // Reads the map straight through the connection; only the first row is checked, and it
            // must be ann's.
            ADODB.Recordset rsEngineers = new ADODB.Command { ActiveConnection = objDb.Connection, CommandText = "SELECT UserIdId FROM UserGroupUserIdMap WHERE UserGroupId = 2;" }.Execute(out object o);
            Assert.AreEqual(objAnn.Id, Convert.ToInt64(rsEngineers.Fields[0].Value), "Engineers, which also holds a computer, gets its user");
            rsEngineers.Close();

            // Ann is disabled locally and the sync runs again. The directory's state is expected
            // to win: she is enabled again and the revision rises by one, from 3 to 4.
            objDb.UpdateUserProperty(objAnn, "Enabled", false);
            objSync.Update(true);
            Assert.IsTrue(objDb.GetUser(objAnn.Id).Enabled);
            Assert.AreEqual(4, objDb.GetConfigurationRevision());
            objDb.Close();
        }
    }
}
