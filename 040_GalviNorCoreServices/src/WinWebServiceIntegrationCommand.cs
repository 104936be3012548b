/*
 * Exposes a WCF service that looks up invoice integration numbers and starts background data
 * transfers between configured sources and destinations for chosen business units. DoTransfer
 * takes the caller's session id, then on a background task reads the configuration sections and
 * keeps the sync processes that cover the requested company codes. It builds a source/destination
 * pair with parameter arrays for each enabled process and hands them to tranfer. tranfer reads
 * each source, records the distinct process stages it finds, and saves the data to the
 * destination. Event provider settings read while building the pairs go into static fields that
 * the event handler and stage registration use later.
 */
using GalviNor.Core.DataAccess;
using System;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.ServiceModel;
using JalriNo.Integration.Core;
using System.ServiceModel.Activation;
using JalriNo.DataSync.Configuration;

namespace GalviNor.Core.Services
{
    /// <summary>
    /// One instance serves each session, and calls within a session may run at the same time, so
    /// instance fields belong to one session while the static fields below are shared by every
    /// session.
    /// </summary>
    [ServiceBehavior(
    InstanceContextMode = InstanceContextMode.PerSession,
    ConcurrencyMode = ConcurrencyMode.Multiple,
    UseSynchronizationContext = false)]
    [AspNetCompatibilityRequirementsAttribute(RequirementsMode = AspNetCompatibilityRequirementsMode.Allowed)]
    public class WinWebServiceIntegrationCommand : IWinWebServiceIntegrationCommand
    {
        #region "SenttingVariables"
        /// <summary>
        /// Holds the last transfer started on this session's instance; DoTransfer replaces it on
        /// each call.
        /// </summary>
        Task tskTransfer;
        
        /// <summary>
        /// Set by GetDataSourcesAndDataDestinationsWithParameters to the event provider type name
        /// that ProcessStateChanged creates for each event.
        /// </summary>
        static string eventLogType = "";
        /// <summary>
        /// Assembly-qualified type name that RegisterEstimatesSyncProcesses resolves with
        /// Type.GetType and creates through reflection.
        /// </summary>
        static string productionDataAccess = "JalriNo.Integration.CylaFen.DataAccess.ProductionDataAccess, JalriNo.Integration.CylaFen.DataAccess";
        /// <summary>
        /// Event provider parameter values passed to RegisterEvent; this stays null when the last
        /// enabled process configures none.
        /// </summary>
        static string[] eventArgs = null;
        /// <summary>
        /// One-element array with the event provider connection string; it is used as constructor
        /// arguments both for the event provider and for the production data access object.
        /// </summary>
        static string[] globalConstructorEventLog = null;

        private Dictionary<DataSyncProcess, List<string>> dccDataSyncProcessNotExectuedAllBusinessUnit;
        private Dictionary<DataSyncProcess, List<string>> dccDataSyncProcessBusinessUnits;

        //Session
        private string currentSessionId = string.Empty;

        #endregion
        #region "Declaration"
        public WinWebServiceIntegrationCommand()
        {
            dccDataSyncProcessNotExectuedAllBusinessUnit = new Dictionary<DataSyncProcess, List<string>>();
            dccDataSyncProcessBusinessUnits = new Dictionary<DataSyncProcess, List<string>>();
        }
        #endregion
        #region "methods"

