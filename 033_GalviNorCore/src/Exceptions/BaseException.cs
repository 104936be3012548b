/*
 * Copies an exception-like object into a plain data object by reading its Message, StackTrace,
 * Data and InnerException properties by name through RuntimeObject. Inner exceptions are wrapped
 * recursively, so a whole chain becomes nested BaseException instances. InnerMessages then walks
 * that chain to print one numbered line per level. Details is never filled by the constructors and
 * must be set by the caller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Exceptions
{
    public class BaseException
    {

        #region Private members

        string m_Message;
        string m_StackTrace;
        string m_Details;
        BaseException m_InnerException;
        IDictionary m_Data;

        #endregion

        #region Constructors

        public BaseException() { }

        /// <summary>
        /// The casts accept null, but a Message or StackTrace that is not a string, or Data that is
        /// not an IDictionary, makes them throw InvalidCastException.
        /// </summary>
        public BaseException(object exception)
        {

            RuntimeObject exRuntime = new RuntimeObject(exception);
            this.Message = (string)exRuntime.GetPropertyValue("Message");
            this.StackTrace = (string)exRuntime.GetPropertyValue("StackTrace");
            this.Data = (IDictionary)exRuntime.GetPropertyValue("Data");
            object innerEx = exRuntime.GetPropertyValue("InnerException");
            if (innerEx != null)
                this.InnerException = new BaseException(innerEx);

        }

        /// <summary>
        /// The exception's own InnerException wins; the separate innerEx argument is wrapped only
        /// when the exception has none.
        /// </summary>
        public BaseException(object exception, object innerEx)
        {

            RuntimeObject exRuntime = new RuntimeObject(exception);
            this.Message = (string)exRuntime.GetPropertyValue("Message");
            this.StackTrace = (string)exRuntime.GetPropertyValue("StackTrace");
            this.Data = (IDictionary)exRuntime.GetPropertyValue("Data");

            object innerEx2 = exRuntime.GetPropertyValue("InnerException");
            if (innerEx2 != null)
                this.InnerException = new BaseException(innerEx2);
            else
            {
                if (innerEx != null)
                    this.InnerException = new BaseException(innerEx);
            }

        }

        #endregion

        #region Properties

        public string Message { get { return m_Message; } set { m_Message = value; } }

        public string StackTrace { get { return m_StackTrace; } set { m_StackTrace = value; } }

        public string Details { get { return m_Details; } set { m_Details = value; } }

        public BaseException InnerException { get { return m_InnerException; } set { m_InnerException = value; } }

        public IDictionary Data { get { return m_Data; } set { m_Data = value; } }

        public string InnerMessages
        {
            get
            {

                string print = "01 - " + Message + "\r\n";

                var err = this;
                int i = 1;
                // Example with two nested inner exceptions: i=1 prints "02" for the first inner,
                // i=2 prints "03" for the innermost, then err becomes null and the loop ends.
                while (err != null)
                {

                    err = GetBaseException(err);

                    if (err != null)
                        print += (i + 1).ToString("#00") + " - " + err.Message.Replace("\n", "\n        ") + "\r\n";

                    i++;

                }

                return print;

            }
        }

        #endregion

        #region Private functions

        /// <summary>
        /// Null-tolerant step to the next level, so the loop ends cleanly when the chain runs out.
        /// </summary>
        private BaseException GetBaseException(BaseException ex)
        {
            if (ex != null)
                return ex.InnerException;
            else
                return null;
        }

        #endregion

    }

}
