/*
 * Tests the service's outer parts on the machine's shared folder: starting and stopping against a
 * master database, and reading and repairing Config.xml. It also covers the shared log file and
 * its named mutex, the splitting of audit messages into History lines, and the installer's account
 * parameter. The config and log paths sit under the common application data folder, and the
 * service is expected to read and write them there. These tests therefore replace that Config.xml
 * and add to that log.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using NUnit.Framework;

namespace SecManSrv.Tests
{
    [TestFixture]
    public class ServiceTests
    {
        private static readonly string s_sConfigXml = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evritor", "PAC", "Config.xml");
        private static readonly string s_sLogFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evritor", "PAC", "SecManSrv", "SecMan.log");

        /// <summary>
        /// Opens up the protected start and stop handlers, so the service runs in this process
        /// without the service control manager.
        /// </summary>
        private class TestService : Service1
        {
            public void Start() { OnStart(new string[0]); }
            public void Stop() { OnStop(); }
        }

        /// <summary>
        /// Deletes and recreates the named temp folder, so each test starts from an empty one.
        /// </summary>
        private static string NewFolder(string sName)
        {
            string sFolder = TestDb.Folder(sName);
            if (Directory.Exists(sFolder))
                Directory.Delete(sFolder, true);
            Directory.CreateDirectory(sFolder);
            return sFolder;
        }

        [Test]
        public void StartDeploysAndStopUnloads()
        {
            string sFolder = NewFolder("Service");
            string sSlave = Path.Combine(sFolder, "Slave");
            Directory.CreateDirectory(sSlave);
            string sMaster = TestDb.Create(Path.Combine(sFolder, "Master"), TestDb.Items(sSlave));
            Directory.CreateDirectory(Path.GetDirectoryName(s_sConfigXml));
            // Auto deployment is on at a rate of 1 minute and there is no ActiveDirectory section,
            // which Start is expected to add with Rate 0.
            File.WriteAllText(s_sConfigXml, "<Config><SecManSrv><UjxPath>" + sMaster + "</UjxPath><AutoDeploy><Enabled>1</Enabled><Rate>1</Rate></AutoDeploy></SecManSrv></Config>");

            TestService objService = new TestService();
            objService.Start();
            string sSlaveDb = Path.Combine(sSlave, "SecManDb.ujx");
            // Waits up to 100 × 100 ms, that is 10 seconds, for the History file a deployment
            // writes, then stops whether or not it came.
            for (int i = 0; i < 100 && !File.Exists(Path.Combine(sFolder, "Master", "History", "SecMan.uhh")); i++)
                Thread.Sleep(100);
            objService.Stop();

            Assert.IsTrue(File.Exists(sSlaveDb));
            StringAssert.Contains("<Rate>0</Rate>", File.ReadAllText(s_sConfigXml), "the missing ActiveDirectory settings are added");
            string sLog = File.ReadAllText(s_sLogFile);
            StringAssert.Contains("Auto deployment enabled: rate = 1 minutes", sLog);
            // The stop message has to be the last thing in the log.
            StringAssert.EndsWith("SecManSrv stopped" + Environment.NewLine, sLog);
        }

        [Test]
        public void ConfigIsCreatedThenReadAndRepaired()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(s_sConfigXml));
            // With no file, Refresh(true) is expected to write a default one with auto deployment
            // off and PreWindows2000 at 1.
            File.Delete(s_sConfigXml);
            ConfigXml objConfig = new ConfigXml(new Log());
            Assert.IsTrue(objConfig.Refresh(true));
            Assert.IsFalse(objConfig.AutoDeployEnabled);
            StringAssert.Contains("<PreWindows2000>1</PreWindows2000>", File.ReadAllText(s_sConfigXml));

            // Spaces around UjxPath are expected to be trimmed, a Rate of "x" to read as 0, and
            // the missing AutoDeploy section to be written back.
            File.WriteAllText(s_sConfigXml, "<Config><SecManSrv><UjxPath> /x/SecManDb.ujx </UjxPath><ActiveDirectory><Enabled>1</Enabled><Rate>x</Rate><PreWindows2000>0</PreWindows2000></ActiveDirectory></SecManSrv></Config>");
            // The write time is moved ahead, a minute here and two below, so each rewrite carries
            // a later time than the one read before it.
            File.SetLastWriteTimeUtc(s_sConfigXml, DateTime.UtcNow.AddMinutes(1));
            Assert.IsTrue(objConfig.Refresh(true));
            Assert.AreEqual("/x/SecManDb.ujx", objConfig.UjxPath);
            Assert.IsTrue(objConfig.ActiveDirectoryEnabled);
            Assert.AreEqual(0, objConfig.ActiveDirectoryRate);
            Assert.IsFalse(objConfig.ActiveDirectoryPreWindows2000);
            StringAssert.Contains("<AutoDeploy>", File.ReadAllText(s_sConfigXml));

            File.WriteAllText(s_sConfigXml, "<Other />");
            File.SetLastWriteTimeUtc(s_sConfigXml, DateTime.UtcNow.AddMinutes(2));
            Assert.IsFalse(objConfig.Refresh(true), "a file without /Config is corrupted");
        }

        [Test]
        public void LogWritesOnlyNewMessagesOfAnItem()
        {
            Log objLog = new Log();
            string sMsg = "Item message " + Guid.NewGuid();
            // Three of these calls write: item 1, item 2, and item 1 again after its last message
            // is cleared. The repeat for item 1 and the empty message for item 3 do not. So the
            // text appears 3 times: Split gives 4 parts, minus 1.
            Assert.IsTrue(objLog.LogNewMsg("Test", 1, sMsg));
            Assert.IsFalse(objLog.LogNewMsg("Test", 1, sMsg));
            Assert.IsTrue(objLog.LogNewMsg("Test", 2, sMsg));
            objLog.ClearLastMsg("Test", 1);
            Assert.IsTrue(objLog.LogNewMsg("Test", 1, sMsg));
            Assert.IsFalse(objLog.LogNewMsg("Test", 3, ""));
            Assert.AreEqual(3, File.ReadAllText(s_sLogFile).Split(new[] { sMsg }, StringSplitOptions.None).Length - 1);

            // The thread takes the named log mutex and ends without releasing it, which leaves it
            // abandoned for the next waiter.
            Thread objThread = new Thread(() => new Mutex(false, "SecManLog").WaitOne());
            objThread.Start();
            objThread.Join();
            objLog.LogMsg("after an abandoned mutex " + sMsg);
            StringAssert.Contains("after an abandoned mutex " + sMsg, File.ReadAllText(s_sLogFile));
            bool boolReleased = false;
            // WaitOne(0) succeeds only if the mutex is free, so boolReleased shows that LogMsg
            // gave back the mutex it took over from the abandoned state.
            objThread = new Thread(() => { Mutex objMutex = new Mutex(false, "SecManLog"); if (boolReleased = objMutex.WaitOne(0)) objMutex.ReleaseMutex(); });
            objThread.Start();
            objThread.Join();
            Assert.IsTrue(boolReleased, "the log releases a mutex it took over");
        }

        [Test]
        public void AuditMessagesAreSplitIntoHistoryLines()
        {
            string sFolder = NewFolder("Audit");
            SecManDb objDb = new SecManDb(new Log());
            Assert.IsTrue(objDb.Open(TestDb.Create(sFolder)));
            AuditTrail objAuditTrail = new AuditTrail(new Log(), objDb);
            string sHistory = Path.Combine(sFolder, "History", "SecMan.uhh");
            // With the static AuditTrail flag off, nothing is logged and the History file is not
            // even created.
            SecManProperties.AuditTrail = false;
            objAuditTrail.LogMessage("not written");
            Assert.IsFalse(File.Exists(sHistory));

            SecManProperties.AuditTrail = true;
            objAuditTrail.NewTransaction();
            objAuditTrail.LogMessage("first\\nsecond " + new string('x', 300));
            objDb.Close();
            string[] lines = File.ReadAllLines(sHistory);
            Assert.AreEqual(3, lines.Length);
            StringAssert.EndsWith("\tSecMan\t128\t(S) first", lines[0]);
            Assert.AreEqual(229, lines[1].Split('\t')[3].Length);
            StringAssert.StartsWith(DateTime.UtcNow.ToString("yyyy-MM-dd"), lines[0]);
        }

        /// <summary>Mono's InstallContext keeps a parameter's leading '/', so the parameters are given without it.</summary>
        [Test]
        public void InstallerTakesTheAccountParameter()
        {
            SecManSrvInstaller objInstaller = new SecManSrvInstaller();
            // Installers[1] is cast as the process installer, and its Account is read after each
            // run.
            ServiceProcessInstaller objProcess = (ServiceProcessInstaller)objInstaller.Installers[1];
            // Each pair is a parameter and the expected account. "networkservice" matches
            // NetworkService regardless of case, an unknown "nobody" falls back to LocalSystem,
            // and "User" gives User.
            foreach (string[] test in new[] { new[] { "account=networkservice", "NetworkService" }, new[] { "account=nobody", "LocalSystem" }, new[] { "account=User", "User" } })
            {
                objInstaller.Context = new InstallContext(null, new[] { test[0], "user=ann" });
                // OnBeforeInstall is protected, so it is invoked by reflection with an empty state
                // table.
                objInstaller.GetType().GetMethod("OnBeforeInstall", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(objInstaller, new object[] { new Hashtable() });
                Assert.AreEqual(test[1], objProcess.Account.ToString());
            }
            // user=ann sets the user name, and with no password parameter the password is empty.
            Assert.AreEqual("ann", objProcess.Username);
            Assert.AreEqual("", objProcess.Password);
        }
    }
}