        //Interface Methods
        public string GetInvoiceIntegrationNumber(string ISalesIntegratorConnectionId, string CustomerIntegrationCode, string PONumber, int OrderType, string connectionString)
        {
            // Every failure in this block, including the argument check and a non-numeric
            // connection id that makes int.Parse throw, ends in the catch below, so the caller
            // gets an empty string instead of a fault.
            try
            {
                // Only a connection string that exactly matches one of this host's configured
                // connection strings is accepted.
                if (!ConfigurationManager.ConnectionStrings.Cast<ConnectionStringSettings>().Any(setting => setting.ConnectionString == connectionString))
                    throw new ArgumentException("The connection string is not one of this host's connection strings.", "connectionString");
                IntegratorDataAccess integratorDataAccess = new IntegratorDataAccess(connectionString);
               IntegratorConnection integratorConnection = integratorDataAccess.GetEntityByID<IntegratorConnection>(int.Parse(ISalesIntegratorConnectionId));

                Dictionary<string, object> NamedParameters = integratorConnection.NamedParameters;
                // The factory builds the sales integrator from the connection's class type and
                // named parameters, and the integer order type is cast to the OrderType enum with
                // no range check.
                string strInvoiceIntegrationCode = IntegratorFactory.CreateSalesIntegrator(
                                                integratorConnection.Type.ClassType,
                                                NamedParameters).GetInvoiceIntegrationNumber(CustomerIntegrationCode, PONumber, (OrderType)OrderType);
                return strInvoiceIntegrationCode;

            }

            catch (Exception x)
            {
                // Appends to the fixed log file, or creates it and writes a timestamp header line
                // when it does not exist yet, then records the message and the inner exception or
                // a placeholder line.
                StreamWriter streamWriter = null;
                if (File.Exists(@"C:\LoobriNex\Log"))
                {
                    streamWriter = File.AppendText(@"C:\LoobriNex\Log");
                }
                else
                {
                    streamWriter = new StreamWriter(@"C:\LoobriNex\Log");
                    streamWriter.WriteLine("Hora Evento" + DateTime.Now.ToString());
                }

                streamWriter.WriteLine(x.Message);
                streamWriter.WriteLine(x.InnerException == null ? "No hay InnerException" : x.InnerException.ToString());
                streamWriter.Close();
                return "";
            }
        }

        /// <summary>
        /// Returns at once; the transfer runs on a background task, and any exception it throws
        /// never reaches the caller.
        /// </summary>
        public string DoTransfer(string companyCodes, string weekId)
        {
            //Current session.
            if (OperationContext.Current != null)
            {
                // Reads the SessionID header in the "gs" namespace; the background transfer later
                // passes this value to stage registration.
                currentSessionId = OperationContext.Current.IncomingMessageHeaders.GetHeader<string>("SessionID", "gs");
            }

            // The lambda captures companyCodes and weekId; it reads currentSessionId only when
            // tranfer runs, so a later call on the same session can change the value it sees.
            tskTransfer = Task.Factory.StartNew(() =>
            {
                // Configuration is read inside the task, so a missing or invalid section fails
                // only the background work.
                BusinessUnitDataSyncConfiguration businessUnitDataSyncConfiguration = (BusinessUnitDataSyncConfiguration)System.Configuration.ConfigurationManager.GetSection("businessUnitDataSyncConfiguration");

                //Companies Code.
                string[] _companiesCodes = companyCodes.Split(",".ToCharArray());

                Dictionary<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>> dccEstimateTransfornArgs = new Dictionary<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>>();
                // Filled by configBusinessSyncProcess: each sync process that covers a requested
                // company maps to the list of those company codes.
                Dictionary<DataSyncProcess, List<string>> dccDataSyncProcessBusinessUnits = new Dictionary<DataSyncProcess, List<string>>();

                foreach (BusinessUnitDataSyncProcess item in businessUnitDataSyncConfiguration.BusinessUnitDataSyncProcesses)
                {
                    configBusinessSyncProcess(item, ref dccDataSyncProcessBusinessUnits, _companiesCodes);
                }

                //mediante esta función recibir las fuentes de datos y destinos de los Business unit
                dccEstimateTransfornArgs= GetDataSourcesAndDataDestinationsWithParameters(dccDataSyncProcessBusinessUnits,weekId);
                //mediante esta función llamar los BU y transferir la informacion

                tranfer(dccEstimateTransfornArgs, weekId);
            });
            // Gives the task's status right after scheduling, not the result of the transfer.
            return tskTransfer.Status.ToString();
        }

