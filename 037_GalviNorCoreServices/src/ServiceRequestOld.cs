/*
 * Provides the event payloads that IService raises after a command or a ping, each wrapping that
 * call's outcome. It also holds an older request shape that stores its arguments directly and uses
 * ServiceSessionOld.
 */
using System;
using System.Collections.Generic;

namespace GalviNor.Core.Services
{
    public class PingedEventArgs : EventArgs
    {
        bool result;

        public PingedEventArgs(bool result)
        {
            Result = result;
        }

        public bool Result { get => result; set => result = value; }
    }

    public class CommandExecutedEventArgs : EventArgs
    {
        ServiceResult result;

        public CommandExecutedEventArgs(ServiceResult result)
        {
            Result = result;
        }

        public ServiceResult Result { get => result; set => result = value; }
    }

    public class ServiceRequestOld
    {
        ServiceSessionOld session;
        string requestID;
        string serviceName;
        string methodName;
        /// <summary>
        /// A plain list with no parameter definitions behind it, unlike the lazily built Args of
        /// ServiceRequest.
        /// </summary>
        List<object> args;

        public ServiceSessionOld Session { get => session; set => session = value; }
        public string RequestID { get => requestID; set => requestID = value; }
        public string ServiceName { get => serviceName; set => serviceName = value; }
        public string MethodName { get => methodName; set => methodName = value; }
        public List<object> Args { get => args; set => args = value; }


        public string FullName
        {
            // Builds the same session@client@service key as ServiceRequest but with no
            // placeholders, so Session, both ids and ServiceName must all be non-null.
            get { return Session.SessionId.Trim() + "@" + Session.SystemClientId.Trim() + "@" + ServiceName.Trim(); }
        }

    }
}
