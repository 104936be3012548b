using System;

namespace JalriNo.Integration.BusinessEntities
{
	/// <summary>
	/// This enum describes the type of response messages for the client of the service method
	/// </summary>
	public enum ResponseType
	{
		/// <summary>
		/// This enum describes information
		/// </summary>
		Information = 0,
		/// <summary>
		/// This enum describes the error that has occured
		/// </summary>
		Error = 1,
		/// <summary>
		/// Obsolete
		/// </summary>
		Warning = 1,
		/// <summary>
		/// This enum describes a successful operation
		/// </summary>
		Success = 3
	}
}
