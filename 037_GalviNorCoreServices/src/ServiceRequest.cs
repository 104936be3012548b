/*
 * Describes one call to a named service method, carrying the caller's session, typed parameter
 * definitions and, optionally, raw argument objects. Args is built from Params on its first read
 * and then cached. Setting Args is refused while Params holds entries, so the two forms cannot
 * disagree. FullName builds a session@client@service key, and the serialization members read or
 * set the SerializedValue flag across the parameters.
 */
using GalviNor.Core.Runtime;
using System;
using System.Collections.Generic;

namespace GalviNor.Core.Services
{
    public class ServiceRequest
    {
        ServiceSession session;
        string requestID;
        string serviceName;
        string methodName;
        List<Parameter> @params;
        List<Parameter> genericParams;
        List<object> args = null;
        string serializerType;

        public ServiceRequest()
        {
        }

        public ServiceSession Session { get => session; set => session = value; }
        public string RequestID { get => requestID; set => requestID = value; }
        public string ServiceName { get => serviceName; set => serviceName = value; }
        public string MethodName { get => methodName; set => methodName = value; }
        public List<Parameter> Params { get => @params; set => @params = value; }
        public List<Parameter> GenericParams { get => genericParams; set => genericParams = value; }
        public List<object> Args
        {
            get
            {
                // The list is built once and cached, so later edits to Params are not reflected
                // until Args is reset to null; with Params null this returns null.
                if (args == null && Params != null)
                    args = Parameter.BuildObjectValues(Params);

                return args;
            }

            set
            {
                // Assigning null always passes this check, which clears the cache so the next read
                // rebuilds the list from Params.
                if (value != null && Params != null && Params.Count > 0)
                    throw new Exception(GetType().FullName + " Exception. You cannot asign Args value when you already have a Params definition.");

                args = value;
            }
        }

        public string FullName
        {
            get
            {
                // Example: SessionId " abc ", SystemClientId blank and ServiceName "Orders" give
                // "abc@NOSYSTEMCLIENT@Orders"; blank ids become placeholders, so the key always
                // has three parts.
                string fullName = "";
                if (Session != null)
                {

                    if (string.IsNullOrWhiteSpace(Session.SessionId))
                        fullName += "NOSESSION@";
                    else
                        fullName += Session.SessionId.Trim() + "@";

                    if (string.IsNullOrWhiteSpace(Session.SystemClientId))
                        fullName += "NOSYSTEMCLIENT@";
                    else
                        fullName += Session.SystemClientId.Trim() + "@";

                    // ServiceName is trimmed directly in both branches, so it must be set before
                    // FullName is read.
                    fullName += ServiceName.Trim();
                }
                else
                {
                    fullName = fullName + "NOSESSION@NOSYSTEMCLIENT@" + ServiceName.Trim();
                }

                return fullName;
            }
        }

        public bool Serialized
        {
            get
            {
                // True as soon as any one entry in Params is marked serialized; GenericParams are
                // not examined here.
                bool ret = false;
                if (Params != null)
                {
                    foreach (Parameter p in Params)
                    {
                        if (p.SerializedValue)
                        {
                            ret = true;
                            break;
                        }
                    }
                }
                return ret;
            }
        }

        public string SerializerType { get => serializerType; set => serializerType = value; }


        /// <summary>
        /// Stamps the flag on both Params and GenericParams, though Serialized reads back only
        /// Params.
        /// </summary>
        public void SetSerializedToParameters(bool serialized)
        {
            if (Params != null)
            {
                foreach (var param in Params)
                    param.SerializedValue = serialized;
            }

            if (GenericParams != null)
            {
                foreach (var param in GenericParams)
                    param.SerializedValue = serialized;
            }
        }



    }
}
