// Replacement for ADO (ADODB), which is COM and not to be had here: only the members that
// FinancialReport's GenerateReport calls, handed on to System.Data.SqlClient with the same
// connection string less its Provider= part. "?" markers are bound in order; a recordset holds its rows.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;

namespace ADODB
{
    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3 }
    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }
    public enum CommandTypeEnum { adCmdText = 1 }
    public enum DataTypeEnum { adInteger = 3, adVarWChar = 202 }
    public enum ParameterDirectionEnum { adParamInput = 1 }

    public class Connection
    {
        internal SqlConnection Sql;
        internal SqlTransaction Transaction;
        public string ConnectionString { get; set; }
        public int CommandTimeout { get; set; }
        public int ConnectionTimeout { get; set; }
        public CursorLocationEnum CursorLocation { get; set; }
        public Properties Properties { get; } = new Properties();
        public ObjectStateEnum State => Sql?.State == ConnectionState.Open ? ObjectStateEnum.adStateOpen : ObjectStateEnum.adStateClosed;

        /// <summary>
        /// This stub ignores ConnectionTimeout, CursorLocation and Properties when opening, whereas
        /// ADO applies its connection settings when it opens.
        /// </summary>
        public void Open()
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            builder.Remove("Provider");
            Sql = new SqlConnection(builder.ConnectionString);
            Sql.Open();
        }

        public int BeginTrans()
        {
            Transaction = Sql.BeginTransaction();
            return 1;
        }

        public void CommitTrans() { Transaction.Commit(); Transaction = null; }
        public void RollbackTrans() { Transaction.Rollback(); Transaction = null; }
        public void Close() => Sql.Close();

        public Recordset Execute(string CommandText)
        {
            object recordsAffected = null;
            return new Command { ActiveConnection = this, CommandText = CommandText, CommandTimeout = CommandTimeout }.Execute(ref recordsAffected);
        }
    }

    public class Property { public object Value { get; set; } }

    public class Properties
    {
        readonly Dictionary<string, Property> items = new Dictionary<string, Property>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// An unknown name adds and returns a new, empty Property here, whereas ADO raises an error
        /// for a name the collection lacks. A value set through it is stored and goes nowhere.
        /// </summary>
        public Property this[object Index] => items.TryGetValue(Index.ToString(), out var p) ? p : items[Index.ToString()] = new Property();
    }

    public class Parameter
    {
        public string Name { get; set; }
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; }
        public int Size { get; set; }
        public object Value { get; set; }
    }

    public class Parameters : List<Parameter>
    {
        public void Append(Parameter Object) => Add(Object);
    }

    public class Command
    {
        public Connection ActiveConnection { get; set; }
        public string CommandText { get; set; }
        public CommandTypeEnum CommandType { get; set; } = CommandTypeEnum.adCmdText;
        public int CommandTimeout { get; set; }
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name, DataTypeEnum Type, ParameterDirectionEnum Direction, int Size, object Value) =>
            new Parameter { Name = Name, Type = Type, Direction = Direction, Size = Size, Value = Value };

        public Recordset Execute(ref object RecordsAffected)
        {
            int marker = 0;
            var sql = new SqlCommand(Regex.Replace(CommandText, @"\?", m => "@p" + ++marker), ActiveConnection.Sql, ActiveConnection.Transaction) { CommandTimeout = CommandTimeout };
            for (int i = 0; i < Parameters.Count; i++)
                sql.Parameters.Add(new SqlParameter("@p" + (i + 1), Parameters[i].Type == DataTypeEnum.adInteger ? SqlDbType.Int : SqlDbType.NVarChar, Parameters[i].Size) { Value = Parameters[i].Value ?? DBNull.Value });
            var recordset = new Recordset();
            using (var reader = sql.ExecuteReader())
            {
                recordset.Rows.Load(reader);
                RecordsAffected = reader.RecordsAffected;
            }
            return recordset;
        }
    }

    public class Recordset
    {
        internal readonly DataTable Rows = new DataTable();
        /// <summary>
        /// EOF is true here only for a result with no rows, and the stub has no way to move through
        /// the rows. In ADO, EOF turns true once the cursor moves past the last row.
        /// </summary>
        public bool EOF => Rows.Rows.Count == 0;

        // The rows, a line each with their values split by "|", so that a macro's arguments can be shown.
        public override string ToString() => string.Join("; ", Rows.Rows.Cast<DataRow>().Select(r => string.Join("|", r.ItemArray)));
    }
}