        /// <summary>
        /// Each entry of source holds one source/destination pair and one pair of parameter arrays,
        /// as built by GetDataSourcesAndDataDestinationsWithParameters; entries are processed one
        /// after another on the caller's thread.
        /// </summary>
        public void tranfer(Dictionary<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>> source, string weekId)
        {
            foreach (KeyValuePair<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>> pair in source)
            {
                // The try covers one sync process, so a failure is logged and the loop moves on to
                // the next process.
                try
                {
                    foreach (KeyValuePair<IDataSource, IDataDestination> _pair in pair.Key)
                    {
                        foreach (KeyValuePair<string[], string[]> _pair2 in pair.Value)
                        {
                            // The handler is attached before GetData, so state changes raised
                            // while reading go to ProcessStateChanged.
                            _pair.Key.OnProcessStateChanged += new EventHandler<DataSyncEventArgs>(ProcessStateChanged);
                            // Recuperar la información
                            var ds = _pair.Key.GetData(_pair2.Key);

                            // Honestamente esto no se como este en el procedimienot pero se verifica si hay informacion que se usara
                            if (ds.Tables.Count > 0)
                            {
                                // The dataset must contain at least two tables: stages from table
                                // 0 are recorded with a 1 and stages from table 1 with a 0. With
                                // only one table, Tables[1] throws and the catch logs it and skips
                                // this process.
                                string sessionId = string.Empty;
                                string businessUnitCode = string.Empty;
                                List<int> processStageIds = new List<int>();
                                List<int> countTables = new List<int>();
                                string EstimatesWeekId = weekId;
                                List<String> DistinctVlr= new List<String>();
                                DistinctVlr.Add("ProcessStageId");
                                sessionId = currentSessionId.ToString();
                                // Index 1 of the source parameters holds the comma-joined business
                                // unit codes, so with two requested units it holds a value such as
                                // "01,02", not a single code.
                                businessUnitCode = _pair2.Key[1].ToString();
                                foreach (DataRow item in SelectDistinctRows(ds.Tables[0], DistinctVlr).Rows)
                                {
                                    // Example: table 0 has stages 10, 10, 20 and table 1 has stage
                                    // 10; processStageIds becomes [10, 20, 10] and countTables
                                    // becomes [1, 1, 0].
                                    processStageIds.Add(int.Parse(item["ProcessStageId"].ToString()));
                                    countTables.Add(1);

                                }


                                foreach (DataRow item in SelectDistinctRows(ds.Tables[1], DistinctVlr).Rows)
                                {
                                    processStageIds.Add(int.Parse(item["ProcessStageId"].ToString()));
                                    countTables.Add(0);

                                }

                                // Registration runs before the save, and its own failures are
                                // swallowed, so the save below still happens.
                                RegisterEstimatesSyncProcesses(sessionId, businessUnitCode, processStageIds, countTables, EstimatesWeekId);
                                // The destination handler is attached just before SaveData so that
                                // events raised while saving are logged as well.
                                _pair.Value.OnProcessStateChanged += new EventHandler<DataSyncEventArgs>(ProcessStateChanged);
                                // Guardar
                                _pair.Value.SaveData(ds, _pair2.Value);

                            }
                        }
                    }
                }
                catch (Exception Ex)
                {
                    StreamWriter streamWriter = null;
                    if (File.Exists(@"C:\LoobriNex\Log"))
                    {
                        streamWriter = File.AppendText(@"C:\LoobriNex\Log");
                    }
                    else
                    {
                        streamWriter = new StreamWriter(@"C:\LoobriNex\Log");
                        streamWriter.WriteLine("Hora Evento" + DateTime.Now.ToString());
                    }

                    streamWriter.WriteLine(Ex.Message);
                    streamWriter.WriteLine(Ex.InnerException == null ? "No hay InnerException" : Ex.InnerException.ToString());
                    streamWriter.Close();
                    continue;

                }
            }
        }
        /// <summary>
        /// Returns a new table with the same schema that keeps the first row for each distinct
        /// combination of the listed columns, in original order; Columns must not be empty, or the
        /// trim below gets a negative index.
        /// </summary>
        public DataTable SelectDistinctRows(DataTable Table, List<string> Columns)
        {
            //Copy structure
            DataTable dtTable = Table.Clone();
            string ColSearch = "";
            // Builds a DataTable.Select filter that matches every listed column of the current
            // row, then imports the row only if the result table has no match yet.
            foreach (DataRow item in Table.Rows)
            {
                ColSearch = "";
                foreach (var x in Columns)
                {
                    //Create query                    
                    if (item[x] == DBNull.Value)
                    {
                        // Nulls must be matched with IS NULL because an equality filter never
                        // matches DBNull.
                        ColSearch += x + " IS NULL AND ";
                    }
                    else if (Table.Columns[x].DataType.ToString() == "System.String" | Table.Columns[x].DataType.ToString() == "System.DateTime")
                    {
                        // String and DateTime values are quoted, with embedded single quotes
                        // doubled so the filter expression stays valid.
                        ColSearch += x + "='" + item[x].ToString().Replace("'", "''") + "' AND ";
                    }
                    else
                    {
                        ColSearch += x + "=" + item[x].ToString() + " AND ";
                    }
                }

                // Finalmente remover el AND adicional
                ColSearch = ColSearch.Remove(ColSearch.Length - 4,3);
                // Example: "ProcessStageId=10 AND " (22 characters) has "AND" removed at index 18,
                // which leaves "ProcessStageId=10" followed by two spaces; Select ignores the
                // trailing spaces.
                if (dtTable.Select(ColSearch).Length == 0)//si tienen todos los campos iguales
                {
                    //add row if not exists in new table.
                    dtTable.ImportRow(item);
                }
            }
            return dtTable;
        }
        /// <summary>
        /// Re-reads the dataSyncConfiguration section for each business unit process and passes it
        /// on, so the dictionary fills up across the loop in DoTransfer.
        /// </summary>
        private static void configBusinessSyncProcess(BusinessUnitDataSyncProcess businessUnitDataSyncProcess
                                                    , ref Dictionary<DataSyncProcess, List<string>> dccDataSyncProcessBusinessUnits, string[] companiesCodes)
        {
            DataSyncConfiguration dataSyncConfig = (DataSyncConfiguration)System.Configuration.ConfigurationManager.GetSection("dataSyncConfiguration");
            ProcessInformation(businessUnitDataSyncProcess, dccDataSyncProcessBusinessUnits, companiesCodes, dataSyncConfig);
        }
        /// <summary>
        /// Pairs a business unit process with every data sync process of the same name; a name with
        /// no match adds nothing.
        /// </summary>
        private static void ProcessInformation(BusinessUnitDataSyncProcess businessUnitDataSyncProcess, Dictionary<DataSyncProcess, List<string>> dictionay, string[] companiesCodes, DataSyncConfiguration dataSyncConfig)
        {
            foreach (DataSyncProcess item in dataSyncConfig.DataSyncProcesses)
            {
                if (item.name == businessUnitDataSyncProcess.name)
                {
                    addCompanyCodesToDataSyncProcessInDictionary(businessUnitDataSyncProcess, dictionay, companiesCodes, item);
                }
            }
        }
        /// <summary>
        /// Adds only the business units whose codes were requested, creating the key on the first
        /// match and skipping duplicate codes. Example: requested ["01","02"] with units 01 and 03
        /// gives [ "01" ], and a process with no requested unit gets no key, so it is never
        /// transferred.
        /// </summary>
        private static void addCompanyCodesToDataSyncProcessInDictionary(BusinessUnitDataSyncProcess businessUnitDataSyncProcess, Dictionary<DataSyncProcess, List<string>> dictionay, string[] companiesCodes, DataSyncProcess dataSyncProcess)
        {
            foreach (BusinessUnit businessUnit in businessUnitDataSyncProcess.BusinessUnits)
            {
                if (companiesCodes.Where(x => x == businessUnit.Code).Count() > 0)
                {
                    //Add in the dictionary										
                    if (!dictionay.ContainsKey(dataSyncProcess))
                    {
                        //Add DataSyncProcess clave.
                        dictionay.Add(dataSyncProcess, new List<string>());

                        //Add the companies to list.
                        if (!dictionay[dataSyncProcess].Contains(businessUnit.Code))
                        {
                            dictionay[dataSyncProcess].Add(businessUnit.Code);
                        }

                    }
                    else if (!dictionay[dataSyncProcess].Contains(businessUnit.Code))//Si ya esta esa DataSyncProcess clave.
                    {
                        //Add the companies to list.
                        dictionay[dataSyncProcess].Add(businessUnit.Code);
                    }

                }
            }
        }
    
