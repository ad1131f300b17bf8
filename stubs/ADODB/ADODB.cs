// Stand-in for the ADODB COM library and its Jet OLE DB provider, which do not exist off Windows.
// It holds only the members SecManSrv calls and does the work over SQLite (Mono.Data.Sqlite):
// the connection string's Data Source names the database file, and the Jet SQL the service
// holds is rewritten for SQLite by Connection.ToSqlite ([Param] parameters, "strings",
// UPDATE ... INNER JOIN ... SET, DELETE T.x FROM T). Recordsets are read whole into memory;
// a pessimistic recordset locks a row, within this process, from its first field write until
// Update, CancelUpdate or Close.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace ADODB
{
    public enum CursorTypeEnum { adOpenKeyset = 1, adOpenDynamic = 2 }
    public enum LockTypeEnum { adLockPessimistic = 2, adLockOptimistic = 3 }
    public enum CommandTypeEnum { adCmdUnspecified = -1, adCmdText = 1, adCmdTableDirect = 512 }
    public enum DataTypeEnum { adVarChar = 200, adVarWChar = 202 }
    public enum ParameterDirectionEnum { adParamInput = 1 }
    public enum EditModeEnum { adEditNone = 0, adEditInProgress = 1, adEditAdd = 2 }
    public enum AffectEnum { adAffectCurrent = 1 }
    public enum CursorLocationEnum { adUseClient = 3 }

    public class Property
    {
        public string Name { get; set; }
        public dynamic Value { get; set; }
    }

    public class Properties : List<Property>
    {
    }

    /// <summary>An interface with a class behind it, as in ADO, so that it passes to native code as a COM object.</summary>
    [ComImport, Guid("6A1C0F52-3B7D-4E36-9A41-2C0B9E1D7F10"), CoClass(typeof(ConnectionClass))]
    public interface Connection
    {
        Properties Properties { get; }
        void Open(string ConnectionString, object UserID, object Password, int Options);
        void Close();
        int BeginTrans();
        void CommitTrans();
        void RollbackTrans();
    }

    public class ConnectionClass : Connection
    {
        private static readonly Regex s_rxToken = new Regex("\"([^\"]*)\"|'(?:[^']|'')*'|\\[([^\\]]*)\\]");
        private SqliteConnection m_cn;
        private HashSet<string> m_setNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private int m_iTransactionLevel;

        /// <summary>
        /// Only these two properties exist, and setting their values changes nothing in this stub.
        /// In Jet they set the commit mode and the delay between lock retries.
        /// </summary>
        public Properties Properties { get; } = new Properties
        {
            new Property { Name = "Jet OLEDB:Transaction Commit Mode", Value = 0 },
            new Property { Name = "Jet OLEDB:Lock Delay", Value = 0 }
        };

        internal string Path { get; private set; }

        public void Open(string ConnectionString, object UserID, object Password, int Options)
        {
            // UserID, Password and Options are ignored and only Data Source is read from the
            // string, unlike ADO, which hands the others to the provider.
            string sPath = "";
            foreach (string sPart in ConnectionString.Split(';'))
            {
                int iEq = sPart.IndexOf('=');
                if (iEq > 0 && string.Compare(sPart.Substring(0, iEq).Trim(), "Data Source", true) == 0)
                    sPath = sPart.Substring(iEq + 1).Trim();
            }
            // A missing file throws FileNotFoundException here, where ADO raises a COMException.
            if (!File.Exists(sPath))
                throw new FileNotFoundException("Could not find file '" + sPath + "'.");
            Path = System.IO.Path.GetFullPath(sPath.Replace('\\', System.IO.Path.DirectorySeparatorChar));
            m_cn = new SqliteConnection("Data Source=" + Path + ";FailIfMissing=True");
            m_cn.Open();
            Run("PRAGMA busy_timeout = 5000");
            // Jet tells a column from a parameter by name: a bracketed name that is no table or
            // column of the database is a parameter.
            foreach (string sTable in Query("SELECT name FROM sqlite_master WHERE type IN ('table', 'view')"))
            {
                m_setNames.Add(sTable);
                m_setNames.UnionWith(Query("SELECT name FROM pragma_table_info('" + sTable + "')"));
            }
        }

        public void Close()
        {
            m_cn.Close();
            m_cn = null;
        }

        public int BeginTrans()
        {
            Run(m_iTransactionLevel == 0 ? "BEGIN" : "SAVEPOINT t" + m_iTransactionLevel);
            return ++m_iTransactionLevel;
        }

        public void CommitTrans()
        {
            --m_iTransactionLevel;
            Run(m_iTransactionLevel == 0 ? "COMMIT" : "RELEASE t" + m_iTransactionLevel);
        }

        public void RollbackTrans()
        {
            --m_iTransactionLevel;
            Run(m_iTransactionLevel == 0 ? "ROLLBACK" : "ROLLBACK TO t" + m_iTransactionLevel + "; RELEASE t" + m_iTransactionLevel);
        }

        private void Run(string sSql)
        {
            using (SqliteCommand cmd = new SqliteCommand(sSql, m_cn))
                cmd.ExecuteNonQuery();
        }

        private List<string> Query(string sSql)
        {
            List<string> list = new List<string>();
            using (SqliteCommand cmd = new SqliteCommand(sSql, m_cn))
            using (SqliteDataReader rdr = cmd.ExecuteReader())
                while (rdr.Read())
                    list.Add(rdr.GetString(0));
            return list;
        }

        /// <summary>Runs Jet SQL, binding the parameters by their order of first appearance.</summary>
        internal SqliteDataReader Execute(string sJetSql, Parameters objParameters)
        {
            List<string> listNames = new List<string>();
            SqliteCommand cmd = new SqliteCommand(ToSqlite(sJetSql, listNames), m_cn);
            for (int i = 0; i < listNames.Count; i++)
            {
                if (objParameters == null || i >= objParameters.Count)
                    throw new InvalidOperationException("No value given for one or more required parameters.");
                cmd.Parameters.AddWithValue("@p" + i, objParameters[i].Value ?? DBNull.Value);
            }
            return cmd.ExecuteReader();
        }

        internal string ToSqlite(string sJetSql, List<string> listParamNames)
        {
            string sSql = s_rxToken.Replace(sJetSql, m =>
            {
                if (m.Groups[1].Success)
                    return "'" + m.Groups[1].Value.Replace("'", "''") + "'";
                if (!m.Groups[2].Success)
                    return m.Value;
                string sName = m.Groups[2].Value;
                if (m_setNames.Contains(sName))
                    return "\"" + sName + "\"";
                int iParam = listParamNames.FindIndex(s => string.Compare(s, sName, true) == 0);
                if (iParam < 0)
                {
                    listParamNames.Add(sName);
                    iParam = listParamNames.Count - 1;
                }
                return "@p" + iParam;
            });

            sSql = Regex.Replace(sSql, @"^\s*DELETE\s+.*?\bFROM\b", "DELETE FROM", RegexOptions.IgnoreCase | RegexOptions.Singleline);

            Match mUpdate = Regex.Match(sSql, @"^\s*UPDATE\s+(.+?)\s+SET\s+(.+?)(?:\s+WHERE\s+(.+?))?\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (mUpdate.Success)
            {
                // SQLite takes no table name before a SET column, and names the joined table in
                // FROM with the join condition in WHERE.
                string sTarget = mUpdate.Groups[1].Value;
                List<string> listSet = new List<string>();
                foreach (string sAssignment in SplitTopLevel(mUpdate.Groups[2].Value))
                {
                    int iEq = sAssignment.IndexOf('=');
                    string sColumn = sAssignment.Substring(0, iEq).Trim();
                    int iDot = sColumn.LastIndexOf('.');
                    if (iDot > 0)
                    {
                        sTarget = sColumn.Substring(0, iDot);
                        sColumn = sColumn.Substring(iDot + 1);
                    }
                    listSet.Add(sColumn + " = " + sAssignment.Substring(iEq + 1).Trim());
                }
                string sWhere = mUpdate.Groups[3].Success ? mUpdate.Groups[3].Value : null;
                Match mJoin = Regex.Match(mUpdate.Groups[1].Value, @"^(\w+)\s+INNER\s+JOIN\s+(\w+)\s+ON\s+(.+)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                string sFrom = "";
                if (mJoin.Success)
                {
                    sFrom = " FROM " + (string.Compare(mJoin.Groups[1].Value, sTarget, true) == 0 ? mJoin.Groups[2].Value : mJoin.Groups[1].Value);
                    sWhere = "(" + mJoin.Groups[3].Value + ")" + (sWhere == null ? "" : " AND (" + sWhere + ")");
                }
                sSql = "UPDATE " + sTarget + " SET " + string.Join(", ", listSet) + sFrom + (sWhere == null ? "" : " WHERE " + sWhere);
            }
            return sSql;
        }

        private static List<string> SplitTopLevel(string s)
        {
            List<string> list = new List<string>();
            int iDepth = 0, iStart = 0;
            bool boolQuoted = false;
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i] == '\'') boolQuoted = !boolQuoted;
                else if (!boolQuoted && s[i] == '(') iDepth++;
                else if (!boolQuoted && s[i] == ')') iDepth--;
                else if (!boolQuoted && iDepth == 0 && s[i] == ',')
                {
                    list.Add(s.Substring(iStart, i - iStart));
                    iStart = i + 1;
                }
            }
            list.Add(s.Substring(iStart));
            return list;
        }
    }

    public class Parameter
    {
        public string Name { get; set; }
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; }
        public int Size { get; set; }
        public dynamic Value { get; set; }
    }

    public class Parameters : List<Parameter>
    {
        public Parameter this[string sName]
        {
            get { return Find(p => string.Compare(p.Name, sName, true) == 0); }
        }

        public void Append(Parameter objParameter)
        {
            Add(objParameter);
        }

        public void Delete(string sName)
        {
            Remove(this[sName]);
        }
    }

    public interface _Command
    {
        Connection ActiveConnection { get; set; }
        CommandTypeEnum CommandType { get; set; }
        string CommandText { get; set; }
        Parameters Parameters { get; }
        Parameter CreateParameter(string Name, DataTypeEnum Type, ParameterDirectionEnum Direction, int Size, object Value);
        Recordset Execute(out object RecordsAffected, object Parameters, int Options);
    }

    public class Command : _Command
    {
        public Connection ActiveConnection { get; set; }
        public CommandTypeEnum CommandType { get; set; }
        public string CommandText { get; set; }
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name, DataTypeEnum Type, ParameterDirectionEnum Direction, int Size, object Value)
        {
            return new Parameter { Name = Name, Type = Type, Direction = Direction, Size = Size, Value = Value };
        }

        public Recordset Execute(out object RecordsAffected, ref object Parameters, int Options)
        {
            return Execute(out RecordsAffected, Parameters, Options);
        }

        /// <summary>A statement that returns no rows gives a closed recordset.</summary>
        public Recordset Execute(out object RecordsAffected, object Parameters = null, int Options = -1)
        {
            // The Parameters and Options arguments are ignored, and the command's own Parameters
            // collection is always bound. ADO instead uses values passed in Parameters for that
            // run.
            Recordset rs = new Recordset();
            using (SqliteDataReader rdr = ((ConnectionClass)ActiveConnection).Execute(CommandText, this.Parameters))
            {
                RecordsAffected = rdr.RecordsAffected;
                if (rdr.FieldCount > 0)
                    rs.Load((ConnectionClass)ActiveConnection, rdr, null, LockTypeEnum.adLockOptimistic);
            }
            return rs;
        }
    }

    public class Field
    {
        private Recordset m_rs;
        private int m_iIndex;

        internal Field(Recordset rs, int iIndex)
        {
            m_rs = rs;
            m_iIndex = iIndex;
        }

        public string Name
        {
            get { return m_rs.m_listNames[m_iIndex]; }
        }

        public dynamic Value
        {
            get { return m_rs.GetValue(m_iIndex); }
            set { m_rs.SetValue(m_iIndex, value); }
        }
    }

    public class Fields
    {
        private Recordset m_rs;

        internal Fields(Recordset rs)
        {
            m_rs = rs;
        }

        public int Count
        {
            get { return m_rs.m_listNames.Count; }
        }

        public Field this[int iIndex]
        {
            get
            {
                if (iIndex < 0 || iIndex >= Count)
                    throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
                return new Field(m_rs, iIndex);
            }
        }

        public Field this[string sName]
        {
            get { return this[m_rs.m_listNames.FindIndex(s => string.Compare(s, sName, true) == 0)]; }
        }
    }

    public class Recordset
    {
        private class Row
        {
            public int Id;
            public long RowId;
            public object[] Values;
            public bool Deleted;
        }

        /// <summary>Rows locked by pessimistic recordsets, keyed by database, table and row.</summary>
        private static Dictionary<string, Recordset> s_dicRowLocks = new Dictionary<string, Recordset>();

        internal List<string> m_listNames = new List<string>();
        private List<Row> m_listRows;
        private int m_iPos;
        private ConnectionClass m_cn;
        private string m_sTable;
        private LockTypeEnum m_eLockType;
        private object[] m_EditValues;
        private string m_sRowLock;

        public CursorLocationEnum CursorLocation { get; set; }
        public CursorTypeEnum CursorType { get; set; }
        public LockTypeEnum LockType { get; set; }
        public EditModeEnum EditMode { get; private set; }

        public Fields Fields
        {
            get { return new Fields(this); }
        }

        public int State
        {
            get { return m_listRows == null ? 0 : 1; }
        }

        public void Open(object Source, Connection ActiveConnection, CursorTypeEnum CursorType, LockTypeEnum LockType, int Options)
        {
            // CursorType is ignored and all rows are read at Open, so later changes by other
            // connections never show, unlike ADO's keyset and dynamic cursors.
            string sSql = (string)Source;
            if (Options == (int)CommandTypeEnum.adCmdTableDirect)
                sSql = "SELECT * FROM [" + sSql + "]";
            // A whole table is read with its row ids, so that its rows can be written back.
            Match mTable = Regex.Match(sSql, @"^\s*SELECT\s+\*\s+FROM\s+\[?(\w+)\]?\s*;?\s*$", RegexOptions.IgnoreCase);
            string sTable = null;
            if (mTable.Success)
            {
                sTable = mTable.Groups[1].Value;
                sSql = "SELECT rowid, * FROM [" + sTable + "]";
            }
            using (SqliteDataReader rdr = ((ConnectionClass)ActiveConnection).Execute(sSql, null))
                Load((ConnectionClass)ActiveConnection, rdr, sTable, LockType);
        }

        internal void Load(ConnectionClass cn, SqliteDataReader rdr, string sTable, LockTypeEnum eLockType)
        {
            m_cn = cn;
            m_sTable = sTable;
            m_eLockType = eLockType;
            int iFirst = sTable == null ? 0 : 1;
            for (int i = iFirst; i < rdr.FieldCount; i++)
                m_listNames.Add(rdr.GetName(i));
            m_listRows = new List<Row>();
            while (rdr.Read())
            {
                Row row = new Row { Id = m_listRows.Count + 1, Values = new object[m_listNames.Count] };
                if (sTable != null)
                    row.RowId = rdr.GetInt64(0);
                for (int i = 0; i < row.Values.Length; i++)
                    row.Values[i] = ToJet(rdr.GetValue(i + iFirst));
                m_listRows.Add(row);
            }
            m_iPos = 0;
        }

        /// <summary>Jet has no 64-bit integers: a whole number comes back as Int32 where it fits.</summary>
        private static object ToJet(object objValue)
        {
            if (objValue is long && (long)objValue >= int.MinValue && (long)objValue <= int.MaxValue)
                return (int)(long)objValue;
            return objValue;
        }

        public bool BOF
        {
            get { return m_iPos < 0 || RecordCount == 0; }
        }

        public bool EOF
        {
            get { return m_iPos >= m_listRows.Count || RecordCount == 0; }
        }

        public int RecordCount
        {
            get { return m_listRows.Count(r => !r.Deleted); }
        }

        public void MoveFirst()
        {
            m_iPos = -1;
            MoveNext();
        }

        public void MoveLast()
        {
            m_iPos = m_listRows.Count;
            MovePrevious();
        }

        public void MoveNext()
        {
            do m_iPos++; while (m_iPos < m_listRows.Count && m_listRows[m_iPos].Deleted);
        }

        public void MovePrevious()
        {
            do m_iPos--; while (m_iPos >= 0 && m_listRows[m_iPos].Deleted);
        }

        public dynamic Bookmark
        {
            get { return (double)Current.Id; }
            set { m_iPos = m_listRows.FindIndex(r => r.Id == (double)value); }
        }

        /// <summary>Sorts the rows by "Column ASC, Column DESC, ..." and moves to the first.</summary>
        public string Sort
        {
            set
            {
                // Rows are sorted whatever CursorLocation is, while ADO sorts only client-side
                // recordsets.
                IEnumerable<Row> rows = m_listRows;
                IOrderedEnumerable<Row> sorted = null;
                foreach (string sKey in value.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    string[] parts = sKey.Trim().Split(' ');
                    int iField = m_listNames.FindIndex(s => string.Compare(s, parts[0], true) == 0);
                    bool boolDesc = parts.Length > 1 && string.Compare(parts[parts.Length - 1], "DESC", true) == 0;
                    Func<Row, object> key = r => r.Values[iField];
                    if (sorted == null)
                        sorted = boolDesc ? rows.OrderByDescending(key, s_Comparer) : rows.OrderBy(key, s_Comparer);
                    else
                        sorted = boolDesc ? sorted.ThenByDescending(key, s_Comparer) : sorted.ThenBy(key, s_Comparer);
                }
                if (sorted != null)
                    m_listRows = sorted.ToList();
                MoveFirst();
            }
        }

        private static readonly Comparer<object> s_Comparer = Comparer<object>.Create((a, b) =>
        {
            if (a is DBNull || b is DBNull)
                return (a is DBNull ? 0 : 1) - (b is DBNull ? 0 : 1);
            if (a.GetType() != b.GetType())
                return string.Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase);
            return a is string ? string.Compare((string)a, (string)b, StringComparison.OrdinalIgnoreCase) : Comparer<object>.Default.Compare(a, b);
        });

        private Row Current
        {
            get
            {
                if (m_iPos < 0 || m_iPos >= m_listRows.Count || m_listRows[m_iPos].Deleted)
                    throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return m_listRows[m_iPos];
            }
        }

        internal object GetValue(int iIndex)
        {
            return EditMode != EditModeEnum.adEditNone ? m_EditValues[iIndex] : Current.Values[iIndex];
        }

        internal void SetValue(int iIndex, object objValue)
        {
            if (EditMode == EditModeEnum.adEditNone)
            {
                if (m_eLockType == LockTypeEnum.adLockPessimistic)
                {
                    string sRowLock = m_cn.Path + "|" + m_sTable + "|" + Current.RowId;
                    lock (s_dicRowLocks)
                    {
                        Recordset rsOwner;
                        if (s_dicRowLocks.TryGetValue(sRowLock, out rsOwner) && rsOwner != this)
                            throw new InvalidOperationException("Could not update; currently locked.");
                        s_dicRowLocks[sRowLock] = this;
                    }
                    m_sRowLock = sRowLock;
                }
                m_EditValues = (object[])Current.Values.Clone();
                EditMode = EditModeEnum.adEditInProgress;
            }
            m_EditValues[iIndex] = objValue ?? DBNull.Value;
        }

        public void AddNew(object FieldList, object Values)
        {
            // FieldList and Values are ignored, whereas ADO assigns those values to the new
            // record.
            m_listRows.Add(new Row { Id = m_listRows.Max(r => (int?)r.Id).GetValueOrDefault() + 1, Values = Enumerable.Repeat((object)DBNull.Value, m_listNames.Count).ToArray() });
            m_iPos = m_listRows.Count - 1;
            m_EditValues = (object[])Current.Values.Clone();
            EditMode = EditModeEnum.adEditAdd;
        }

        public void Update(object Fields, object Values)
        {
            // Fields and Values are ignored, whereas ADO writes those values into the current
            // record before saving it.
            if (EditMode == EditModeEnum.adEditNone)
                return;
            Parameters objParameters = new Parameters();
            foreach (object objValue in m_EditValues)
                objParameters.Append(new Parameter { Value = objValue });
            string sColumns = string.Join(", ", m_listNames.Select(s => "[" + s + "]"));
            string sParams = string.Join(", ", m_listNames.Select((s, i) => "[?" + i + "]"));
            if (EditMode == EditModeEnum.adEditAdd)
            {
                m_cn.Execute("INSERT INTO [" + m_sTable + "] (" + sColumns + ") VALUES (" + sParams + ")", objParameters).Dispose();
                using (SqliteDataReader rdr = m_cn.Execute("SELECT last_insert_rowid()", null))
                {
                    rdr.Read();
                    Current.RowId = rdr.GetInt64(0);
                }
            }
            else
            {
                objParameters.Append(new Parameter { Value = Current.RowId });
                m_cn.Execute("UPDATE [" + m_sTable + "] SET (" + sColumns + ") = (" + sParams + ") WHERE rowid = [?rowid]", objParameters).Dispose();
            }
            Current.Values = m_EditValues;
            EndEdit();
        }

        public void CancelUpdate()
        {
            if (EditMode == EditModeEnum.adEditAdd)
                m_listRows.RemoveAt(m_iPos);
            EndEdit();
        }

        private void EndEdit()
        {
            EditMode = EditModeEnum.adEditNone;
            m_EditValues = null;
            if (m_sRowLock != null)
                lock (s_dicRowLocks)
                    s_dicRowLocks.Remove(m_sRowLock);
            m_sRowLock = null;
        }

        public void Delete(AffectEnum AffectRecords)
        {
            Parameters objParameters = new Parameters();
            objParameters.Append(new Parameter { Value = Current.RowId });
            m_cn.Execute("DELETE FROM [" + m_sTable + "] WHERE rowid = [?rowid]", objParameters).Dispose();
            Current.Deleted = true;
        }

        public void Close()
        {
            // A pending edit is dropped without error, whereas ADO raises an error when Close is
            // called while an edit is in progress.
            EndEdit();
            m_listRows = null;
            m_listNames = new List<string>();
        }
    }
}
