/*
 * Carries one traced service call: its session, service name, method name and arguments, wrapped
 * by TracedEventArgs so event handlers receive it as a single Result.
 */
using System;
using System.Collections.Generic;


namespace GalviNor.Core.Services
{
	public class TraceResult
	{
		private ServiceSession _session;
		private string _serviceName;
		private string _methodName;
		private List<object> _args;

		public ServiceSession Session { get { return this._session; } set { this._session = value; } }
		public string ServiceName { get { return this._serviceName; } set { this._serviceName = value; } }
		public string MethodName { get { return this._methodName; } set { this._methodName = value; } }
		public List<object> Args { get { return this._args; } set { this._args = value; } }
		/// <summary>
		/// Trims each part, joins them with "@" and leaves out MethodName, so session " s1 ",
		/// client "c2" and service "Svc" give "s1@c2@Svc"; a null Session or part throws.
		/// </summary>
		public string FullName { get { return this.Session.SessionId.Trim() + "@" + this.Session.SystemClientId.Trim() + "@" + this.ServiceName.Trim(); } }
	}

	public class TracedEventArgs : EventArgs
	{
		private TraceResult _result;
		public TracedEventArgs(TraceResult result) { this.Result = result; }
		public TraceResult Result { get { return this._result; } set { this._result = value; } }
	}
}
