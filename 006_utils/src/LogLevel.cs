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
        Impersonate = 128
	}

}