        /// <summary>
        /// Gives one entry per enabled process, each wrapping a new single-entry source/destination
        /// dictionary and a single-entry parameter dictionary; a null input gives an empty result.
        /// </summary>
        private static Dictionary<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>> GetDataSourcesAndDataDestinationsWithParameters(Dictionary<DataSyncProcess, List<string>> dccDataSyncProcess,
                                                                        string periodId)
        {
            Dictionary<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>> sourcesAndDestinationsWithParameters = new Dictionary<Dictionary<IDataSource, IDataDestination>, Dictionary<string[], string[]>>();
            Dictionary<IDataSource, IDataDestination> sourceAndDestination = new Dictionary<IDataSource, IDataDestination>();
            Dictionary<string[], string[]> sourceAndDestinationParameters = new Dictionary<string[], string[]>();
            if (dccDataSyncProcess != null)
            {
                foreach (DataSyncProcess dataSyncProcess in dccDataSyncProcess.Keys)
                {
                    string dataSyncProcessName = dataSyncProcess.name;
                    // Disabled processes are skipped entirely, so they also leave the static event
                    // log fields untouched.
                    if (dataSyncProcess.Enabled)
                    {
                        Console.WriteLine("Process: " + dataSyncProcessName.ToString() + " Started");
                        DataSource dataSourcePropertie = dataSyncProcess.DataSource;
                        string dataSourceName = dataSourcePropertie.Name.ToString();
                        string dataSourceType = dataSourcePropertie.Type.ToString();
                        string dataSourceConnectionString = dataSourcePropertie.ConnectionString.ToString();
                        string dataSourceProviderName = dataSourcePropertie.ProviderName.ToString();
                        // An empty connection string throws here, outside any catch, which ends
                        // the background task before tranfer moves any data for any process.
                        if (dataSourceConnectionString == "")
                            throw new Exception("Connection string has not be defined!");
                        string[] dataSourceConstructorParameterValues = new string[] { dataSourceConnectionString };

                        // The array has length 4, or the configured count plus 3; configured
                        // values fill it from index 0, and indexes 1 to 3 are then set to the unit
                        // codes, the period and the stage. Example: two configured values p0 and
                        // p1, units 01 and 02, a name ending in "07" give [p0, "01,02", periodId,
                        // "07", null].
                        string[] dataSourceparameters = new string[4];
                        int parameterIndex = 0;

                        if (dataSourcePropertie.DataSyncParameters.Count > 0)
                            dataSourceparameters = new string[(dataSourcePropertie.DataSyncParameters.Count) + 3];

                        foreach (DataSyncParameter parameter in dataSourcePropertie.DataSyncParameters)
                        {
                            dataSourceparameters[parameterIndex] = parameter.Value.ToString();
                            parameterIndex++;
                        }
                        //Business Units Codes.
                        dataSourceparameters[1] = string.Join(",", dccDataSyncProcess[dataSyncProcess].ToArray());

                        //Period Id
                        dataSourceparameters[2] = periodId;
                        
                        //Process StageId
                        dataSourceparameters[3] = dataSyncProcess.name.Substring(dataSyncProcess.name.Length-2);

                        //Create IDataSource instance.
                        IDataSource dataSourceInstance = (IDataSource)Activator.CreateInstance(System.Type.GetType(dataSourceType), new object[1] { dataSourceConnectionString });

                        DataDestination dataDestinationProperty = dataSyncProcess.DataDestination;
                        string dataDestinationName = dataDestinationProperty.Name.ToString();
                        string dataDestinationType = dataDestinationProperty.Type.ToString();
                        string dataDestinationConnectionString = dataDestinationProperty.ConnectionString.ToString();
                        string dataDestinationProviderName = dataDestinationProperty.ProviderName.ToString();
                        if (dataDestinationConnectionString == "")
                            throw new Exception("Connection string has not be defined!");
                        string[] dataDestinationConstructorParameterValues = new string[] { dataDestinationConnectionString };
                        // Stays null when the destination has no parameters, and SaveData then
                        // receives null.
                        string[] dataDestinationparameters = null;
                        parameterIndex = 0;

                        if (dataDestinationProperty.DataSyncParameters.Count > 0)
                            dataDestinationparameters = new string[dataDestinationProperty.DataSyncParameters.Count];

                        foreach (DataSyncParameter parameter in dataDestinationProperty.DataSyncParameters)
                        {
                            dataDestinationparameters[parameterIndex] = parameter.Value.ToString();
                            parameterIndex++;
                        }
                        if (dataDestinationConnectionString == "")
                            throw new Exception("Connection string has not be defined!");
                        //Create IDataDestination instance.
                        IDataDestination dataDestinationInstance = (IDataDestination)Activator.CreateInstance(System.Type.GetType(dataDestinationType), dataDestinationConstructorParameterValues);

                        // The event provider settings are read for each enabled process.
                        EventProvider eventLog = dataSyncProcess.EventProvider;

                        eventLog.Name.ToString();
                        string eventLogType = eventLog.Type.ToString();
                        string eventLogConnectionString = eventLog.ConnectionString.ToString();
                        eventLog.ProviderName.ToString();
                        if (eventLogConnectionString == "")
                            throw new Exception("Connection string has not be defined!");
                        string[] eventLogConstructorConnectionString = new string[] { eventLogConnectionString };

                        string[] eventLogConstructorParameterValues = null;
                        parameterIndex = 0;

                        if (eventLog.DataSyncParameters.Count > 0)
                            eventLogConstructorParameterValues = new string[eventLog.DataSyncParameters.Count];

                        foreach (DataSyncParameter parameter in eventLog.DataSyncParameters)
                        {
                            eventLogConstructorParameterValues[parameterIndex] = parameter.Value.ToString();
                            parameterIndex++;
                        }

                        // These static fields are overwritten for each enabled process, so after
                        // the loop they hold the settings of the last one, and the handler and
                        // stage registration use those for every process.
                        globalConstructorEventLog = eventLogConstructorConnectionString;
                        WinWebServiceIntegrationCommand.eventLogType = eventLogType;
                        eventArgs = eventLogConstructorParameterValues;

                        //Add items in dictionary.
                        sourceAndDestination = new Dictionary<IDataSource, IDataDestination>();
                        sourceAndDestinationParameters = new Dictionary<string[], string[]>();
                        sourceAndDestination.Add(dataSourceInstance, dataDestinationInstance);
                        sourceAndDestinationParameters.Add(dataSourceparameters, dataDestinationparameters);
                        // The key is a new dictionary instance, so entries never collide even when
                        // two processes use equal sources.
                        sourcesAndDestinationsWithParameters.Add(sourceAndDestination, sourceAndDestinationParameters);

                    }
                }
            }

            return sourcesAndDestinationsWithParameters;

        }
        /// <summary>
        /// Called for source and destination state changes; it prints the message, then creates a
        /// new event provider from the static settings for each event and registers it. Failures
        /// only reach the console.
        /// </summary>
        private static void ProcessStateChanged(object sender, DataSyncEventArgs dataSyncEventArgs)
        {
            Console.WriteLine(dataSyncEventArgs.eventLog.Message.ToString());
            try
            {
                ((IEventProvider)Activator.CreateInstance(System.Type.GetType(eventLogType), globalConstructorEventLog)).RegisterEvent(eventArgs, dataSyncEventArgs);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error saving log" + ex.Message.ToString());
            }
        }

        /// <summary>
        /// Records the session, business unit, stage ids and their table flags (passed as periods)
        /// through the production data access type; any failure, including an unresolved type, is
        /// ignored.
        /// </summary>
        protected void RegisterEstimatesSyncProcesses(string sessionId, string businessUnitCode
           , List<int> processStages, List<int> periods, string EstimatesWeekId)
        {
            try
            {
                // The event provider connection string array is used as constructor arguments, and
                // the method is bound at run time through dynamic.
                object ProductionDataAccess = Activator.CreateInstance(System.Type.GetType(productionDataAccess), globalConstructorEventLog);
                ((dynamic)ProductionDataAccess).RegisterEstimatesSyncProcesses(sessionId, businessUnitCode, processStages, periods, EstimatesWeekId);

            }
            catch (Exception)
            {
            }


        }
        #endregion
    }
}
