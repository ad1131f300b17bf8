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
            File.Delete(sPath);
            string sSchema = Path.Combine(Path.GetDirectoryName(typeof(TestDb).Assembly.Location), "SecManDb.sql");
            using (SqliteConnection cn = new SqliteConnection("Data Source=" + sPath))
            {
                cn.Open();
                using (SqliteCommand cmd = new SqliteCommand(File.ReadAllText(sSchema) + sExtraSql, cn))
                    cmd.ExecuteNonQuery();
            }
            return sPath;
        }

        public static string Folder(string sName)
        {
            return Path.Combine(Path.GetTempPath(), "SecManSrvTests", sName);
        }
    }
}
