using System;
using System.Collections.Generic;
using System.Configuration;
using JalriNo.Integration.BusinessEntities;
using JalriNo.Common.BusinessEntities;
namespace JalriNo.Integration
{
    /// <summary>
    /// Shared helpers for integrators: a credential check and building response log items.
    /// </summary>
    public class JalriNoBaseIntegrator
    {
        #region Protected Functions
        /// <summary>
        /// Returns false for a null user; otherwise both name and password must match the pair in
        /// appSettings syncUserName and syncUserPassword exactly, and no user matches while no
        /// name or password is set there.
        /// </summary>
        protected bool ValidateUserCredentials(SystemUser user)
        {
            string name = ConfigurationManager.AppSettings["syncUserName"];
            string password = ConfigurationManager.AppSettings["syncUserPassword"];
            if (user == null || string.IsNullOrEmpty(name) || string.IsNullOrEmpty(password))
            {
                return false;
            }
            else if (user.UserName == name && user.Password == password)
            {
                return true;
            }
            return false;

        }

        /// <summary>
        /// Appends one item with no recipient and the current local time; responseItems must not be
        /// null.
        /// </summary>
        protected void AddResponseItem(List<EventLogItem> responseItems, EventLogType eventType, string category, string entity, string value, string source, string message)
        {
            EventLogItem eventLogItem = new EventLogItem();
            eventLogItem.LogDateTime = DateTime.Now;
            eventLogItem.EventLogRecipient = null;
            eventLogItem.EventType = eventType;
            eventLogItem.Category = category;
            eventLogItem.Source = source;
            eventLogItem.Entity = entity;
            eventLogItem.Value = value;
            eventLogItem.Message = message;
            responseItems.Add(eventLogItem);
        }
        #endregion
    }
}
