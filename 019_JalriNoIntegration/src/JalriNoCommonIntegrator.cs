using System;
using System.Collections.Generic;
using JalriNo.DataSync.Configuration;
using JalriNo.Common.DataAccess;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.Integration
{
    public class JalriNoCommonIntegrator : IEventProvider
    {
        private string connstring;

        /// <summary>
        /// Constructs the class JalriNoCommonIntegrator
        /// </summary>
        /// <param name="dbConnectionString">Connection string </param>
        public JalriNoCommonIntegrator(string dbConnectionString)
        {
            connstring=dbConnectionString;
        }

        /// <summary>
        /// Registers an event in the database
        /// </summary>
        /// <param name="parameters">List of params to be used in the process</param>
        /// <param name="dataSyncEventArgs">Parameter used to know the spected values for the event to be registered</param>
        public void RegisterEvent(string[] parameters, DataSyncEventArgs dataSyncEventArgs)
        {
            DBManagerCommon comDBMan = new DBManagerCommon(connstring);

            EventLogRecipient evtLogRecipient = new EventLogRecipient();
            // The recipient is looked up by name in the log database, so the caller only needs to
            // supply the name.
            if (dataSyncEventArgs.eventLog != null && dataSyncEventArgs.eventLog.EventLogRecipient != null && 
                !string.IsNullOrEmpty(dataSyncEventArgs.eventLog.EventLogRecipient.Name))
                evtLogRecipient = comDBMan.GetEventLogRecipientByName(dataSyncEventArgs.eventLog.EventLogRecipient.Name);
            else
                evtLogRecipient = null;

            dataSyncEventArgs.eventLog.EventLogRecipient = evtLogRecipient;

            try
            {
                comDBMan.SaveEventLogItem(dataSyncEventArgs.eventLog);
            }
            catch (Exception ex)
            {
                // Rethrowing this way resets the stack trace to this line.
                throw ex;
            }
        }
    }
}
