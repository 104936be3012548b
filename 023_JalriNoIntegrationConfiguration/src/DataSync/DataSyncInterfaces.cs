// Written for this build: the data-sync contracts (JalriNo.DataSync.Configuration) that 019's integrators,
// 094's data-access classes and 040's WinWebServiceIntegrationCommand use; worked out from those callers.
using System;
using System.Data;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.DataSync.Configuration
{
    /// <summary>
    /// A process-state event; eventLog is created with the args so callers fill its members.
    /// </summary>
    public class DataSyncEventArgs : EventArgs
    {
        public EventLogItem eventLog { get; set; } = new EventLogItem();
    }

    /// <summary>
    /// Reads the data of one sync process; parameters come from the dataSource's dataSyncParameters.
    /// </summary>
    public interface IDataSource
    {
        event EventHandler<DataSyncEventArgs> OnProcessStateChanged;
        DataSet GetData(string[] parameters);
    }

    /// <summary>
    /// Saves the data a source read; parameters come from the dataDestination's dataSyncParameters.
    /// </summary>
    public interface IDataDestination
    {
        event EventHandler<DataSyncEventArgs> OnProcessStateChanged;
        void SaveData(DataSet ds, string[] parameters = null);
    }

    /// <summary>
    /// Stores the events that sources and destinations raise.
    /// </summary>
    public interface IEventProvider
    {
        void RegisterEvent(string[] parameters, DataSyncEventArgs dataSyncEventArgs);
    }
}
