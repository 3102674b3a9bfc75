using System;
using System.Collections.Concurrent;

using RalveLin.Attribute;

#nullable enable

namespace RalveLin
{
	#region exceptions
	/// <summary>
	/// Exception to signal a serious error with the settings file.
	/// </summary>
	public class SettingsException : Exception
	{
		/// <summary>
		/// constructor
		/// </summary>
		/// <param name="Info">Further information about the error</param>
		public SettingsException(string Info)
			: base(Info)
		{
		}
	}
	#endregion

	/// <summary>
	/// Provides the path and name of the global settings file.
	/// </summary>
	public class SettingsGlobalFileName
	{
		/// <summary>
		/// if this parameter is set to true, no global settings file will be written or read. The user or application should use this option.
		/// All settings are lost/discarded, when the application is closed.
		/// </summary>
		public static bool neverSaveGlobalSettings = false;
		/// <summary>
		/// callback to inform the CADability about the path and name of the global settings file.
		/// The callback must be implemented by the application.
		/// </summary>
		public delegate string? GetGlobalSettingsFileNameDelegate();
		/// <summary>
		/// the event to use the delegate to the application
		/// </summary>
		public static event GetGlobalSettingsFileNameDelegate? GetGlobalSettingsFileName;
		internal static string? GetName()
		{
			if (GetGlobalSettingsFileName != null) return GetGlobalSettingsFileName.Invoke();
			return null;
		}
	}

}
