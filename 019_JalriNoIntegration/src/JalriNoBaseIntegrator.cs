using System;
using System.Collections.Generic;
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
        /// Returns false for a null user; otherwise both name and password must match the fixed
        /// pair exactly.
        /// </summary>
        protected bool ValidateUserCredentials(SystemUser user)
        {
            if (user == null)
            {
                return false;
            }
            else if (user.UserName == "sync_user" && user.Password == "<PASSWORD>")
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
