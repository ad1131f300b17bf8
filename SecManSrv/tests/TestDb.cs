/*
 * Builds SQLite test databases from the schema file beside the test assembly and runs further SQL
 * on them. That SQL goes directly through Mono.Data.Sqlite, not through the ADODB layer, so it
 * must be SQLite's own dialect.
 */
using System.IO;
using Mono.Data.Sqlite;

namespace SecManSrv.Tests
{
    /// <summary>Makes a master SecManDb from the shipped schema in a folder of its own.</summary>
    static class TestDb
    {
        public static string Create(string sFolder, string sExtraSql = "")
        {
            Directory.CreateDirectory(sFolder);
            string sPath = Path.Combine(sFolder, "SecManDb.ujx");
            // Removes an old file so the schema runs on an empty database.
            File.Delete(sPath);
            string sSchema = Path.Combine(Path.GetDirectoryName(typeof(TestDb).Assembly.Location), "SecManDb.sql");
            // The extra SQL is appended to the schema and run as one batch, so it can use the
            // schema's tables and views.
            Execute(sPath, File.ReadAllText(sSchema) + sExtraSql);
            return sPath;
        }

        public static void Execute(string sPath, string sSql)
        {
            using (SqliteConnection cn = new SqliteConnection("Data Source=" + sPath))
            {
                cn.Open();
                using (SqliteCommand cmd = new SqliteCommand(sSql, cn))
                    cmd.ExecuteNonQuery();
            }
        }

        /// <summary>A PC item deploying to sSlaveFolder, a T800 item and the SecMan item whose zone turns the audit trail on.</summary>
        public static string Items(string sSlaveFolder)
        {
            return "INSERT INTO SecurityZones (Id, SecurityZone, DeploymentComputer) VALUES (1, 'Zone', '');" +
                "INSERT INTO SecurityItems VALUES (1, 'SecMan', 'SecMan', '', 0, 0, 0, 0);" +
                "INSERT INTO SecurityItems VALUES (2, 'Evritor Suite Pc', 'PC1', '/Security Db path = " + sSlaveFolder + "\\SecManDb.ujx', 1, 0, 0, 0);" +
                "INSERT INTO SecurityItems VALUES (3, 'T800 / Eycon', 'Eycon1', '', 1, 0, 0, 0);" +
                "INSERT INTO SecurityZoneSecurityItemMap VALUES (1, 1), (1, 2), (1, 3);" +
                "INSERT INTO SecurityZoneProperties (SecurityZoneId, PropertyDefId, Value) SELECT 1, Id, 'True' FROM PropertyDefs WHERE Name = 'Audit trail';";
        }

        public static string Folder(string sName)
        {
            // Each name gets its own folder under the temp path, and every run reuses it.
            return Path.Combine(Path.GetTempPath(), "SecManSrvTests", sName);
        }
    }
}
