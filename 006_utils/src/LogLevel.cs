using System;
using System.Security.Cryptography;
using System.IO;
using System.Runtime.CompilerServices;
using System.Timers;
using System.Net.Sockets;
using Microsoft.Win32;
using System.Windows.Forms;

namespace utils
{
	/// <summary>
	/// Log levels
	/// </summary>
	[FlagsAttribute()]
	public enum LogLevel : uint
	{
		/// <summary>
		/// None
		/// </summary>
		None = 0,
		/// <summary>
		/// Verbose
		/// </summary>
		Verbose = 1,
		/// <summary>
		/// Error
		/// </summary>
		Error = 2,
		/// <summary>
		/// Serialization
		/// </summary>
		Serialize = 4,
		/// <summary>
		/// Backend code
		/// </summary>
		Backend = 8,
		/// <summary>
		/// UI
		/// </summary>
		UI = 16,
		/// <summary>
		/// COMMS
		/// </summary>
		Comms = 32,
		/// <summary>
		/// File Transfer
		/// </summary>
		FileTransfer = 64,
        /// <summary>
        /// Impersonation
        /// </summary>
        Impersonate = 128,

		// Other names the parts log with, each the same value as one of the levels above.
		DEBUG = Verbose, DEBUG_MESSAGE = Verbose, Debug = Verbose, EXTENDEDINFO = Verbose, FINE = Verbose,
		FULLDETAILS = Verbose, FUNCTIONCALLS = Verbose, FUNCTIONCALLSHI = Verbose, FUNCTION_DIVING = Verbose,
		FUNCTION_TRACE = Verbose, INFO = Verbose, INFORM = Verbose, Info = Verbose, LOGDEBUG = Verbose,
		LOGINFO = Verbose, LOGVERBOSE = Verbose, LOGTOSCREEN = Verbose, PROD = Verbose, TRACE = Verbose,
		VerboseMed = Verbose, ALWAYS = Verbose, INITONLYERROR = Verbose, WARN = Verbose, WARNING = Verbose,
		WARNING_MESSAGE = Verbose, Warning = Verbose, logANNOUNCE = Verbose, logINFORM = Verbose, logWARN = Verbose,
		loglevel_2_keywarnings = Verbose, loglevel_3_functionparameters = Verbose, loglevel_4_functionenterexit = Verbose,
		Critical = Error, ERROR = Error, ERROR_MESSAGE = Error, FUNCTIONFAILURE = Error, LOGERROR = Error,
		SEVERE = Error, logCRIT = Error, loglevel_1_errors = Error, Exception = Error,
		Transport = Comms
	}

}
