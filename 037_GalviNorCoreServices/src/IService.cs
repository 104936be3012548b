/*
 * Defines the contract for a callable service: it turns a request into a result, answers a ping,
 * and raises an event after each. Two session holders carry the caller's identity into requests.
 * ServiceSession has the fields of ServiceSessionOld plus an instance code. Both are plain mutable
 * holders with no validation.
 */
using System;
using GalviNor.Core.Data;

namespace GalviNor.Core.Services
{
    public interface IService : INameable, IUniquelyIdentifiable, IDateable
    {
        ServiceResult ExecuteCommand(ServiceRequest request);

        bool Ping();

        event EventHandler<CommandExecutedEventArgs> Executed;

        event EventHandler<PingedEventArgs> Pinged;

    }

    public class ServiceSessionOld
    {
        string sessionId;
        string userId;
        string systemClientId;
        string culture;

        public string SessionId { get => sessionId; set => sessionId = value; }
        public string UserId { get => userId; set => userId = value; }
        public string SystemClientId { get => systemClientId; set => systemClientId = value; }
        public string Culture { get => culture; set => culture = value; }
    }

    public class ServiceSession
    {
        string sessionId;
        string userId;
        string systemClientId;
        /// <summary>
        /// Only the newer session carries this value, so it is unavailable to callers that still
        /// use the old request shape.
        /// </summary>
        string instanceCode;
        string culture;

        public string SessionId { get => sessionId; set => sessionId = value; }
        public string UserId { get => userId; set => userId = value; }
        public string SystemClientId { get => systemClientId; set => systemClientId = value; }
        public string InstanceCode { get => instanceCode; set => instanceCode = value; }
        public string Culture { get => culture; set => culture = value; }
    }
}
