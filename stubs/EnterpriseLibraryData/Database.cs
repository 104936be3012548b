// Stand-in for Microsoft.Practices.EnterpriseLibrary.Data.Database and .Sql.SqlDatabase (outside code, not served).
// Only the members the parts call; each does its work through ADO.NET (System.Data.SqlClient).
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    /// <summary>A database reached through a connection string; commands run on their own connection or on a caller's transaction.</summary>
    public abstract class Database
    {
        private readonly string connectionString;
        private readonly DbProviderFactory factory;

        protected Database(string connectionString, DbProviderFactory factory)
        {
            if (string.IsNullOrEmpty(connectionString)) throw new ArgumentException("connectionString");
            this.connectionString = connectionString;
            // A null factory is accepted here and fails only when first used, whereas Enterprise
            // Library throws ArgumentNullException in its constructor.
            this.factory = factory;
        }

        public string ConnectionString { get { return connectionString; } }

        /// <summary>A new, closed connection to this database.</summary>
        public DbConnection CreateConnection()
        {
            DbConnection connection = factory.CreateConnection();
            connection.ConnectionString = connectionString;
            return connection;
        }

        public DbCommand GetStoredProcCommand(string storedProcedureName)
        {
            DbCommand command = factory.CreateCommand();
            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = storedProcedureName;
            return command;
        }

        public DbCommand GetSqlStringCommand(string query)
        {
            DbCommand command = factory.CreateCommand();
            command.CommandType = CommandType.Text;
            command.CommandText = query;
            return command;
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType, object value)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = BuildParameterName(name);
            parameter.DbType = dbType;
            parameter.Direction = ParameterDirection.Input;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        protected virtual string BuildParameterName(string name) { return name; }

        public object ExecuteScalar(DbCommand command)
        {
            using (DbConnection connection = OpenOwnConnection(command))
                return command.ExecuteScalar();
        }

        public object ExecuteScalar(DbCommand command, DbTransaction transaction)
        {
            if (transaction == null) return ExecuteScalar(command);
            Join(command, transaction);
            return command.ExecuteScalar();
        }

        public int ExecuteNonQuery(DbCommand command)
        {
            using (DbConnection connection = OpenOwnConnection(command))
                return command.ExecuteNonQuery();
        }

        public int ExecuteNonQuery(DbCommand command, DbTransaction transaction)
        {
            if (transaction == null) return ExecuteNonQuery(command);
            Join(command, transaction);
            return command.ExecuteNonQuery();
        }

        /// <summary>Reads on a connection of its own, which closes when the reader closes.</summary>
        public IDataReader ExecuteReader(DbCommand command)
        {
            DbConnection connection = OpenOwnConnection(command);
            try
            {
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Dispose();
                throw;
            }
        }

        public IDataReader ExecuteReader(DbCommand command, DbTransaction transaction)
        {
            if (transaction == null) return ExecuteReader(command);
            Join(command, transaction);
            return command.ExecuteReader();
        }

        public DataSet ExecuteDataSet(DbCommand command)
        {
            using (DbConnection connection = OpenOwnConnection(command))
                return Fill(command);
        }

        public DataSet ExecuteDataSet(DbCommand command, DbTransaction transaction)
        {
            if (transaction == null) return ExecuteDataSet(command);
            Join(command, transaction);
            return Fill(command);
        }

        private DataSet Fill(DbCommand command)
        {
            DataSet dataSet = new DataSet();
            using (DbDataAdapter adapter = factory.CreateDataAdapter())
            {
                adapter.SelectCommand = command;
                adapter.Fill(dataSet);
            }
            return dataSet;
        }

        /// <summary>
        /// A new connection is opened for every call, even inside an ambient TransactionScope,
        /// whereas Enterprise Library shares one connection per database for that scope's
        /// transaction.
        /// </summary>
        private DbConnection OpenOwnConnection(DbCommand command)
        {
            DbConnection connection = CreateConnection();
            connection.Open();
            command.Connection = connection;
            return connection;
        }

        private static void Join(DbCommand command, DbTransaction transaction)
        {
            command.Connection = transaction.Connection;
            command.Transaction = transaction;
        }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql
{
    /// <summary>A SQL Server database (System.Data.SqlClient).</summary>
    public class SqlDatabase : Database
    {
        public SqlDatabase(string connectionString) : base(connectionString, SqlClientFactory.Instance) { }

        protected override string BuildParameterName(string name)
        {
            return name.StartsWith("@") ? name : "@" + name;
        }
    }
}
