// Stand-in for ADODB (ActiveX Data Objects, not to be had). A connection names an ODBC source and a
// database file ("DSN=...; DATABASE=path;"); here the database file is a SQLite database, opened
// through System.Data.SQLite, and the SQL given runs against it as it is. A recordset reads every
// row of its query at once (a client-side static cursor), or is built empty with appended fields.
// Only what ACEIT Librarian's DatabaseConverter calls.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;

namespace ADODB
{
    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }
    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3 }
    public enum CursorTypeEnum { adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3 }
    public enum LockTypeEnum { adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3, adLockBatchOptimistic = 4 }
    public enum CommandTypeEnum { adCmdText = 1, adCmdTable = 2 }
    public enum DataTypeEnum { adInteger = 3, adDouble = 5, adDate = 7, adBSTR = 8, adVarWChar = 202 }

    public class Connection
    {
        internal SQLiteConnection Database;

        public ObjectStateEnum State { get { return Database == null ? ObjectStateEnum.adStateClosed : ObjectStateEnum.adStateOpen; } }

        /// <summary>Opens the database that the connection string's DATABASE names.</summary>
        public void Open(string connectionString)
        {
            var parts = connectionString.Split(';').Select(p => p.Split(new[] { '=' }, 2))
                .Where(p => p.Length == 2).ToDictionary(p => p[0].Trim().ToUpperInvariant(), p => p[1].Trim());
            string path;
            if (!parts.TryGetValue("DATABASE", out path) || string.IsNullOrEmpty(path) || !System.IO.File.Exists(path))
                throw new InvalidOperationException(string.Format("The data source cannot open the database '{0}'.", path));
            Database = new SQLiteConnection("Data Source=" + path + ";Read Only=True;");
            Database.Open();
        }

        public void Close()
        {
            if (Database != null) Database.Dispose();
            Database = null;
        }
    }

    public class Field
    {
        internal Field(string name) { Name = name; }

        public string Name { get; private set; }

        /// <summary>The value in the current row; DBNull for a null.</summary>
        public object Value
        {
            get { return Owner.Current[Index]; }
            set { Owner.Current[Index] = value; }
        }

        internal Recordset Owner;
        internal int Index;
    }

    public class Fields : IEnumerable<Field>
    {
        private readonly List<Field> mFields = new List<Field>();
        private readonly Recordset mOwner;

        internal Fields(Recordset owner) { mOwner = owner; }

        public int Count { get { return mFields.Count; } }

        /// <summary>A field by its name, or by its position (a number or an enumeration member).</summary>
        public Field this[object index]
        {
            get
            {
                var name = index as string;
                if (name != null)
                    return mFields.First(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
                return mFields[Convert.ToInt32(index)];
            }
        }

        public void Append(string name, DataTypeEnum type)
        {
            mFields.Add(new Field(name) { Owner = mOwner, Index = mFields.Count });
        }

        public IEnumerator<Field> GetEnumerator() { return mFields.GetEnumerator(); }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class Recordset
    {
        private List<object[]> mRows = new List<object[]>();
        private int mPosition;

        public Recordset() { Fields = new Fields(this); }

        public Fields Fields { get; private set; }

        public CursorLocationEnum CursorLocation { get; set; }

        public bool EOF { get { return mPosition >= mRows.Count; } }

        public bool BOF { get { return mPosition < 0; } }

        public int RecordCount { get { return mRows.Count; } }

        /// <summary>The current row, counted from 1.</summary>
        public int AbsolutePosition { get { return mPosition + 1; } }

        internal object[] Current
        {
            get
            {
                if (EOF || BOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return mRows[mPosition];
            }
        }

        /// <summary>Runs the query and reads all of its rows.</summary>
        public void Open(object source, object activeConnection, CursorTypeEnum cursorType, LockTypeEnum lockType, CommandTypeEnum options)
        {
            var connection = (Connection)activeConnection;
            if (connection.Database == null) throw new InvalidOperationException("The connection is closed.");
            using (var command = new SQLiteCommand((string)source, connection.Database))
            using (var reader = command.ExecuteReader())
            {
                Fields = new Fields(this);
                for (int i = 0; i < reader.FieldCount; i++) Fields.Append(reader.GetName(i), DataTypeEnum.adBSTR);
                mRows = new List<object[]>();
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    mRows.Add(row);
                }
            }
            mPosition = 0;
        }

        /// <summary>Opens a recordset of the appended fields, with no rows.</summary>
        public void Open()
        {
            mRows = new List<object[]>();
            mPosition = 0;
        }

        /// <summary>
        /// Orders the rows by a field ("name ASC" or "name DESC"); the first row becomes current.
        /// </summary>
        public string Sort
        {
            get { return mSort; }
            set
            {
                mSort = value;
                var parts = value.Trim().Split(' ');
                int index = Fields[parts[0]].Index;
                var sorted = mRows.OrderBy(r => r[index] is DBNull ? null : r[index], Comparer<object>.Create(CompareValues)).ToList();
                if (parts.Length > 1 && parts[1].Equals("DESC", StringComparison.OrdinalIgnoreCase)) sorted.Reverse();
                mRows = sorted;
                mPosition = 0;
            }
        }

        private string mSort;

        private static int CompareValues(object x, object y)
        {
            if (x == null || y == null) return x == null ? (y == null ? 0 : -1) : 1;
            if (x is string || y is string) return string.Compare(Convert.ToString(x), Convert.ToString(y), StringComparison.OrdinalIgnoreCase);
            return Convert.ToDouble(x).CompareTo(Convert.ToDouble(y));
        }

        public void AddNew()
        {
            mRows.Add(Enumerable.Repeat((object)DBNull.Value, Fields.Count).ToArray());
            mPosition = mRows.Count - 1;
        }

        public void MoveFirst()
        {
            if (mRows.Count == 0) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            mPosition = 0;
        }

        public void MoveNext()
        {
            if (EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            mPosition++;
        }

        public void Close()
        {
            mRows = new List<object[]>();
            mPosition = 0;
        }
    }
}
