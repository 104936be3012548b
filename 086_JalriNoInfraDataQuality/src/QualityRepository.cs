/*
 * Reads and writes quality inspection reports, with their issue lines and image records, in a SQL
 * Server database through stored procedures. Saving goes through SaveReportItem. It opens one
 * connection and transaction, resolves the inspector's user id, writes the report header according
 * to its state, then walks the issues and images and dispatches each by its own state. All helpers
 * reuse one DbCommand and clear its parameters after each call, so the next step starts clean.
 * Loading one report reads the header row, then reuses the same command for its issues and images
 * before committing, while the list queries map only a summary subset of columns per row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Data.Common;
using System.Data.SqlClient;
using System.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlTypes;
using JalriNo.Domain.Core;
using JalriNo.Domain.Quality;
using JalriNo.Domain.Quality.Entities;
using JalriNo.General.BusinessEntities;
using JalriNo.General.DataAccess;

namespace JalriNo.Infra.Data.Quality
{
    /// <summary>
    /// Generic over the entity type, but the save and load paths convert to and from Report with as
    /// casts. TEntity is therefore expected to be Report; with any other class those casts yield
    /// null.
    /// </summary>
    public class QualityRepository<TEntity> : IQualityRepository<TEntity> where TEntity : class
    {
        /// <summary>
        /// Name of the connection string entry in the configuration file; each data method looks
        /// the entry up again on every call.
        /// </summary>
        protected string connectionStringName;
        /// <summary>
        /// Connection string resolved once from configuration when the repository is built.
        /// </summary>
        protected string stringConnection;
        /// <summary>
        /// Instance of TEntity created in the constructor through its parameterless constructor.
        /// </summary>
        protected TEntity currentType;

        #region Private Methods

        /// <summary>
        /// ReportIssues
        /// </summary>
        /// <param name="issue"></param>
        /// <param name="command"></param>
        protected void SaveReportIssues(ReportIssue issue, DbCommand command = null)
        {
            // With no command supplied nothing happens. Otherwise one issue line is inserted
            // through SaveReportIssues, and the scalar result becomes issue.ReportIssueId, so a
            // later update or delete of the same object can address the row. Parameters are
            // cleared at the end because the caller reuses this command for the next statement,
            // and stale parameters would otherwise be sent to the next procedure.
            if (command != null)
            {
                command.CommandText = "SaveReportIssues";
                command.CommandType = CommandType.StoredProcedure;
                command.Parameters.Add(new SqlParameter("QualityReportId", issue.ReportId));
                command.Parameters.Add(new SqlParameter("IssueId", issue.IssueId));
                command.Parameters.Add(new SqlParameter("Sequence", issue.Sequence));
                command.Parameters.Add(new SqlParameter("IsBoxesEntry", issue.IsBoxesEntry));
                command.Parameters.Add(new SqlParameter("IssueBunches", issue.Bunches));
                command.Parameters.Add(new SqlParameter("IssuePercentage", issue.Percentage));
                command.Parameters.Add(new SqlParameter("ReportIssue", issue.IsReported));
                command.Parameters.Add(new SqlParameter("Comments", issue.Comments));
                command.Parameters.Add(new SqlParameter("IsNonConformanceIssue", issue.IsNonConformanceIssue));
                // If the procedure returns no row, ExecuteScalar gives null and Convert.ToInt32
                // turns that into 0.
                int qualityReportIssueId = Convert.ToInt32(command.ExecuteScalar());
                issue.ReportIssueId = qualityReportIssueId;
                command.Parameters.Clear();
            }
        }

        protected void UpdateReportIssues(ReportIssue issue, DbCommand command = null)
        {
            // Same shape as the insert, but keyed on ReportIssueId, which must already hold the
            // database id. The report id is not sent, so an update never moves a line to another
            // report. Nothing happens when the command is null.
            if (command != null)
            {
                command.CommandText = "UpdateReportIssues";
                command.CommandType = CommandType.StoredProcedure;
                command.Parameters.Add(new SqlParameter("QualityReportIssueId", issue.ReportIssueId));
                command.Parameters.Add(new SqlParameter("IssueId", issue.IssueId));
                command.Parameters.Add(new SqlParameter("Sequence", issue.Sequence));
                command.Parameters.Add(new SqlParameter("IsBoxesEntry", issue.IsBoxesEntry));
                command.Parameters.Add(new SqlParameter("IssueBunches", issue.Bunches));
                command.Parameters.Add(new SqlParameter("IssuePercentage", issue.Percentage));
                command.Parameters.Add(new SqlParameter("ReportIssue", issue.IsReported));
                command.Parameters.Add(new SqlParameter("Comments", issue.Comments));
                command.Parameters.Add(new SqlParameter("IsNonConformanceIssue", issue.IsNonConformanceIssue));
                command.ExecuteNonQuery();
                command.Parameters.Clear();
            }
        }

        protected void DeleteReportIssue(ReportIssue issue, DbCommand command = null)
        {
            // Deletes one issue line by its ReportIssueId alone; the other fields of the issue are
            // not sent. Nothing happens when the command is null.
            if (command != null)
            {
                command.CommandText = "DeleteReportIssue";
                command.CommandType = CommandType.StoredProcedure;
                command.Parameters.Add(new SqlParameter("QualityReportIssueId", issue.ReportIssueId));
                command.ExecuteNonQuery();
                command.Parameters.Clear();
            }
        }

        /// <summary>
        /// Unlike the three writers above, this method requires the command. It reads every issue
        /// line of one report, each row joined with its issue definition (name, type, code, global
        /// id), and builds a ReportIssue with its Issue attached. A NULL in a nullable column
        /// leaves the property at its default. Name and IssueTypeId are read without a null check,
        /// so a NULL there throws. A report with no lines gives an empty list, not null.
        /// </summary>
        protected List<ReportIssue> GetReportIssues(int QualityReportId, DbCommand command)
        {
            command.CommandText = "GetQualityReportIssues";
            command.CommandType = CommandType.StoredProcedure;
            command.Parameters.Add(new SqlParameter("QualityReportId", QualityReportId));

            IDataReader reader = command.ExecuteReader();

            try
            {
                List<ReportIssue> issues = new List<ReportIssue>();
                while (reader.Read())
                {
                    // report
                    int qualityReportIssueIdColumn = reader.GetOrdinal("QualityReportIssueId");
                    // Ordinals are looked up again on every row; they come out the same each time,
                    // since a reader's column set does not change between rows.
                    int qualityReportIdColumn = reader.GetOrdinal("QualityReportId");
                    int issueIdColumn = reader.GetOrdinal("IssueId");
                    int sequenceColumn = reader.GetOrdinal("Sequence");
                    int isBoxesEntryColumn = reader.GetOrdinal("IsBoxesEntry");
                    int issueBunchesColumn = reader.GetOrdinal("IssueBunches");
                    int issuePercentageColumn = reader.GetOrdinal("IssuePercentage");
                    int reportIssueColumn = reader.GetOrdinal("ReportIssue");
                    int commentsColumn = reader.GetOrdinal("Comments");
                    int creationUtcDateColumn = reader.GetOrdinal("CreationUtcDate");
                    int isNonConformanceIssueColumn = reader.GetOrdinal("IsNonConformanceIssue");
                    // issue
                    int issueNameColumn = reader.GetOrdinal("Name");
                    // IssueTypeId is read with GetInt16, so the column must be a smallint; any
                    // other integer type raises an InvalidCastException.
                    int issueTypeIdColumn = reader.GetOrdinal("IssueTypeId");
                    int codeColumn = reader.GetOrdinal("Code");
                    int globalIdColumn = reader.GetOrdinal("GlobalId");

                    ReportIssue line = new ReportIssue();
                    line.ReportIssueId = reader.GetInt32(qualityReportIssueIdColumn);
                    line.ReportId = reader.GetInt32(qualityReportIdColumn);
                    line.IssueId = reader.GetInt32(issueIdColumn);
                    line.Sequence = reader.GetInt32(sequenceColumn);
                    if (!reader.IsDBNull(isBoxesEntryColumn))
                    {
                        line.IsBoxesEntry = reader.GetBoolean(isBoxesEntryColumn);
                    }
                    if (!reader.IsDBNull(issueBunchesColumn))
                    {
                        line.Bunches = reader.GetDecimal(issueBunchesColumn);
                    }
                    if (!reader.IsDBNull(issuePercentageColumn))
                    {
                        line.Percentage = reader.GetDecimal(issuePercentageColumn);
                    }
                    if (!reader.IsDBNull(reportIssueColumn))
                    {
                        line.IsReported = reader.GetBoolean(reportIssueColumn);
                    }
                    if (!reader.IsDBNull(commentsColumn))
                    {
                        line.Comments = reader.GetString(commentsColumn);
                    }
                    if (!reader.IsDBNull(isNonConformanceIssueColumn))
                    {
                        line.IsNonConformanceIssue = reader.GetBoolean(isNonConformanceIssueColumn);
                    }

                    // issue detail
                    Issue issue = new Issue();
                    // The issue id comes from the same IssueId column as the line's, so
                    // line.IssueId and line.Issue.IssueId always match.
                    issue.IssueId = reader.GetInt32(issueIdColumn);
                    issue.Name = reader.GetString(issueNameColumn);
                    issue.IssueTypeId = reader.GetInt16(issueTypeIdColumn);
                    if (!reader.IsDBNull(codeColumn))
                    {
                        issue.Code = reader.GetString(codeColumn);
                    }
                    if (!reader.IsDBNull(globalIdColumn))
                    {
                        issue.GlobalId = (Guid?)reader.GetGuid(globalIdColumn);
                    }
                    line.Issue = issue;
                    issues.Add(line);
                }
                return issues;
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                // The reader is closed in finally because the caller goes on to run more
                // statements on the same connection. A SqlConnection without multiple active
                // result sets allows only one open reader. Clearing the parameters lets the
                // command be reused for the next procedure.
                reader.Close();
                command.Parameters.Clear();
            }
        }

        /// <summary>
        /// Reports
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        protected TEntity SaveReportItem(TEntity item)
        {
            // Runs the whole save on one command bound to one transaction, so header, issues and
            // images commit together. The State dispatch decides how the header is written: Added
            // inserts it and takes the new id, Modified updates it, and Unchanged writes only the
            // child entries. Leaving the using blocks without reaching Commit disposes the
            // transaction, which rolls back the uncommitted work. Any exception is replaced by a
            // new Exception that carries only the original message.
            string connectionString = ConfigurationManager.ConnectionStrings[connectionStringName].ConnectionString;
            // With a TEntity that is not a Report this is null, and the first property access
            // below throws inside the try.
            Report qualityReport = item as Report;
            try
            {
                using (DbConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();
                    using (DbTransaction transaction = connection.BeginTransaction())
                    {
                        using (DbCommand command = connection.CreateCommand())
                        {
                            command.Transaction = transaction;

                            // This lookup must run first. The fresh command is still a plain text
                            // command here, while SaveReport and UpdateReport switch it to
                            // StoredProcedure and never switch it back. After them, the SELECT
                            // would be sent as a procedure name. An identifier with no matching
                            // user yields 0.
                            qualityReport.InspectedByEmployeeId = getUserIdFromIdentifier(qualityReport.InspectedByEmployeeIdentifier, command);

                            if (qualityReport.State == Report.ObjectState.Added)
                            {
                                // SaveReport writes the new id into qualityReport.QualityReportId
                                // before ManageReportIssues copies that id onto every issue line,
                                // so the order of these two calls is required. Swapped, the lines
                                // would be saved with the id the report held before the insert,
                                // typically 0.
                                SaveReport(qualityReport, command);
                                ManageReportIssues(qualityReport, command);
                                ManageReportImages(qualityReport, command);
                            }
                            else if (qualityReport.State == Report.ObjectState.Modified)
                            {
                                UpdateReport(qualityReport, command);
                                ManageReportIssues(qualityReport, command);
                                ManageReportImages(qualityReport, command);
                            }
                            else if (qualityReport.State == Report.ObjectState.Unchanged)
                            {
                                // The header is left untouched; only added, modified or deleted
                                // issues and images are written.
                                int QualityReportId = qualityReport.QualityReportId;
                                ManageReportIssues(qualityReport, command);
                                ManageReportImages(qualityReport, command);
                            }
                            else if (qualityReport.State == Report.ObjectState.Deleted)
                            {
                                int QualityReportId = qualityReport.QualityReportId;
                            }
                            // Commit happens only after every child write succeeded.
                            // ManageReportIssues and ManageReportImages have already removed
                            // deleted entries from the in-memory lists, so the returned object
                            // matches what was saved.
                            command.Transaction.Commit();

                            return qualityReport as TEntity;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>get an entity by id</summary>
        /// <param name="id">the id of the entity</param>
        /// <returns>the entity</returns>
        protected TEntity GetItem(string id)
        {
            // Loads one full report by id, so the id string is parsed as an int inside the try; a
            // non-numeric id ends in a rollback and an Exception with the parse message. The
            // header comes from GetQualityReport, whose report columns carry a QR suffix to keep
            // them apart from the joined purchase order, vendor, farm, customer, order and product
            // columns. The same command is then reused for the issue lines and the images before
            // the read-only transaction is committed.
            Database database = new SqlDatabase(ConfigurationManager.ConnectionStrings[connectionStringName].ConnectionString);

            DbConnection connection = database.CreateConnection();
            connection.Open();
            DbTransaction transaction = connection.BeginTransaction();
            DbCommand command = new SqlCommand();

            try
            {
                Report report = new Report();
                command = database.GetStoredProcCommand("GetQualityReport");
                command.Connection = connection;
                command.Transaction = transaction;
                database.AddInParameter(command, "QualityReportId", DbType.Int32, int.Parse(id));

                // Uses the Enterprise Library overload that takes the transaction, so this read
                // runs inside the same transaction as the later issue and image queries.
                IDataReader reader = database.ExecuteReader(command, command.Transaction);

                // One row is expected. With several rows, each overwrites the same Report and the
                // last one wins. With none, the Report keeps its defaults, QualityReportId stays
                // 0, and the issue and image lookups below run for id 0.
                while (reader.Read())
                {
                    // report
                    int qualityReportIdColumn = reader.GetOrdinal("QualityReportIdQR");
                    int reportDateColumn = reader.GetOrdinal("ReportDateQR");
                    int poLineIdColumn = reader.GetOrdinal("POLineIdQR");
                    int poTypeIdColumn = reader.GetOrdinal("POTypeIdQR");
                    int farmIdColumn = reader.GetOrdinal("FarmIdQR");
                    int awbMasterColumn = reader.GetOrdinal("AWBMasterQR");
                    int awbHomeColumn = reader.GetOrdinal("AWBHomeQR");
                    int awbDateColumn = reader.GetOrdinal("AWBDateQR");
                    int inspectedBoxesColumn = reader.GetOrdinal("InspectedBoxesQR");
                    int inspectedBunchesPerBoxColumn = reader.GetOrdinal("InspectedBunchesPerBoxQR");
                    int inspectedByColumn = reader.GetOrdinal("InspectedByQR");
                    int inspectedByEmployeeIdColumn = reader.GetOrdinal("InspectedByEmployeeIdQR");
                    int boxTemperatureColumn = reader.GetOrdinal("BoxTemperatureQR");
                    int commentsColumn = reader.GetOrdinal("CommentsQR");
                    int creationUtcDateColumn = reader.GetOrdinal("CreationUtcDateQR");
                    int reportCultureIdColumn = reader.GetOrdinal("ReportCultureIdQR");
                    int rateColumn = reader.GetOrdinal("RateQR");
                    int reportPercentagesColumn = reader.GetOrdinal("ReportPercentagesQR");
                    int totalPercentageColumn = reader.GetOrdinal("TotalPercentageQR");
                    int importerDateColumn = reader.GetOrdinal("ImporterDateQR");
                    int isQualityReportColumn = reader.GetOrdinal("IsQualityReportQR");
                    int isCustomerClaimColumn = reader.GetOrdinal("IsCustomerClaimQR");
                    int isConformingProductColumn = reader.GetOrdinal("IsConformingProductQR");
                    int isHighPriorityColumn = reader.GetOrdinal("IsHighPriorityQR");
                    int prebookColumn = reader.GetOrdinal("PrebookQR");
                    int flowerColorColumn = reader.GetOrdinal("FlowerColorQR");
                    int code4COMColumn = reader.GetOrdinal("Code4COMQR");
                    // references
                    int POIdColumn = reader.GetOrdinal("POId");
                    int POReferenceColumn = reader.GetOrdinal("PORef");
                    int PODueDateColumn = reader.GetOrdinal("PODueDate");
                    int POVendorDateColumn = reader.GetOrdinal("POVendorDate");
                    int POVendorSourceDateColumn = reader.GetOrdinal("POVendorSourceDate");
                    int VendorColumn = reader.GetOrdinal("Vendor");
                    int VendorIdColumn = reader.GetOrdinal("VendorId");
                    int FarmColumn = reader.GetOrdinal("Farm");
                    int FarmOrderIdColumn = reader.GetOrdinal("FarmOrderId");
                    int FarmOrderRefColumn = reader.GetOrdinal("FarmOrderRef");
                    int CustomerColumn = reader.GetOrdinal("Customer");
                    int CustomerIdColumn = reader.GetOrdinal("CustomerId");
                    int CustomerGroupColumn = reader.GetOrdinal("CustomerGroup");
                    int CustomerGroupIdColumn = reader.GetOrdinal("CustomerGroupId");
                    int OrderIdColumn = reader.GetOrdinal("OrderId");
                    int OrderPONoColumn = reader.GetOrdinal("OrderPONo");
                    int ProductColumn = reader.GetOrdinal("Product");
                    int ProductCodeColumn = reader.GetOrdinal("ProductCode");
                    int RecipeColumn = reader.GetOrdinal("Recipe");
                    int RecipeIdColumn = reader.GetOrdinal("RecipeId");
                    int ProductTypeIdColumn = reader.GetOrdinal("ProductTypeId");
                    int ProductUPCColumn = reader.GetOrdinal("ProductUPC");
                    int ProductUPCNameColumn = reader.GetOrdinal("ProductUPCName");
                    int ProductPulldateColumn = reader.GetOrdinal("ProductPulldate");
                    int ProductRetailPriceColumn = reader.GetOrdinal("ProductRetailPrice");
                    int BoxCodeColumn = reader.GetOrdinal("BoxCode");
                    int PackColumn = reader.GetOrdinal("Pack");
                    int BunchesPerBoxColumn = reader.GetOrdinal("BunchesPerBox");
                    int BoxesColumn = reader.GetOrdinal("Boxes");
                    // partner
                    int isPartnerColumn = reader.GetOrdinal("IsPartner");

                    // report
                    report.QualityReportId = reader.GetInt32(qualityReportIdColumn);
                    report.ReportDate = reader.GetDateTime(reportDateColumn);
                    report.POLineId = reader.GetInt32(poLineIdColumn);
                    report.POTypeId = reader.GetInt32(poTypeIdColumn);
                    // Nullable text columns become empty strings rather than null. When such a
                    // report is saved back, UpdateReport sends that empty string as a value, not
                    // as NULL.
                    report.FarmId = (!reader.IsDBNull(farmIdColumn)) ? reader.GetString(farmIdColumn) : "";
                    report.AWBMaster = (!reader.IsDBNull(awbMasterColumn)) ? reader.GetString(awbMasterColumn) : "";
                    report.AWBHome = (!reader.IsDBNull(awbHomeColumn)) ? reader.GetString(awbHomeColumn) : "";
                    if (!reader.IsDBNull(awbDateColumn))
                    {
                        report.AWBDate = reader.GetDateTime(awbDateColumn);
                    }
                    report.InspectedBoxes = reader.GetDecimal(inspectedBoxesColumn);
                    report.InspectedBunchesPerBox = reader.GetDecimal(inspectedBunchesPerBoxColumn);
                    report.InspectedBy = reader.GetString(inspectedByColumn);
                    // A missing inspector id becomes -1 and a missing box temperature 0. On save,
                    // SaveReportItem replaces the inspector id anyway with the result of the
                    // identifier lookup.
                    report.InspectedByEmployeeId = (!reader.IsDBNull(inspectedByEmployeeIdColumn)) ? reader.GetInt16(inspectedByEmployeeIdColumn) : -1;
                    report.BoxTemperature = (!reader.IsDBNull(boxTemperatureColumn)) ? reader.GetDecimal(boxTemperatureColumn) : 0;
                    report.Comments = (!reader.IsDBNull(commentsColumn)) ? reader.GetString(commentsColumn) : "";
                    report.ReportCultureId = reader.GetString(reportCultureIdColumn);
                    report.Rate = reader.GetBoolean(rateColumn);
                    report.ReportPercentages = reader.GetBoolean(reportPercentagesColumn);
                    // Columns read into nullable properties leave the property null when the
                    // column is NULL, instead of substituting a default.
                    if (!reader.IsDBNull(totalPercentageColumn))
                    {
                        report.TotalPercentage = reader.GetDecimal(totalPercentageColumn);
                    }
                    if (!reader.IsDBNull(importerDateColumn))
                    {
                        report.ImporterDate = reader.GetDateTime(importerDateColumn);
                    }
                    report.IsQualityReport = reader.GetBoolean(isQualityReportColumn);
                    report.IsCustomerClaim = reader.GetBoolean(isCustomerClaimColumn);

                    if (!reader.IsDBNull(isConformingProductColumn))
                    {
                        report.IsConformingProduct = reader.GetBoolean(isConformingProductColumn);
                    }

                    if (!reader.IsDBNull(isHighPriorityColumn))
                    {
                        report.IsHighPriority = reader.GetBoolean(isHighPriorityColumn);
                    }

                    if (!reader.IsDBNull(prebookColumn))
                    {
                        report.Prebook = reader.GetString(prebookColumn);
                    }

                    if (!reader.IsDBNull(flowerColorColumn))
                    {
                        report.FlowerColor = reader.GetString(flowerColorColumn);
                    }

                    if (!reader.IsDBNull(code4COMColumn))
                    {
                        report.Code4COM = reader.GetString(code4COMColumn);
                    }

                    // Joined reference columns fall back to 0 for ids and counts and to an empty
                    // string for text. For example, a report without a customer order gets OrderId
                    // 0 and an empty OrderPONo.
                    report.POId = (!reader.IsDBNull(POIdColumn)) ? reader.GetInt32(POIdColumn) : 0;
                    report.PORef = (!reader.IsDBNull(POReferenceColumn)) ? reader.GetString(POReferenceColumn) : "";

                    if (!reader.IsDBNull(PODueDateColumn))
                    {
                        report.PODueDate = reader.GetDateTime(PODueDateColumn);
                    }

                    if (!reader.IsDBNull(POVendorDateColumn))
                    {
                        report.POVendorDate = reader.GetDateTime(POVendorDateColumn);
                    }

                    if (!reader.IsDBNull(POVendorSourceDateColumn))
                    {
                        report.POVendorSourceDate = reader.GetDateTime(POVendorSourceDateColumn);
                    }

                    report.Vendor = (!reader.IsDBNull(VendorColumn)) ? reader.GetString(VendorColumn) : "";
                    report.VendorId = (!reader.IsDBNull(VendorIdColumn)) ? reader.GetInt32(VendorIdColumn) : 0;
                    report.Farm = (!reader.IsDBNull(FarmColumn)) ? reader.GetString(FarmColumn) : "";
                    report.FarmOrderId = (!reader.IsDBNull(FarmOrderIdColumn)) ? reader.GetInt32(FarmOrderIdColumn) : 0;
                    report.FarmOrderRef = (!reader.IsDBNull(FarmOrderRefColumn)) ? reader.GetString(FarmOrderRefColumn) : "";
                    report.Customer = (!reader.IsDBNull(CustomerColumn)) ? reader.GetString(CustomerColumn) : "";
                    report.CustomerId = (!reader.IsDBNull(CustomerIdColumn)) ? reader.GetInt32(CustomerIdColumn) : 0;
                    report.CustomerGroup = (!reader.IsDBNull(CustomerGroupColumn)) ? reader.GetString(CustomerGroupColumn) : "";
                    report.CustomerGroupId = (!reader.IsDBNull(CustomerGroupIdColumn)) ? reader.GetInt32(CustomerGroupIdColumn) : 0;
                    report.OrderId = (!reader.IsDBNull(OrderIdColumn)) ? reader.GetInt32(OrderIdColumn) : 0;
                    report.OrderPONo = (!reader.IsDBNull(OrderPONoColumn)) ? reader.GetString(OrderPONoColumn) : "";
                    report.Product = (!reader.IsDBNull(ProductColumn)) ? reader.GetString(ProductColumn) : "";
                    report.ProductCode = (!reader.IsDBNull(ProductCodeColumn)) ? reader.GetString(ProductCodeColumn) : "";
                    report.Recipe = (!reader.IsDBNull(RecipeColumn)) ? reader.GetString(RecipeColumn) : "";
                    report.RecipeId = (!reader.IsDBNull(RecipeIdColumn)) ? reader.GetInt32(RecipeIdColumn) : 0;
                    report.ProductTypeId = (!reader.IsDBNull(ProductTypeIdColumn)) ? reader.GetInt32(ProductTypeIdColumn) : 0;
                    report.ProductUPC = (!reader.IsDBNull(ProductUPCColumn)) ? reader.GetString(ProductUPCColumn) : "";
                    report.ProductUPCName = (!reader.IsDBNull(ProductUPCNameColumn)) ? reader.GetString(ProductUPCNameColumn) : "";
                    // Pull date and retail price are read with GetString, so these columns must be
                    // text in the result set; a date or money column here would throw an
                    // InvalidCastException.
                    report.ProductPulldate = (!reader.IsDBNull(ProductPulldateColumn)) ? reader.GetString(ProductPulldateColumn) : "";
                    report.ProductRetailPrice = (!reader.IsDBNull(ProductRetailPriceColumn)) ? reader.GetString(ProductRetailPriceColumn) : "";
                    report.BoxCode = (!reader.IsDBNull(BoxCodeColumn)) ? reader.GetString(BoxCodeColumn) : "";
                    report.Pack = (!reader.IsDBNull(PackColumn)) ? reader.GetInt32(PackColumn) : 0;
                    report.BunchesPerBox = (!reader.IsDBNull(BunchesPerBoxColumn)) ? reader.GetInt32(BunchesPerBoxColumn) : 0;
                    report.Boxes = (!reader.IsDBNull(BoxesColumn)) ? reader.GetInt32(BoxesColumn) : 0;
                    report.IsPartner = (!reader.IsDBNull(isPartnerColumn)) ? reader.GetBoolean(isPartnerColumn) : false;
                }
                // The reader must be closed and the parameters cleared before the command is
                // handed on. GetReportIssues sets its own procedure and parameter on the same
                // command, and the connection cannot hold two open readers.
                reader.Close();
                command.Parameters.Clear();
                report.ReportIssues = GetReportIssues(report.QualityReportId, command);
                report.ReportImages = GetReportImages(report, command);
                // Nothing was written, so committing only ends the transaction.
                command.Transaction.Commit();
                return report as TEntity;
            }
            catch (Exception ex)
            {
                // Rolls back and rethrows a plain Exception with only the original message; the
                // first error's type and stack trace are not carried over.
                command.Transaction.Rollback();
                throw new Exception(ex.Message);
            }
            finally
            {
                // Runs on success and failure alike, releasing the connection opened above.
                connection.Close();
                connection.Dispose();
            }
        }

        /// <summary>
        /// get all the entities filter by search value
        /// </summary>
        /// <param name="searchValue"></param>
        /// <param name="fromDate"></param>
        /// <param name="toDate"></param>
        /// <returns></returns>
        protected List<TEntity> GetReportsBySearhValue(string searchValue, string fromDate, string toDate)
        {
            // Searches reports by a free-text value and an optional date range, mapping each row
            // to a summary Report that holds only the id, report date, farm, inspector, vendor,
            // customer and product. An empty or null date string leaves that parameter off the
            // command, so the procedure's own handling of a missing FromDate or ToDate applies.
            // Dates are parsed with DateTime.Parse under the current culture and cut to midnight,
            // so a value with a 14:30 time of day is sent with the time at 00:00. A date that does
            // not parse rolls back and rethrows with the parse message.
            Database database = new SqlDatabase(ConfigurationManager.ConnectionStrings[connectionStringName].ConnectionString);

            DbConnection connection = database.CreateConnection();
            connection.Open();
            DbTransaction transaction = connection.BeginTransaction();
            DbCommand command = new SqlCommand();

            try
            {
                List<TEntity> reports = new List<TEntity>();
                command = database.GetStoredProcCommand("SearchQualityReport");
                command.Connection = connection;
                command.Transaction = transaction;
                database.AddInParameter(command, "SearchValue", DbType.String, searchValue);

                if (!string.IsNullOrEmpty(fromDate))
                {
                    DateTime from = DateTime.Parse(fromDate);
                    database.AddInParameter(command, "FromDate", DbType.Date, from.Date);
                }
                if (!string.IsNullOrEmpty(toDate))
                {
                    DateTime to = DateTime.Parse(toDate);
                    database.AddInParameter(command, "ToDate", DbType.Date, to.Date);
                }

                IDataReader reader = database.ExecuteReader(command, command.Transaction);

                // Unlike GetItem, most columns are read without a null check and only Farm is
                // guarded. A NULL in FarmId, InspectedBy, the inspector id, Vendor, VendorId,
                // Customer, CustomerId or Product throws and aborts the whole search.
                while (reader.Read())
                {
                    int qualityReportIdColumn = reader.GetOrdinal("QualityReportIdQR");
                    int reportDateColumn = reader.GetOrdinal("ReportDateQR");
                    int farmIdColumn = reader.GetOrdinal("FarmIdQR");
                    int inspectedByColumn = reader.GetOrdinal("InspectedByQR");
                    int inspectedByEmployeeIdColumn = reader.GetOrdinal("InspectedByEmployeeIdQR");
                    int VendorColumn = reader.GetOrdinal("Vendor");
                    int VendorIdColumn = reader.GetOrdinal("VendorId");
                    int FarmColumn = reader.GetOrdinal("Farm");
                    int CustomerColumn = reader.GetOrdinal("Customer");
                    int CustomerIdColumn = reader.GetOrdinal("CustomerId");
                    int ProductColumn = reader.GetOrdinal("Product");

                    Report report = new Report();
                    report.QualityReportId = reader.GetInt32(qualityReportIdColumn);
                    report.ReportDate = reader.GetDateTime(reportDateColumn);
                    report.FarmId = reader.GetString(farmIdColumn);
                    report.InspectedBy = reader.GetString(inspectedByColumn);
                    // The inspector id is read as a 16-bit value, so the column must be a
                    // smallint.
                    report.InspectedByEmployeeId = reader.GetInt16(inspectedByEmployeeIdColumn);
                    report.Vendor = reader.GetString(VendorColumn);
                    report.VendorId = reader.GetInt32(VendorIdColumn);
                    if (!reader.IsDBNull(FarmColumn))
                    {
                        report.Farm = reader.GetString(FarmColumn);
                    }
                    report.Customer = reader.GetString(CustomerColumn);
                    report.CustomerId = reader.GetInt32(CustomerIdColumn);
                    report.Product = reader.GetString(ProductColumn);

                    // Each summary is added through an as cast, so with a TEntity other than
                    // Report the list would fill with nulls.
                    reports.Add(report as TEntity);
                }
                // Parameters are cleared and the transaction committed even though this is a pure
                // read; the connection is closed in finally either way.
                reader.Close();
                command.Parameters.Clear();
                command.Transaction.Commit();
                return reports;
            }
            catch (Exception ex)
            {
                command.Transaction.Rollback();
                throw new Exception(ex.Message);
            }
            finally
            {
                connection.Close();
                connection.Dispose();
            }

        }

        /// <summary>
        /// Returns every quality report as the same summary Report used by the search, with no
        /// filter parameters, and gives an empty list when there are none. The column mapping and
        /// its null rules match GetReportsBySearhValue line for line, so a change to one mapping
        /// usually needs the same change in the other.
        /// </summary>
        protected List<TEntity> GetReports()
        {
            Database database = new SqlDatabase(ConfigurationManager.ConnectionStrings[connectionStringName].ConnectionString);

            DbConnection connection = database.CreateConnection();
            connection.Open();
            DbTransaction transaction = connection.BeginTransaction();
            DbCommand command = new SqlCommand();

            try
            {
                List<TEntity> reports = new List<TEntity>();
                command = database.GetStoredProcCommand("GetAllQualityReports");
                command.Connection = connection;
                command.Transaction = transaction;

                IDataReader reader = database.ExecuteReader(command, command.Transaction);

                while (reader.Read())
                {
                    int qualityReportIdColumn = reader.GetOrdinal("QualityReportIdQR");
                    int reportDateColumn = reader.GetOrdinal("ReportDateQR");
                    int farmIdColumn = reader.GetOrdinal("FarmIdQR");
                    int inspectedByColumn = reader.GetOrdinal("InspectedByQR");
                    int inspectedByEmployeeIdColumn = reader.GetOrdinal("InspectedByEmployeeIdQR");
                    int VendorColumn = reader.GetOrdinal("Vendor");
                    int VendorIdColumn = reader.GetOrdinal("VendorId");
                    int FarmColumn = reader.GetOrdinal("Farm");
                    int CustomerColumn = reader.GetOrdinal("Customer");
                    int CustomerIdColumn = reader.GetOrdinal("CustomerId");
                    int ProductColumn = reader.GetOrdinal("Product");

                    Report report = new Report();
                    report.QualityReportId = reader.GetInt32(qualityReportIdColumn);
                    report.ReportDate = reader.GetDateTime(reportDateColumn);
                    report.FarmId = reader.GetString(farmIdColumn);
                    report.InspectedBy = reader.GetString(inspectedByColumn);
                    report.InspectedByEmployeeId = reader.GetInt16(inspectedByEmployeeIdColumn);
                    report.Vendor = reader.GetString(VendorColumn);
                    report.VendorId = reader.GetInt32(VendorIdColumn);
                    if (!reader.IsDBNull(FarmColumn))
                    {
                        report.Farm = reader.GetString(FarmColumn);
                    }
                    report.Customer = reader.GetString(CustomerColumn);
                    report.CustomerId = reader.GetInt32(CustomerIdColumn);
                    report.Product = reader.GetString(ProductColumn);

                    reports.Add(report as TEntity);
                }
                reader.Close();
                command.Parameters.Clear();
                command.Transaction.Commit();
                return reports;
            }
            catch (Exception ex)
            {
                command.Transaction.Rollback();
                throw new Exception(ex.Message);
            }
            finally
            {
                connection.Close();
                connection.Dispose();
            }

        }

        /// <summary>
        /// update a item en the database
        /// </summary>
        /// <param name="item"></param>
        private int UpdateReport(Report report, DbCommand command)
        {
            // Writes the header of an existing report through UpdateReports, keyed on
            // QualityReportId, using the caller's command and transaction. Null reference and
            // nullable values are sent as DBNull, while Rate, ReportPercentages and the flag
            // properties are sent as they are. The returned id is the one already on the report,
            // since an update creates none.
            command.CommandType = CommandType.StoredProcedure;

            command.CommandText = "UpdateReports";

            command.Parameters.Add(new SqlParameter("@QualityReportId", report.QualityReportId));
            command.Parameters.Add(new SqlParameter("@ReportDate", report.ReportDate));
            command.Parameters.Add(new SqlParameter("@POLineId", report.POLineId));
            command.Parameters.Add(new SqlParameter("@POTypeId", report.POTypeId));
            command.Parameters.Add(new SqlParameter("@FarmId", report.FarmId ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@AWBMaster", report.AWBMaster ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@AWBHome", report.AWBHome ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@AWBDate", report.AWBDate ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@InspectedBoxes", report.InspectedBoxes));
            command.Parameters.Add(new SqlParameter("@InspectedBunchesPerBox", report.InspectedBunchesPerBox));
            command.Parameters.Add(new SqlParameter("@InspectedBy", report.InspectedBy));
            command.Parameters.Add(new SqlParameter("@InspectedByEmployeeId", report.InspectedByEmployeeId ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@BoxTemperature", report.BoxTemperature ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@Comments", report.Comments ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@ReportCultureId", report.ReportCultureId));
            command.Parameters.Add(new SqlParameter("@Rate", report.Rate));
            command.Parameters.Add(new SqlParameter("@ReportPercentages", report.ReportPercentages));

            // A null TotalPercentage is replaced by 0 on the report object itself before the
            // parameter is built. After an update the property is therefore never null, and the
            // DBNull fallback on the next parameter never applies here. SaveReport has no such
            // step, so a new report without a total is inserted with NULL.
            if (report.TotalPercentage == null)
            {
                decimal zero;
                report.TotalPercentage = zero = 0;
            }
            command.Parameters.Add(new SqlParameter("@TotalPercentage", report.TotalPercentage ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@ImporterDate", report.ImporterDate ?? (object)DBNull.Value));

            command.Parameters.Add(new SqlParameter("@IsQualityReport", report.IsQualityReport));
            command.Parameters.Add(new SqlParameter("@IsCustomerClaim", report.IsCustomerClaim));
            command.Parameters.Add(new SqlParameter("@IsConformingProduct", report.IsConformingProduct));
            command.Parameters.Add(new SqlParameter("@IsHighPriority", report.IsHighPriority));
            command.Parameters.Add(new SqlParameter("@Prebook", report.Prebook ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@FlowerColor", report.FlowerColor ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@Code4COM", report.Code4COM ?? (object)DBNull.Value));

            command.ExecuteNonQuery();
            int id = report.QualityReportId;
            command.Parameters.Clear();
            return id;
        }

        /// <summary>
        /// save item en the database
        /// </summary>
        /// <param name="item"></param>
        private int SaveReport(Report report, DbCommand command)
        {
            // Inserts a new report header through SaveReports on the caller's command. The scalar
            // result is taken as the new id and written straight back to report.QualityReportId.
            // SaveReportItem depends on this: ManageReportIssues copies that id onto every issue,
            // and ManageReportImages uses it as the picture entity id. Nulls become DBNull as in
            // UpdateReport.
            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "SaveReports";

            command.Parameters.Add(new SqlParameter("@ReportDate", report.ReportDate));
            command.Parameters.Add(new SqlParameter("@POLineId", report.POLineId));
            command.Parameters.Add(new SqlParameter("@POTypeId", report.POTypeId));
            command.Parameters.Add(new SqlParameter("@FarmId", report.FarmId ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@AWBMaster", report.AWBMaster ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@AWBHome", report.AWBHome ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@AWBDate", report.AWBDate ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@InspectedBoxes", report.InspectedBoxes));
            command.Parameters.Add(new SqlParameter("@InspectedBunchesPerBox", report.InspectedBunchesPerBox));
            command.Parameters.Add(new SqlParameter("@InspectedBy", report.InspectedBy));
            command.Parameters.Add(new SqlParameter("@InspectedByEmployeeId", report.InspectedByEmployeeId ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@BoxTemperature", report.BoxTemperature ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@Comments", report.Comments ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@ReportCultureId", report.ReportCultureId));
            command.Parameters.Add(new SqlParameter("@Rate", report.Rate));
            command.Parameters.Add(new SqlParameter("@ReportPercentages", report.ReportPercentages));
            command.Parameters.Add(new SqlParameter("@TotalPercentage", report.TotalPercentage ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@ImporterDate", report.ImporterDate ?? (object)DBNull.Value));

            command.Parameters.Add(new SqlParameter("@IsQualityReport", report.IsQualityReport));
            command.Parameters.Add(new SqlParameter("@IsCustomerClaim", report.IsCustomerClaim));
            command.Parameters.Add(new SqlParameter("@IsConformingProduct", report.IsConformingProduct));
            command.Parameters.Add(new SqlParameter("@IsHighPriority", report.IsHighPriority));
            command.Parameters.Add(new SqlParameter("@Prebook", report.Prebook ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@FlowerColor", report.FlowerColor ?? (object)DBNull.Value));
            command.Parameters.Add(new SqlParameter("@Code4COM", report.Code4COM ?? (object)DBNull.Value));

            // If the procedure returns nothing, Convert.ToInt32 of null gives 0, and the report
            // and its child rows get id 0.
            int id = Convert.ToInt32(command.ExecuteScalar());
            report.QualityReportId = id;
            command.Parameters.Clear();
            return id;
        }

        /// <summary>
        /// Looks up a user with a parameterised text query and returns the first column of the
        /// first matching row, converted to int. A null identifier is sent as an empty string. No
        /// match makes ExecuteScalar return null, which Convert.ToInt32 turns into 0, while a NULL
        /// in that column throws. The command must still be a text command when this runs.
        /// </summary>
        private int getUserIdFromIdentifier(string identifier, DbCommand command)
        {
            command.CommandText = "SELECT * FROM tblusers WHERE Identifier = @Identifier";
            command.Parameters.Add(new SqlParameter("@Identifier", identifier ?? string.Empty));

            int userId = Convert.ToInt32(command.ExecuteScalar());
            command.Parameters.Clear();
            return userId;
        }

        #endregion

        #region Image Methods

        /// <summary>
        /// Syncs each image entry with the picture store by its state: Added entries are saved,
        /// Modified ones updated, Deleted ones deleted and removed from the list, and Unchanged
        /// ones skipped. Each entry is first copied into a Picture tagged with table name
        /// QualityReports and the report id as a string, the same pair GetReportImages uses to read
        /// them back. ReportImages must not be null here, unlike ReportIssues in
        /// ManageReportIssues. Each DBManagerGeneral call receives the shared command that carries
        /// the transaction.
        /// </summary>
        private void ManageReportImages(Report report, DbCommand command)
        {
            DBManagerGeneral dbManager = new DBManagerGeneral(command.Connection.ConnectionString);
            for (int i = 0; i < report.ReportImages.Count; i++)
            {
                ReportImage reportImage = report.ReportImages[i];
                Picture picture = new Picture();
                picture.EntityId = report.QualityReportId.ToString();
                picture.PictureId = reportImage.ImageId;
                picture.Sequence = reportImage.Sequence;
                picture.RelativePath = reportImage.RelativePath;
                picture.Size = reportImage.Size;
                picture.TableName = "QualityReports";

                if (reportImage.State == ReportImage.ObjectState.Added)
                {
                    dbManager.SaveQualityReportPicture(picture, command);
                }
                else if (reportImage.State == ReportImage.ObjectState.Modified)
                {
                    dbManager.UpdateQualityReportPicture(picture, command);
                }
                else if (reportImage.State == ReportImage.ObjectState.Deleted)
                {
                    dbManager.DeletePicture(picture, command);
                    report.ReportImages.Remove(reportImage);
                    // Stepping the index back after a removal keeps the next entry from being
                    // skipped. With [A deleted, B], A is removed at i = 0 and i becomes -1; the
                    // loop then increments it to 0, and B, now at index 0, is processed.
                    i--;
                }
            }
        }

        /// <summary>
        /// Reads the pictures stored for this report under table name QualityReports and turns each
        /// into a ReportImage marked Unchanged, so a later save writes only the entries the caller
        /// changes. A null result from GetPictures gives an empty list.
        /// </summary>
        private List<ReportImage> GetReportImages(Report report, DbCommand command)
        {
            DBManagerGeneral dbManager = new DBManagerGeneral(command.Connection.ConnectionString);
            List<Picture> pictures = dbManager.GetPictures(report.QualityReportId, "QualityReports", command);
            List<ReportImage> images = new List<ReportImage>();
            if (pictures != null)
            {
                foreach (Picture picture in pictures)
                {
                    ReportImage image = new ReportImage();
                    image.ImageId = picture.PictureId;
                    image.RelativePath = picture.RelativePath;
                    image.Sequence = picture.Sequence;
                    image.Size = picture.Size;
                    image.State = ReportImage.ObjectState.Unchanged;
                    images.Add(image);
                }
            }
            return images;
        }
        #endregion

        #region Default methods
        /// <summary>
        /// Stamps every issue line, unchanged ones included, with the report's current id, then
        /// acts on each line by its state. Added lines are inserted and receive their new
        /// ReportIssueId, Modified lines are updated, and Deleted lines are deleted and removed
        /// from the list. Unchanged lines are left alone, and a null ReportIssues list is skipped
        /// entirely.
        /// </summary>
        private void ManageReportIssues(Report report, DbCommand command)
        {
            if (report.ReportIssues != null)
            {
                for (int i = 0; i < report.ReportIssues.Count; i++)
                {
                    ReportIssue issue = report.ReportIssues[i];
                    issue.ReportId = report.QualityReportId;
                    if (issue.State == ReportIssue.ObjectState.Added)
                    {
                        SaveReportIssues(issue, command);
                    }
                    else if (issue.State == ReportIssue.ObjectState.Modified)
                    {
                        UpdateReportIssues(issue, command);
                    }
                    else if (issue.State == ReportIssue.ObjectState.Deleted)
                    {
                        DeleteReportIssue(issue, command);
                        report.ReportIssues.Remove(issue);
                        // Same index step back as in ManageReportImages, so the entry that slides
                        // into the removed slot is still visited.
                        i--;
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// initialize the ConnectionStringName param
        /// </summary>
        /// <param name="ConnectionStringName"></param>
        public QualityRepository(string ConnectionStringName)
        {
            // Resolving the connection string here makes a missing configuration name fail when
            // the repository is built: the indexer returns null and reading ConnectionString
            // throws a NullReferenceException. Activator.CreateInstance<TEntity> requires a public
            // parameterless constructor on TEntity, or it throws a MissingMethodException.
            connectionStringName = ConnectionStringName;
            stringConnection = ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString;
            currentType = Activator.CreateInstance<TEntity>();
        }

        #region Public Methods

        #region SaveMethods

        /// <summary>
        /// save a entity
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public int Save(TEntity item)
        {
            return 0;
        }

        /// <summary>
        /// Saves a report with its issues and images in one transaction. It returns the same object
        /// with new ids filled in and deleted children removed.
        /// </summary>
        public TEntity SaveReport(TEntity item)
        {
            return this.SaveReportItem(item);
        }

        #endregion


        #region GetMethods

        /// <summary>get an item</summary>
        /// <param name="id">id of the item</param>
        /// <returns>the item</returns>
        public TEntity Get(string id)
        {
            // The id must be the numeric report id as text.
            return GetItem(id);
        }

        /// <summary>get all entities filter by the search value</summary>
        /// <param name="searchValue">the value search</param>
        /// <returns>a list with all the entities</returns>
        public List<TEntity> GetListOfItems(string searchValue, string fromDate, string toDate)
        {
            // Null or empty dates omit FromDate or ToDate from the procedure call.
            return GetReportsBySearhValue(searchValue, fromDate, toDate);
        }

        /// <summary>
        /// Overload without filters, backed by GetAllQualityReports.
        /// </summary>
        public List<TEntity> GetListOfItems()
        {
            return GetReports();
        }

        #endregion
        #endregion
    }
}
