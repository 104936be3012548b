/*
 * Reads company data from SQL Server and runs stored procedures. Each query written here opens its
 * own SqlConnection from the inherited ConnString and closes it before returning. The thin-company
 * lookups read rows of tblGlobalCompanies and hand each row to LoadThinCompany or
 * LoadThinGlobalCompany. Those copy the trimmed columns into a ThinCompany and then fetch its
 * Address with a second query on a separate connection, while the outer reader is still open.
 * Simpler lookups delegate to the base class's GetScalar and GetDataTable.
 * GetDataTableInStoredProcedure and ExecuteStoredProcedure run named procedures with parameters
 * supplied by the caller.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using JalriNo.Common.DataAccess;
using JalriNo.Companies.BusinessEntities;
using JalriNo.General.BusinessEntities;
using JalriNo.General.DataAccess;
namespace JalriNo.Companies.DataAccess
{
    [Serializable()]
    public class DBManagerCompanies : DBManagerCommon
    {
        /// <summary>
        /// The connection string goes to the base class and is read back through ConnString by
        /// every method below, so each call builds a fresh connection from it.
        /// </summary>
        public DBManagerCompanies(string ConnectionString)
            : base(ConnectionString)
        {
            // do nothing
        }

        /// <summary>
        /// Maps the current reader row into a ThinCompany, so the reader must be positioned on a
        /// row with the GlobalCompanyId, Name, NickName, Code, StoreManagementSystemClientId and
        /// ConnString columns. The address comes from tblCompanies by way of GetCompanyAddress,
        /// which runs a separate query for every row mapped. It can be null when that table has no
        /// matching row.
        /// </summary>
        protected ThinCompany LoadThinCompany(IDataReader DataReader)
        {
            ThinCompany ThinCompany = new ThinCompany();
            ThinCompany.Id = Conversions.ToInteger(Cast(DataReader["GlobalCompanyId"], TypeCode.Int32, false));
            ThinCompany.Name = Cast(DataReader["Name"], TypeCode.String, false).ToString().Trim();
            ThinCompany.NickName = Cast(DataReader["NickName"], TypeCode.String, false).ToString().Trim();
            ThinCompany.Code = Cast(DataReader["Code"], TypeCode.String, false).ToString().Trim();
            // Unlike the neighbouring string columns, this value is converted with
            // Conversions.ToString and is not trimmed, so surrounding spaces are kept.
            ThinCompany.StoreManagementSystemClientId = Conversions.ToString(Cast(DataReader["StoreManagementSystemClientId"], TypeCode.String, false));
            ThinCompany.ConnString = Cast(DataReader["ConnString"], TypeCode.String, false).ToString().Trim();
            ThinCompany.Address = GetCompanyAddress(ThinCompany.Id);
            return ThinCompany;
        }

        /// <summary>
        /// Identical to LoadThinCompany except for the last step. Here the address is looked up in
        /// tblGlobalCompanies through GetGlobalCompanyAddress, so a company that exists only
        /// globally still gets an address.
        /// </summary>
        protected ThinCompany LoadThinGlobalCompany(IDataReader DataReader)
        {
            ThinCompany ThinCompany = new ThinCompany();
            ThinCompany.Id = Conversions.ToInteger(Cast(DataReader["GlobalCompanyId"], TypeCode.Int32, false));
            ThinCompany.Name = Cast(DataReader["Name"], TypeCode.String, false).ToString().Trim();
            ThinCompany.NickName = Cast(DataReader["NickName"], TypeCode.String, false).ToString().Trim();
            ThinCompany.Code = Cast(DataReader["Code"], TypeCode.String, false).ToString().Trim();
            ThinCompany.StoreManagementSystemClientId = Conversions.ToString(Cast(DataReader["StoreManagementSystemClientId"], TypeCode.String, false));
            ThinCompany.ConnString = Cast(DataReader["ConnString"], TypeCode.String, false).ToString().Trim();
            ThinCompany.Address = GetGlobalCompanyAddress(ThinCompany.Id);
            return ThinCompany;
        }

        /// <summary>
        /// Returns null when no tblCompanies row has this GlobalCompanyId. Otherwise it returns the
        /// first matching row, mapped by DBManagerGeneral.LoadAddress using the aliased column
        /// names Street, Phone and TollFree.
        /// </summary>
        public Address GetCompanyAddress(int GlobalCompanyID)
        {
            SqlConnection myConnection = new SqlConnection(this.ConnString);
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader myReader = null;
            Address Address = null;
            myConnection.Open();
            myCommand.Connection = myConnection;
            //'Solo devuelvo la dirección de la empresa, ya que en esa tabla están los datos de las agencias
            myCommand.CommandText = " SELECT Address AS Street, City, State, ZipCode, PhoneNumber AS Phone, Fax, TollFreeNumber AS TollFree " + " FROM tblCompanies WHERE GlobalCompanyId = " + GlobalCompanyID.ToString();
            // The catch rethrows with a bare throw, which keeps the original stack trace; the
            // finally block does all the cleanup.
            try
            {
                myReader = myCommand.ExecuteReader();
                if (myReader.Read())
                {
                    Address = DBManagerGeneral.LoadAddress(myReader);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                // The reader is closed before the connection it was reading from. The null check
                // covers a failure in ExecuteReader, where no reader was assigned.
                if (myReader != null && !myReader.IsClosed)
                {
                    myReader.Close();
                    myReader.Dispose();
                }
                myConnection.Close();
                myConnection.Dispose();
                myCommand.Dispose();
            }

            return Address;
        }

        /// <summary>
        /// Same as GetCompanyAddress but reads tblGlobalCompanies, the table whose rows the
        /// thin-company methods load. Returns null when no row matches.
        /// </summary>
        public Address GetGlobalCompanyAddress(int GlobalCompanyID)
        {
            SqlConnection myConnection = new SqlConnection(this.ConnString);
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader myReader = null;
            Address Address = null;
            myConnection.Open();
            myCommand.Connection = myConnection;
            //'Solo devuelvo la dirección de la empresa, ya que en esa tabla están los datos de las agencias
            myCommand.CommandText = " SELECT Address AS Street, City, State, ZipCode, PhoneNumber AS Phone, Fax, TollFreeNumber AS TollFree " + " FROM tblGlobalCompanies WHERE GlobalCompanyId = " + GlobalCompanyID.ToString();
            try
            {
                myReader = myCommand.ExecuteReader();
                if (myReader.Read())
                {
                    Address = DBManagerGeneral.LoadAddress(myReader);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (myReader != null && !myReader.IsClosed)
                {
                    myReader.Close();
                    myReader.Dispose();
                }
                myConnection.Close();
                myConnection.Dispose();
                myCommand.Dispose();
            }

            return Address;
        }

        /// <summary>
        /// Returns every row of tblGlobalCompanies, or an empty list when the table is empty. Each
        /// row also costs one extra address query against tblCompanies through LoadThinCompany.
        /// </summary>
        public List<ThinCompany> GetThinCompanies()
        {
            SqlConnection myConnection = new SqlConnection(this.ConnString);
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader myReader = null;
            List<ThinCompany> ThinCompanies = new List<ThinCompany>();
            myConnection.Open();
            myCommand.Connection = myConnection;
            myCommand.CommandText = " SELECT * FROM tblGlobalCompanies ";
            try
            {
                myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    ThinCompanies.Add(LoadThinCompany(myReader));
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (myReader != null && !myReader.IsClosed)
                {
                    myReader.Close();
                    myReader.Dispose();
                }
                myConnection.Close();
                myConnection.Dispose();
                myCommand.Dispose();
            }

            return ThinCompanies;
        }

        /// <summary>
        /// The subquery collects the global ids linked to the local company with this CompanyId in
        /// tblCompanies. The result is every global company outside that set. For example, if local
        /// company 0 is linked to global id 5, every global company except 5 is returned. Address
        /// lookup follows the same per-row path as GetThinCompanies.
        /// </summary>
        public List<ThinCompany> GetThinExternalCompanies(int LocalCompanyId)
        {
            SqlConnection myConnection = new SqlConnection(this.ConnString);
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader myReader = null;
            List<ThinCompany> ThinCompanies = new List<ThinCompany>();
            myConnection.Open();
            myCommand.Connection = myConnection;
            myCommand.CommandText = " SELECT * FROM tblGlobalCompanies " + " WHERE GlobalCompanyId NOT IN " + "     (SELECT GlobalCompanyId FROM tblCompanies " + "      WHERE CompanyId = " + LocalCompanyId.ToString() + " )";
            try
            {
                myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    ThinCompanies.Add(LoadThinCompany(myReader));
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (myReader != null && !myReader.IsClosed)
                {
                    myReader.Close();
                    myReader.Dispose();
                }
                myConnection.Close();
                myConnection.Dispose();
                myCommand.Dispose();
            }

            return ThinCompanies;
        }

        /// <summary>
        /// When no row matches, this returns the empty ThinCompany created below, not null. Callers
        /// have to check its fields to detect a miss. A found row gets its address from
        /// tblCompanies through LoadThinCompany.
        /// </summary>
        public ThinCompany GetThinCompany(int GlobalCompanyID)
        {
            SqlConnection myConnection = new SqlConnection(this.ConnString);
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader myReader = null;
            ThinCompany ThinCompany = new ThinCompany();
            myConnection.Open();
            myCommand.Connection = myConnection;
            myCommand.CommandText = "SELECT * FROM tblGlobalCompanies " + "WHERE GlobalCompanyId = " + GlobalCompanyID.ToString();
            try
            {
                myReader = myCommand.ExecuteReader();
                if (myReader.Read())
                {
                    ThinCompany = LoadThinCompany(myReader);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (myReader != null && !myReader.IsClosed)
                {
                    myReader.Close();
                    myReader.Dispose();
                }
                myConnection.Close();
                myConnection.Dispose();
                myCommand.Dispose();
            }

            return ThinCompany;
        }

        public ThinCompany GetThinCompanyByCode(string CompanyCode)
        {
            SqlConnection myConnection = new SqlConnection(this.ConnString);
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader myReader = null;
            ThinCompany ThinCompany = new ThinCompany();
            myConnection.Open();
            myCommand.Connection = myConnection;
            myCommand.CommandText = "SELECT * FROM tblGlobalCompanies " + "WHERE Code = @Code";
            myCommand.Parameters.AddWithValue("@Code", CompanyCode.Trim());
            try
            {
                myReader = myCommand.ExecuteReader();
                if (myReader.Read())
                {
                    ThinCompany = LoadThinGlobalCompany(myReader);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (myReader != null && !myReader.IsClosed)
                {
                    myReader.Close();
                    myReader.Dispose();
                }
                myConnection.Close();
                myConnection.Dispose();
                myCommand.Dispose();
            }

            return ThinCompany;
        }

        /// <summary>
        /// Reads the GlobalCompanyId of the tblCompanies row whose CompanyId is 0, and converts the
        /// scalar result with Conversions.ToInteger.
        /// </summary>
        public int GetGlobalCompanyId()
        {
            string strQuery = "SELECT GlobalCompanyId FROM tblCompanies WHERE CompanyId = 0 ";
            return Conversions.ToInteger(GetScalar(strQuery));
        }

        public DataTable GetFacilitiesDataTable()
        {
            string strQuery = " SELECT * FROM tblFacilities ";
            return GetDataTable(strQuery);
        }

        /// <summary>
        /// Takes the first row of tblCompanies without any ordering. An empty table makes Rows[0]
        /// throw, and any further rows are ignored.
        /// </summary>
        public DataRow GetCompany()
        {
            DataRow dr;
            string strQuery = "SELECT * FROM tblCompanies ";
            dr = GetDataTable(strQuery).Rows[0];
            return dr;
        }

        public DataTable GetConnectionStringsBySessionId(string SessionId)
        {
            string strQuery = "[System].[GetConnectionStringsBySessionId]";
            return this.GetDataTableInStoredProcedure(strQuery, new SqlParameter("@SessionId", SessionId));
        }

        /// <summary>
        /// Fills and returns a new DataTable from the named procedure, with a 360-second command
        /// timeout. A null parameter array is skipped, so the procedure runs with no arguments. A
        /// SqlParameter instance can belong to only one command's collection, so callers should
        /// build new parameters for each call.
        /// </summary>
        public DataTable GetDataTableInStoredProcedure(string storedProcedureName, params SqlParameter[] ArrayParameters)
        {
            DataTable dataTable;
            SqlCommand myCommand;
            SqlDataAdapter myAdapter;
            // The using blocks dispose the adapter, the command and the connection in reverse
            // order of creation. The DataTable is already filled before they close, so it is still
            // usable after return.
            using (SqlConnection myConnection = new SqlConnection(this.ConnString))
            {
                myConnection.Open();
                using (myCommand = new SqlCommand())
                {
                    myCommand.Connection = myConnection;
                    myCommand.CommandType = CommandType.StoredProcedure;
                    myCommand.CommandText = storedProcedureName;
                    myCommand.CommandTimeout = 360;
                    if (ArrayParameters != null)
                    {
                        foreach (SqlParameter parameter in ArrayParameters)
                            myCommand.Parameters.Add(parameter);
                    }
                    using (myAdapter = new SqlDataAdapter(myCommand))
                    {
                        dataTable = new DataTable();
                        // The connection is already open here, so Fill leaves the connection's
                        // state to the enclosing using block.
                        myAdapter.Fill(dataTable);
                    }
                }
            }
            return dataTable;
        }

        /// <summary>
        /// Runs the named procedure with a 360-second timeout and returns the count from
        /// ExecuteNonQuery. That count is -1 when the procedure reports no affected rows, for
        /// example under SET NOCOUNT ON. Parameters follow the same rules as in
        /// GetDataTableInStoredProcedure.
        /// </summary>
        public int ExecuteStoredProcedure(string storedProcedureName, params SqlParameter[] ArrayParameters)
        {
            int numberOfAffectedRows = 0;
            SqlCommand myCommand;
            using (SqlConnection myConnection = new SqlConnection(this.ConnString))
            {
                myConnection.Open();
                using (myCommand = new SqlCommand())
                {
                    myCommand.Connection = myConnection;
                    myCommand.CommandType = CommandType.StoredProcedure;
                    myCommand.CommandText = storedProcedureName;
                    myCommand.CommandTimeout = 360;
                    if (ArrayParameters != null)
                    {
                        foreach (SqlParameter parameter in ArrayParameters)
                            myCommand.Parameters.Add(parameter);
                    }
                    numberOfAffectedRows = myCommand.ExecuteNonQuery();
                }
            }
            return numberOfAffectedRows;
        }

        /// <summary>
        /// Filter values for a bank-check search, built on the shared SearchParam fields. Unset
        /// date fields keep DateTime.MinValue and unset numbers keep 0, so code that reads them
        /// cannot tell an unset value from an explicit one.
        /// </summary>
        public class SearchListBankCheckParam : SearchParam
        {
            public string BusinessId;
            public string BusinessType;
            public int CheckNumber;
            public int BankAccountId;
            public DateTime DatePaidFrom;
            public DateTime DatePaidTo;
        }

    }
}
