using System;
using System.Threading;
using System.Text;
using System.Text.RegularExpressions;
using System.Diagnostics;
using System.Reflection;
using System.IO;
using System.Globalization;
using System.Collections;



namespace ValnoVel
{
	/// <summary>
	/// Runs the Java command-line client as a child process. The properties hold options that
	/// GenerateParameters turns into arguments. Each Upload or Download call starts its own
	/// background thread and reports through the TransferHook passed in.
	/// </summary>
	public class FCClient : IFCClient
	{
		#region private fields
		private int _CompStrategy;
		private bool _TransferWithTempName;
		private string _RemoteServer = "";
		private int _Mode = 4;
		private int _TargetRate = 1000000;
		private bool _UseCongestionControl = true;
		private long _BlockSize = 2048000;
		private int _UnitSize = 1024;
		private bool _AutoResume = false;
		private bool _VerifyIntegrity = false;
		private int _VerifyMode = 0;
		private bool _MaintainPermissions = false;
		private bool _MaintainLastModified = false;
		private bool _UseIncremental = false;
		private int _IncrementalMode = 0;
		private bool _OptimizeBlockSize = true;
		private string _Username = "";
		private string _Password = "";
		private bool _UseSSL = false;
		private string _LogLocation = ".";
		private int _StartRate = 384;
		private int _RemotePort = 21;
		private bool _ShowConsoleLog = false;
		private Process proc;
		private int _NumThreads = 5;
		private int _NumFTPStreams = 1;
		private bool _UseCompression = false;
		private int _CompLevel = 4;
		private bool _AutoZip = false;
		private long _ZipFileSizeLimit = 0;
		private int _TempMode = 0;
		private int _ConnectTimeout = 30000;
		private int _ReadTimeout = 30000;
		/// <summary>
		/// 30 × 60 × 1000 = 1800000 ms, which is 30 minutes.
		/// </summary>
		private int _ExtendedReadTimeout = 30 * 60 * 1000;
		private string _ServletLocation = "";
		private int _ServletMultiplier = 2;
		private string _LocalWorkingDirectory = ".";
		private bool _DeleteAfterTransfer = false;
		private bool _ProgressiveTransfers = false;
		private int _IncomingDataPort = 0;
		private string _ClientConnectKey = "";
		private string _ClientIdentifier = "";
		private string _ClientSubIdentifier = "";
		private string _WelcomeMessage = "";

		private string _RemoteDirectory = "";
		private string _FileToTransfer = "";
		private string _CommandLineArgs = "";
		private static string codeBase = Assembly.GetExecutingAssembly().CodeBase;
		private static FileInfo assemblyFileInfo = new FileInfo(codeBase.Replace("file:///", string.Empty));
		private string _Cookie = "";
		private bool _CreateNoWindow = true;
		private int _WindowStyle = 1;
		private bool _OutputToConsole = false;
		private string _JavaArguments = string.Empty;
		private bool _Debug = false;

		/// <summary>
		/// One ProcessStartInfo is shared by every transfer started from this client. Settings made
		/// for one run carry into the next unless they are assigned again.
		/// </summary>
		private ProcessStartInfo procInfo = new ProcessStartInfo();
        // advanced config settings
        private int _CongestionControlAggression = 5;
        private int _CongestionControlStrategy = 1;
        private int _NumberSenderSockets = 1;
        private int _NumReceiveSockets = 1;
        private int _NumPacketProcessors = 0;
        private int _PacketQueueDepth = 0;
        private int _NumBlockWriters = 0;
        private int _WriteBufferSizeKB = 0;
        private string _WriteFileMode = string.Empty;
        private int _NumBlockReaders = 0;
        private int _ReadBufferSizeKB = 0;

		#endregion
		/// <summary>
		/// Port 21 is used when none is given.
		/// </summary>
		public FCClient(string remoteServer) : this(remoteServer, 21) { }
		public FCClient(string remoteServer, int port)
		{
			_RemoteServer = remoteServer;
			_RemotePort = port;
		}
		/// IP or host name of remote server.
		public string RemoteServer
		{
			get { return _RemoteServer; }
			set
			{
				// An empty string is ignored, so once a value is set it cannot be cleared back to
				// empty. The other string setters below follow the same rule.
				if (value != string.Empty)
				{
					this._RemoteServer = value;
				}
			}
		}

		/// Transfer mode. 1 = transfer using TCP/FTP 2 = AUTO mode 3 = transfer using HTTP 4 = transfer using UDP (default)
		public int Mode
		{
			get { return this._Mode; }
			set
			{
				// Negative values are ignored rather than rejected. Most numeric setters here work
				// the same way, while IncrementalMode, CompLevel and CompStrategy throw instead.
				if (((value >= 0)))
				{
					this._Mode = value;
				}
			}
		}

		/// Desired bit rate in bits per second.
		public int TargetRate
		{
			get { return _TargetRate; }
			set
			{
				if (((value >= 0)))
				{
					this._TargetRate = value;
				}
			}
		}

		/// Automatically adjust the transfer rate to utilize full line capacity
		public bool UseCongestionControl
		{
			get { return this._UseCongestionControl; }
			set { this._UseCongestionControl = value; }
		}

		/// This sets the window size of the transfer. Use caution when changing this, changing it to a value that is too large will result in packet loss and a bandwidth drop. 
		/// MUST be 100kb or larger. 
		public long BlockSize
		{
			get { return this._BlockSize; }
			set
			{
				// Values under 102400 (100 × 1024) are ignored, and the previous size is kept.
				if ((value >= 100 * 1024))
				{
					this._BlockSize = value;
				}
			}
		}

		/// This sets the unitsize for a transfer. This will specify how much data is in each packet sent. Larger packet sizes can assist in extremely high speed transfers. (such as 10Mbps 
		/// or higher). Anything smaller than 512bytes is not recommended and will cause serious performance issues.  Unless you have a local LAN or have specific instructions from your 
		/// network administrator, you should not change this setting.
		public int UnitSize
		{
			get { return _UnitSize; }
			set
			{
				if (((value >= 0)))
				{
					this._UnitSize = value;
				}
			}
		}

		/// If a transfer is interrupted, restart it from the point where it was interrupted (If supported by the server and client). This will only work if the transfer is restarted in the 
		/// same direction as the original session. Download an uploaded file or visa-versa will not work. If this is desired, use the compression functionality or use the AutoZip feature. 
		public bool AutoResume
		{
			get { return this._AutoResume; }
			set { this._AutoResume = value; }
		}

		/// Verify the integrity of the file so that you can be sure that your file is received intact. This will take the MD5 or CRC hash of the file to be transferred, and compare it to 
		/// the MD5 or CRC hash of the file received by the client. If option compression is enabled, and VerifyMode is 0, then the hash that is generated is based against the 
		/// compressed stream. 
		public bool VerifyIntegrity
		{
			get { return this._VerifyIntegrity; }
			set { this._VerifyIntegrity = value; }
		}

		/// Specifies which method to generate a checksum. 1 = use MD5 hash 0 = use CRC32 hash. If option compression is enabled, and VerifyMode is 0, then the hash that is generated is 
		/// based against the compressed stream. 
		public int VerifyMode
		{
			get { return this._VerifyMode; }
			set
			{
				if (((value >= 0)))
				{
					this._VerifyMode = value;
				}
			}
		}

		/// Preserve file attributes when transferring.
		public bool MaintainPermissions
		{
			get { return this._MaintainPermissions; }
			set { this._MaintainPermissions = value; }
		}

		/// Preserve file attributes when transferring.
		public bool MaintainLastModified
		{
			get { return this._MaintainLastModified; }
			set { this._MaintainLastModified = value; }
		}

		/// Incrementally transfer files that have been modified since the last transfer. This will allow files that match in the same directory name and file date to be skipped 
		/// automatically. Option incremental mode must be set to indicate to check for a different file date or also use a delta check. This mode also includes verification of files if 
		/// verification integrity is enabled. 
		public bool UseIncremental
		{
			get { return this._UseIncremental; }
			set { this._UseIncremental = value; }
		}

		/// 0 = check for last modified date and also file size 1 = delta check the files. This will only transmit the differences between the 2 files. Used in conjunction with incremental. 
		public int IncrementalMode
		{
			get { return this._IncrementalMode; }
			set
			{
				if (value != 1 && value != 0)
				{
					throw new Exception("Illegal incremental mode.");
				}
				this._IncrementalMode = value;
			}
		}
		/// Automatically determines the block size so that large files are broken into manageable chunks for transfer. 
		public bool OptimizeBlockSize
		{
			get { return this._OptimizeBlockSize; }
			set { this._OptimizeBlockSize = value; }
		}

		/// Username for authentication. If it is anonymous, type anonymous without the quotes. 
		public string UserName
		{
			get { return this._Username; }
			set
			{
				if (value != string.Empty)
				{
					this._Username = value;
				}
			}
		}

		/// Your password to login to the remote server, or an email address if you are anonymous. 
		public string Password
		{
			get { return this._Password; }
			set
			{
				if (value != string.Empty)
				{
					this._Password = value;
				}
			}
		}

		/// Use SSL encryption to encrypt the control connection and AES256 to encrypt the UDP transfer data. When using FTP as the transfer mode, this will use FTP over SSL encryption. 
		/// When using Auto or HTTP connection, the SSL will be enabled with AES256 data encryption. There is an overhead to this connection, however, as both computers are encrypting 
		/// the data the file will be transferred securely. When using HTTP/SSL, you must specify the HTTPS servlet location, since the port numbers for the SSL servlet are differnet 
		/// than the non SSL servlet.
		/// NOTE: When enable SSL, the client will use HTTPS rather than HTTP when using the HTTP mode.
		/// Rather than specifying [-mode https], use [-ssl -mode http].
		public bool UseSSL
		{
			get { return this._UseSSL; }
			set { this._UseSSL = value; }
		}
		/// Sets the congestion control's beginning rate. 
		public int StartRate
		{
			get { return this._StartRate; }
			set
			{
				if (((value >= 0)))
				{
					this._StartRate = value;
				}
			}
		}
		/// Where to store the log and other temp files. Use the backslash and no backslash at the end of the filename. This is not necessary when using FileCatalystClient_config.conf 
		/// due to the internal paths loaded with this file however if using this API, paths must be specified. 
		public string LogLocation
		{
			get { return this._LogLocation; }
			set
			{
				if (value != string.Empty)
				{
					this._LogLocation = value;
				}
			}
		}

		/// Port the remote server is listening on. 
		public int RemotePort
		{
			get { return this._RemotePort; }
			set
			{
				// Zero and negative ports are ignored.
				if (value > 0)
				{
					this._RemotePort = value;
				}
			}
		}

		/// This will copy the log to the console if defined. This should only be used for debugging. The message will also appear on-screen. Do not use this option along with the debug 
		/// flag. 
		public bool ShowConsoleLog
		{
			get { return this._ShowConsoleLog; }
			set { this._ShowConsoleLog = value; }
		}

		/// Number of threads for compression. 
		public int NumThreads
		{
			get { return this._NumThreads; }
			set
			{
				if (((value >= 0)))
				{
					this._NumThreads = value;
				}
			}
		}

		/// Specifies whether to write the data (logs) to the console as well. Please do not enable this when using CompressAndTransfer or DecompressAndTransfer. 
		public bool Debug
		{
			get { return this._Debug; }
			set { this._Debug = value; }
		}
		/// When using FTP mode for the transfer, you can specify the number of streams to use. 
		public int NumFTPStreams
		{
			get { return this._NumFTPStreams; }
			set
			{
				if (((value >= 0)))
				{
					this._NumFTPStreams = value;
				}
			}
		}

		/// Activates inline compression on the file while transferring it. 
		public bool UseCompression
		{
			get { return this._UseCompression; }
			set { this._UseCompression = value; }
		}

		/// 0 - Best speed (Least amount of compression)When transferring to a webserver, this is often times faster than not using compression at all because of the reduction of file size and 
		/// the server's capability to decompress the data.
		/// 1 - Weakest
		/// 2 - Somewhat Weak
		/// 3 - Less than normal
		/// 4 - Normal (enabled if not specified)
		/// 5 - Slightly above normal
		/// 6 - Slightly less than maximum
		/// 7 - Very Strong 8 - Extremely Strong
		/// 9 - Best Compression (Slowest, best compression)
		/// This value may be different depending upon the speed of the machine you are using. On a fast machine, you may be able to use [6],[7] or [8] as the compression level. 
		/// Generally speaking, the server will be the bottleneck in transfer, not the client.
		public int CompLevel
		{
			get { return _CompLevel; }
			set
			{
				if (value < 0 || value > 9)
				{
					throw new Exception("Illegal compression level.");
				}
				this._CompLevel = value;
			}
		}

		/// 0 = default strategy. May not compress as much, but will run the fastest.
		/// 1 = filtered data. Used for data that might be more repetitive.
		/// 2 = huffman only. Used for data that will have virtually no repeating patterns.
		public int CompStrategy
		{
			get { return this._CompStrategy; }
			set
			{
				if (value != 0 && value != 1 && value != 2)
				{
					throw new Exception("Illegal compression strategy.");
				}
				this._CompStrategy = value;
			}
		}

		/// When set to a value other than 0, the file will automatically be compressed into ZIP archives of the specified 
		/// sizes and transferred in this 
		/// compressed format. This is especially useful when transferring many files as it 
		/// would be useful to manage them all as a single zip archive. To set the archive size, 
		/// please use the ZipSizeLimit option or in the properties file use property [zip.sizelimit] 
		/// . I.e. to specify so that zip archives are no 
		/// larger than 1 GB, then specify the size in the properties file as 
		/// 1024M, or 1024000k, or 1048576000 
		/// , etc. 
		public bool AutoZip
		{
			get { return this._AutoZip; }
			set { this._AutoZip = value; }
		}

		/// Works in conjuction with AutoZip - If using the property [zip.sizelimit] then the 
		/// limit will be queried for and set accordingly. If using the option 
		/// ZipSizeLimit, 
		/// this value will be read and used if specified. 
		public long ZipFileSizeLimit
		{
			get { return this._ZipFileSizeLimit; }
			set
			{
				if (((value >= 0)))
				{
					this._ZipFileSizeLimit = value;
				}
			}
		}

		/// This will transfer the file under a temporary filename (.fc) which will allow you to be sure it transferred fully. At the end of the transfer, the file will be renamed to its 
		/// original filename. 
		public bool TransferWithTempName
		{
			get { return this._TransferWithTempName; }
			set { this._TransferWithTempName = value; }
		}

		/// 0 = .fc 1 = .fc* 2 = *.fc (NOTE: NOT supported for AutoZip or recurse or wildcard transfers) 3 = instantuploadstream
		/// NOTE: When using 3, the log file will not be able to be deleted and the modes available are -autoresume and incremental. 
		public int TempMode
		{
			get { return this._TempMode; }
			set
			{
				if (((value >= 0)))
				{
					this._TempMode = value;
				}
			}
		}

		/// Sets the amount of time that FileCatalyst will wait for connect to finish. This is for the command channel connection. If this value is exceeded, the transfer will not start. 
		/// This value is in milliseconds. 
		public int ConnectTimeout
		{
			get { return this._ConnectTimeout; }
			set
			{
				if (((value >= 0)))
				{
					this._ConnectTimeout = value;
				}
			}
		}

		/// Set the amount of time in milliseconds to wait for a server response on the command channel before considering the connection to be disconnected. This default value is 30000 
		/// (i.e. 30 seconds). 
		public int ReadTimeout
		{
			get { return this._ReadTimeout; }
			set
			{
				if (((value >= 0)))
				{
					this._ReadTimeout = value;
				}
			}
		}

		/// Set the amount of time in milliseconds to wait for an idle connection on the command channel before determining the connection is disconnected. This default value is 1800000 
		/// (i.e. 30 minutes) minimum of 600000 (10 minutes). On secure server and/or during verification for large files, this value may need to be raised. 
		public int ExtendedReadTimeout
		{
			get { return this._ExtendedReadTimeout; }
			set
			{
				// Values below the minimum are raised rather than rejected. For example, 120000 is
				// stored as 600000.
				if (value < 600000)
				{
					value = 600000;
				}
				this._ExtendedReadTimeout = value;
			}
		}

		/// Use a servlet for firewall bypass mode. This will upload or download the file via a servlet rather than the server port. 
		public string ServletLocation
		{
			get { return this._ServletLocation; }
			set
			{
				if (value != string.Empty)
				{
					this._ServletLocation = value;
				}
			}
		}

		/// To extend the expiry time of the session for a lengthy transfer (i.e. a few hours) provide this multiplier value to set the session expiry time of the client connection. Note 
		/// that once the lengthy transfer is completed, the session will revert back to its standard expiry time. To provide longer expiry times without using this multiplier, please 
		/// contact support for further details. 
		public int ServletMultiplier
		{
			get { return this._ServletMultiplier; }
			set
			{
				// Zero and negative multipliers are ignored.
				if (value > 0)
				{
					this._ServletMultiplier = value;
				}
			}
		}

		/// Directory for putting or getting files. 
		public string LocalWorkingDirectory
		{
			get { return this._LocalWorkingDirectory; }
			set
			{
				if (value != string.Empty)
				{
					this._LocalWorkingDirectory = value;
				}
			}
		}

		/// Once a transfer is completed successfully, the file will be deleted. Please use this option with extreme caution. Also known as FTMOVE. 
		public bool DeleteAfterTransfer
		{
			get { return this._DeleteAfterTransfer; }
			set { this._DeleteAfterTransfer = value; }
		}

		/// Transfer previously available fragments of the file first, and continue to transfer the remainder of the file in the standard sequential transfer mode that comes with 
		/// FileCatalyst. Do not mark the file as transferred until the complete file has been transferred. 
		public bool ProgressiveTransfers
		{
			get { return this._ProgressiveTransfers; }
			set { this._ProgressiveTransfers = value; }
		}

		/// Port on which to receive incoming data. If specified, the client will only bind to the port specified. This is a fixed port. If data port is specified, then only that port will be 
		/// used for transfer(s). 
		public int IncomingDataPort
		{
			get { return this._IncomingDataPort; }
			set
			{
				if (((value >= 0)))
				{
					this._IncomingDataPort = value;
				}
			}
		}

		/// ClientConnect key that has been created through the web administration menu of your FileCatalyst server. 
		public string ClientConnectKey
		{
			get { return this._ClientConnectKey; }
			set
			{
				if (value != string.Empty)
				{
					this._ClientConnectKey = value;
				}
			}
		}

		/// Serial identifier to log the serial specific to the deployment or user. 
		public string ClientIdentifier
		{
			get { return this._ClientIdentifier; }
			set
			{
				if (value != string.Empty)
				{
					this._ClientIdentifier = value;
				}
			}
		}

		/// Sub identifier to log. Specific to the user within an organization as an example. This would refine the logging on the FileCatalyst server side. 
		public string ClientSubIdentifier
		{
			get { return this._ClientSubIdentifier; }
			set
			{
				if (value != string.Empty)
				{
					this._ClientSubIdentifier = value;
				}
			}
		}

		/// Welcome Message to show on log/console - This is a simple identification when reviewing logs for tracking both transfer progress and also to view in the web administration 
		/// session information. 
		public string WelcomeMessage
		{
			get { return this._WelcomeMessage; }
			set
			{
				if (value != string.Empty)
				{
					this._WelcomeMessage = value;
				}
			}
		}

		public string RemoteDirectory
		{
			get { return this._RemoteDirectory; }
			set
			{
				if (value != string.Empty)
				{
					this._RemoteDirectory = value;
				}
			}
		}
		/// Name of file to transfer.
		public string FileToTransfer
		{
			get { return _FileToTransfer; }
			set
			{
				if (value != string.Empty)
				{
					this._FileToTransfer = value;
				}
			}
		}

		/// The command line arguments passed to the client.
		public string CommandLineArgs
		{
			get { return this.GenerateParameters(true); }
		}

		/// This string will hold FileCatalyst servlet session information, so that upload to servlet remote machines work. Do not modify this. 
		public string Cookie
		{
			get { return this._Cookie; }
			set { this._Cookie = value; }
		}

		public bool CreateNoWindow
		{
			get { return _CreateNoWindow; }
			set { _CreateNoWindow = value; }
		}

		public int WindowStyle
		{
			get { return _WindowStyle; }
			set { _WindowStyle = value; }
		}

		public bool OutputToConsole
		{
			get { return this._OutputToConsole; }
			set { this._OutputToConsole = value; }
		}


		/// Starts an upload.
		/// Reference to the TransferHook to be used to check for progress.
		public void Upload(TransferHook Transfer)
		{
			try
			{
				this.ExecuteTransfer(Transfer, false);
			}
			catch (Exception ex)
			{
				throw new Exception(ex.Message, ex.InnerException);
			}
		}

		/// Starts a download.
		/// Reference to the TransferHook to be used to check for progress.
		public void Download(TransferHook Transfer)
		{
			try
			{
				this.ExecuteTransfer(Transfer, true);
			}
			catch (Exception ex)
			{
				throw new Exception(ex.Message, ex.InnerException);
			}
		}
        #region advanced config, only for guru users
        /// This option allows more audacious or conservative bandwidth management. Higher = more audacious and lower = more conservative. Starts with a value of 5. 0 - Conservative 
        /// level 1 - Very conservative 2 - Quite conservative 3 - Less than neutral 4 - Slightly conservative 5 - Neutral (default) 6 - Slightly audacious 7 - More than neutral 8 - Quite 
        /// audacious 9 - Very audacious 10 - Most audacious
        public int CongestionControlAggression
        {
            get { return _CongestionControlAggression; }
            set { _CongestionControlAggression = value; }
        }

        ///This property changes the strategy for congestion control. 0 - Acceleration rate strategy 1 - No Acceleration rate strategy, but can sometimes perform better in poor conditions. 
        public int CongestionControlStrategy
        {
            get { return _CongestionControlStrategy; }
            set { _CongestionControlStrategy = value; }
        }
        /// Number of UDP sockets to use to send packets. If you have a very fast line, try incrementing this incrementally by 1 or 2 but try to keep it as small as possible. 
        public int NumberSenderSockets
        {
            get { return _NumberSenderSockets; }
            set { _NumberSenderSockets = value; }
        }
        /// Number of UDP sockets to listen on for recipt of packets. If you have a very fast line, try incrementing this incrementally by 1 or 2 but try to keep it as small as possible. 
        /// Additionally, if transferring from a different client, try a value of 1 to start. 
        public int NumReceiveSockets
        {
            get { return _NumReceiveSockets; }
            set { _NumReceiveSockets = value; }
        }
        /// Number of packet processors dedicated to assembling packets into their correct position in the file being received. Can be incrementally set upwards to 10.
        /// NOTE: Only use this when transferring using the Java client.
        public int NumPacketProcessors
        {
            get { return _NumPacketProcessors; }
            set { _NumPacketProcessors = value; }
        }
        /// For most slower transfers, a value of 100 to 500 is sufficient. For very fast transfers, this should be incrementally increased in size until an optimum value is found. 
        /// NOTE: Only use this when transferring using the Java client.
        public int PacketQueueDepth
        {
            get { return _PacketQueueDepth; }
            set { _PacketQueueDepth = value; }
        }
        /// The number of dedicated threads to put each complete block to disk after the packet processors have put the packets in their correct positions. If the drive is very fast, 
        /// more threads will assist in faster writes to disk. Can be incrementally set upwards to around 10 maximum.
        /// NOTE: Only use this when transferring using the Java client.
        public int NumBlockWriters
        {
            get { return _NumBlockWriters; }
            set { _NumBlockWriters = value; }
        }
        /// The size of the memory processing cache for each block writer thread. Can be increased from 128 to 8192 as a maximum. 
        /// NOTE: Only use this when transferring using the Java client.
        public int WriteBufferSizeKB
        {
            get { return _WriteBufferSizeKB; }
            set { _WriteBufferSizeKB = value; }
        }
        /// d - synchronous writes to disk, but metadata is not written (i.e. time/date and attributes are not fully written) or
        /// s - synchronous writes to disk with full metadata. Use this setting only when very sure of data reliability, as this option will slow down disk writes to a halt should some 
        /// data be lost along the way. Do not use this setting unless absolutely necessary.
        /// NOTE: Only use this when transferring using the Java client.
        public string WriteFileMode
        {
            get { return _WriteFileMode; }
            set { _WriteFileMode = value; }
        }
        /// The number of block readers that will independently read the block into memory. Only use this setting when doing an upload. 
        /// NOTE: Only use this when transferring using the Java client.
        public int NumBlockReaders
        {
            get { return _NumBlockReaders; }
            set { _NumBlockReaders = value; }
        }
        /// The size of the memory processing cache for each block reader thread. If importing data from DVD or high performance SAN, then this setting can be increased up to 8192 for maximum 
        /// throughput.
        /// NOTE: Only use this when transferring using the Java client. 
        public int ReadBufferSizeKB
        {
            get { return _ReadBufferSizeKB; }
            set { _ReadBufferSizeKB = value; }
        }
        #endregion

		/// Extra arguments passed to the Java runtime before the client jar.
		public string JavaArguments
		{
			get { return _JavaArguments; }
			set { _JavaArguments = value; }
		}

		/// Terminates a transfer.
		public void StopTransfer()
		{
			// Only the most recently started process is killed. The transfer thread then finds
			// HasExited true and runs its cleanup.
			if (proc != null)
			{
				proc.Kill();
			}
		}		

		#region FCClient private functions

		/// <summary>
		/// Checks the required settings, then starts the Java client on a new thread. That thread
		/// feeds the client's output into Transfer until the process exits, the hook is cancelled
		/// or an error is flagged.
		/// </summary>
		private void ExecuteTransfer(TransferHook Transfer, bool isDownload)
		{
			if (RemoteServer == string.Empty)
			{
				throw new Exception("Remote Server name/IP has to be specified");
			}
			// A file or a remote directory is required; either one alone is accepted.
			if (FileToTransfer == string.Empty && RemoteDirectory == string.Empty)
			{
				throw new Exception("Either a file has to be specified and/or a remote directory (When doing downloads)");
			}
			if (UserName == string.Empty)
			{
				throw new Exception("Username cannot be blank. If anonymous, use\"anonymous\" without the quotes");
			}
			// Validation above throws to the caller. Everything below runs on a background thread
			// and reports only through the TransferHook, and this method returns as soon as the
			// thread has started.
			Thread upload = new Thread(delegate()
			{
				// Without a hook the thread still needs one to record state in, but the caller
				// then holds no reference to it.
				if (Transfer == null)
				{
					Transfer = new TransferHook();
				}

				string str = "";
				this.procInfo.UseShellExecute = true;
				// The jar below is named relative to this directory, so FileCatalystCL.jar must
				// sit next to this assembly.
				this.procInfo.WorkingDirectory = assemblyFileInfo.DirectoryName;
				str += assemblyFileInfo.DirectoryName + "\n";

				this.procInfo.FileName = "java";
				string prefix = string.Empty;
				if (JavaArguments != string.Empty)
				{
					// JavaArguments is inserted verbatim, without escaping, so the caller must
					// quote any value that contains spaces.
					prefix += JavaArguments + " ";
				}
				prefix += "-jar FileCatalystCL.jar ";
				string param = this.GenerateParameters(isDownload);
				this.procInfo.Arguments = prefix + param;
				if (Debug == true)
				{
					Console.WriteLine(RemovePasswordFromString(prefix + param));
					this.procInfo.CreateNoWindow = CreateNoWindow;
					// WindowStyle values 0 to 3 map to Normal, Hidden, Minimized and Maximized.
					// Any other value leaves procInfo's current style as it is.
					if (1 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Hidden;
					if (0 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Normal;
					if (2 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Minimized;
					if (3 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Maximized;
				}
				else
				{
					this.procInfo.CreateNoWindow = CreateNoWindow;
					if (1 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Hidden;
					if (0 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Normal;
					if (2 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Minimized;
					if (3 == WindowStyle)
						this.procInfo.WindowStyle = ProcessWindowStyle.Maximized;
				}
				this.procInfo.RedirectStandardError = true;
				this.procInfo.RedirectStandardOutput = true;
				// Redirecting standard output requires UseShellExecute to be false, which
				// overrides the earlier assignment.
				this.procInfo.UseShellExecute = false;
				Process proc;
				try
				{
					// This thread keeps its own process in proc; the field holds the most recently
					// started one, which StopTransfer acts on.
					this.proc = proc = Process.Start(this.procInfo);
				}
				catch (System.ComponentModel.Win32Exception)
				{
					// A Win32Exception from Process.Start is taken to mean java was not found on
					// the path. Any other start failure becomes code 1, with the password removed
					// from the message.
					Transfer.TransferError = true;
					Transfer._ErrorCode = 99;
					Transfer.ErrorMessage = "Java was not detected on your computer. Please make sure you have Java installed and set in the path. Visit www.java.com to install Java.";
					return;
				}
				catch (Exception ex)
				{
					Transfer.TransferError = true;
					Transfer._ErrorCode = 1;
					Transfer.ErrorMessage = RemovePasswordFromString(ex.Message);
					return;
				}
				System.IO.StreamReader stdText = proc.StandardOutput;
				// The error stream is read in the background and dropped, so the client never
				// blocks on a full pipe while only standard output is read below.
				proc.BeginErrorReadLine();
				str += prefix + param + "\n";
				//debug password removal
				str = RemovePasswordFromString(str);
				try
				{
					string line = "";
					// Each pass reads one line. The loop ends when the process exits, when the
					// hook is cancelled, or when an error is flagged, including one set by the
					// parsing below. ReadLine returns null once the output stream closes; a null
					// line is still logged but never parsed.
					while (!proc.HasExited && !Transfer.Cancelled && !Transfer.TransferCancelled && !Transfer.TransferError)
					{
						line = stdText.ReadLine();
						if (OutputToConsole)
						{
							Console.WriteLine(line);

						}
						str += DateTime.Now.ToString("yyyyMMMdd hh:mm:ss") + " " + line + "\n";

						if ((line != null && !line.Contains("closing server") && !line.Contains("server closed")))
						{

							#region we paresed the line scked data
							// Lines starting with OP: and the RTT warning are logged only.
							// Splitting them would run into the token-count rules below and could
							// flag a parse error.
							if (line.StartsWith("OP:"))
							{
								continue;
							}
							if (line.StartsWith("Creating zip file in:"))
							{
								Transfer.StatusCode = 19; //zipping                              
								Transfer.StatusMessage = line;
								continue;
							}
							if (line.StartsWith("WARNING - RTT replies not 0"))
							{
								continue;
							}

							#region we parsed the after

							//split input, get a [], if a == 29,then parse related and set transfer info

							string[] result = SplitQuoted(line, " ", "\"\"");

							// The token count decides how a line is read. 29 means a full progress
							// record, and 1 to 4 mean status words. For any count from 5 up other
							// than 29, the line is an error unless its first token is
							// "Transferring". A line with no token (empty or blank) is logged
							// only. A quoted field counts as one token, so a filename
							// with spaces must arrive quoted to keep a record at 29.
							if (result.Length == 29)
							{
								ProcessOutput(result, Transfer);
							}
							else if (result.Length == 3)
							{
								// CONNECTING is the only three-token line recognised. Other
								// three-token lines are logged and leave the status unchanged.
								string actionName = result[0].ToString();

								if (actionName == "CONNECTING")
								{
									Transfer.StatusCode = 18; //Connecting                            
									Transfer.StatusMessage = line;

								}
							}
							else if (result.Length == 1)
							{
								string actionWord = result[0].ToString();
								//Update Status Code to the corresponding if statement...
								if (actionWord == "INITIALIZING")
								{
									Transfer.StatusCode = 7; //initialization                          
									Transfer.StatusMessage = line;
								}
								else if (actionWord == "TRANSFERRING")
								{
									Transfer.StatusCode = 4; //transferring                            
									Transfer.StatusMessage = line;
								}
								else if (actionWord == "VERIFYING")
								{
									Transfer.StatusCode = 5; //verifying                            
									Transfer.StatusMessage = line;
								}
								else if (actionWord == "SUCCESS")
								{
									// SUCCESS, COMPLETE and FINISHED all mark the transfer
									// complete and clear TransferError. They do not end the loop,
									// which keeps reading until the process exits.
									Transfer.StatusCode = 1; //success                            
									Transfer.StatusMessage = line;
									Transfer.TransferComplete = true;
									Transfer.TransferError = false;
								}
								else if (actionWord == "COMPLETE")
								{
									Transfer.StatusCode = 1; //success                            
									Transfer.StatusMessage = line;
									Transfer.TransferComplete = true;
									Transfer.TransferError = false;
								}
								else if (actionWord == "FINISHED")
								{
									Transfer.StatusCode = 10; //success                            
									Transfer.StatusMessage = line;
									Transfer.TransferComplete = true;
									Transfer.TransferError = false;
								}
								else if (actionWord == "ERROR")
								{
									// reset the error code to ERROR CASE                         
									Transfer.StatusCode = 3; //error                            
									Transfer.StatusMessage = line;
									// Setting TransferError ends the loop at its next check, and
									// the process is then killed.
									Transfer.TransferError = true;
									try
									{
										// ExitCode throws InvalidOperationException while the
										// process is still running. In that case the error code is
										// left as it was.
										Transfer._ErrorCode = proc.ExitCode;
									}
									catch (InvalidOperationException)
									{

									}

								}
								// compresssing
								else if (actionWord == "COMPRESSING")
								{
									Transfer.StatusCode = 6; //compressing                            
									Transfer.StatusMessage = line;
								}
							}
							else if (result.Length == 2)
							{
								string actionWord = result[0].ToString();
								//checking                                            
								if (actionWord == "CHECKING")
								{
									Transfer.StatusCode = 12; //Checking disk stats                            
									Transfer.StatusMessage = line;
								}
								//wait                                            
								if (actionWord == "WAIT")
								{
									Transfer.StatusCode = 18; //Wait                            
									Transfer.StatusMessage = line;
								}
							}
							else if (result.Length == 4)
							{
								string actionWord = result[0].ToString();
								if (actionWord == "TRANSFERRING")
								{
									Transfer.StatusCode = 4; //transferring                            
									Transfer.CurrentFilename = result[1].ToString();
								}
							}
							else if (result.Length != 0)
							{
								string actionWord = result[0].ToString();

								// Lines of other lengths are accepted only when they start with
								// "Transferring" in mixed case, unlike the upper-case TRANSFERRING
								// handled above.
								if (actionWord == "Transferring")
								{
									Transfer.StatusCode = 4; //transferring                            
									Transfer.CurrentFilename = result[1].ToString();
								}
								else
								{
									// An unrecognised line stops reading, and the kill after the
									// loop ends the process. The message includes the full
									// parameters, so it goes through password removal.
									Transfer.TransferError = true;
									Transfer._ErrorCode = 2;
									Transfer.ErrorMessage = RemovePasswordFromString("Error parsing output: " + line.ToString() + " Using parameters " + param);
									break;
								}
							}
							#endregion


							#endregion

						}
					}
					// After a cancel or an error the process may still be running, so it is
					// killed. InvalidOperationException is ignored because the process may already
					// have exited.
					if (Transfer.Cancelled || Transfer.TransferCancelled || Transfer.TransferError)
					{
						try
						{
							proc.Kill();
						}
						catch (InvalidOperationException)
						{
							//do nothing...
						}
					}
					else
					{
						// Reached only when the loop ended because the process exited, so ExitCode
						// is available here. For exit codes 1 and 2, the remaining output is
						// appended to the log.
						if (proc.ExitCode == 1 || proc.ExitCode == 2)
						{
							Transfer._ErrorCode = proc.ExitCode;
							String output = proc.StandardOutput.ReadToEnd();
							str += output;
						}
						proc.WaitForExit(2000);
					}
				} // end Try

				finally
				{


					// Runs on every path out of the try block, including exceptions thrown while
					// parsing, so a process still running at this point is killed.
					if (!proc.HasExited)
					{
						try
						{
							proc.Kill();
						}
						catch (InvalidOperationException)
						{
							//do nothing...
						}
					}

					while (!proc.HasExited)
					{
						proc.WaitForExit(2000);
						break;
					}
					if (Transfer.ErrorCode == -1)
					{
						Transfer._ErrorCode = proc.ExitCode;
					}
					else if (proc.ExitCode == 1 || proc.ExitCode == 2)
					{
						Transfer._ErrorCode = proc.ExitCode;
						String output = proc.StandardOutput.ReadToEnd();
						str += output;
					}
					proc.Dispose();
					// A run that ended with no code and no completion gets 88, so that the caller,
					// which polls for a nonzero code, stops; a code already set or a success stays.
					if (Transfer.ErrorCode == 0 && !Transfer.TransferComplete)
						Transfer._ErrorCode = 88;
				}

				if (Debug == true)
				{
					// LogLocation must not end with a backslash, because one is added here. The
					// file name carries a timestamp to the second on a 12-hour clock with no AM/PM
					// marker.
					System.IO.TextWriter tw = new System.IO.StreamWriter(LogLocation + "\\fcapi" + DateTime.Now.ToString("yyyyMMMdd_hh-mm-ss") + ".log");
					tw.WriteLine("EXIT CODE: " + Transfer.ErrorCode + " ErrorMessage: " + RemovePasswordFromString(Transfer.ErrorMessage));
					tw.WriteLine(str);
					tw.Close();
				}
			});
			upload.Name = "Upload Thread";
			upload.Start();
		}

		/// Removes the password from the string passed to it.
		private string RemovePasswordFromString(string debugStr)
		{
			// Cuts "-passwd " and the value as GenerateParameters writes it (quoted by
			// EscapeArgument), so a value holding spaces or quotes goes whole. For example, -host "h"
			// -passwd "p w" -mode UDP becomes -host "h"  -mode UDP, keeping both the space before
			// -passwd and the space after the value. The string comes back unchanged if that
			// text is absent.
			if (debugStr.Equals(""))
				return debugStr;
			string passwd = "-passwd " + EscapeArgument(Password);
			int iPasswd = debugStr.IndexOf(passwd);
			int iEnd = iPasswd + passwd.Length;
			if (iPasswd > 0 && iEnd > iPasswd)
			{
				string s1 = debugStr.Substring(0, iPasswd);
				string s2 = debugStr.Substring(iEnd);
				return s1 + s2;
			}
			return debugStr;
		}

		/// <summary>
		/// Maps the 29 tokens of a progress record by position, so this field order must match the
		/// order in which the tool prints them. Whole-number fields go through Convert with the
		/// current culture. The fractional rate and loss fields are parsed with the invariant
		/// culture, so a value such as 12.5 reads the same on machines whose decimal separator is a
		/// comma. A non-numeric token in a numeric position throws FormatException.
		/// </summary>
		private void ProcessOutput(string[] str, TransferHook Transfer)
		{
			Transfer.BytesSoFarAllFiles = Convert.ToInt64(str[0]);
			Transfer.BytesSoFarCurrentFile = Convert.ToInt64(str[1]);
			Transfer.CountTransferred = Convert.ToInt32(str[2]);
			Transfer.CurrentFilename = str[3];
			Transfer.CurrentPercent = Convert.ToInt32(str[4]);
			Transfer.FilesSoFar = Convert.ToInt32(str[5]);
			Transfer.FormattedOverallTransferTime = str[6];
			Transfer.FormattedTransferTime = str[7];
			Transfer.OverallRate = Convert.ToInt32(str[8]);
			Transfer.OverallRateInKBperSecond = Double.Parse(str[9],System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
			Transfer.OverallTimeRemaining = str[10];
			Transfer.OverallTimeRemainingMillis = Convert.ToInt64(str[11]);
			Transfer.OverallTransferTime = Convert.ToInt64(str[12]);
			Transfer.PacketLossPercent = Double.Parse(str[13], System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
			Transfer.Percent = Convert.ToInt32(str[14]);
			Transfer.Rate = Convert.ToInt32(str[15]);
			Transfer.RateAverage = Convert.ToInt32(str[16]);
			Transfer.RateAverageInKBperSecond = Double.Parse(str[17], System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
			Transfer.RateInKBperSecond = Double.Parse(str[18], System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
			Transfer.SizeAllFiles = Convert.ToInt64(str[19]);
			Transfer.SizeCurrentFile = Convert.ToInt64(str[20]);
			Transfer.SizeTransferredAlreadyAllFiles = Convert.ToInt64(str[21]);
			Transfer.SizeTransferredAlreadyCurrentFile = Convert.ToInt64(str[22]);
			Transfer.StatusCode = Convert.ToInt32(str[23]);
			Transfer.StatusMessage = str[24];
			Transfer.TimeRemaining = str[25];
			Transfer.TimeRemainingMillis = Convert.ToInt64(str[26]);
			Transfer.TotalFiles = Convert.ToInt32(str[27]);
			Transfer.TransferTime = Convert.ToInt64(str[28]);
		}

		/// Quotes a value as a single command line argument.
		private static string EscapeArgument(string value)
		{
			// Wraps the value in double quotes following the standard Windows argument-parsing
			// rules. Backslashes are literal unless they come before a quote. A run of n
			// backslashes before a quote becomes 2n+1 backslashes plus the quote. A run at the
			// very end becomes 2n, so the closing quote still ends the argument. For example, a"b
			// becomes "a\"b", and C:\dir\ becomes "C:\dir\\". Null is treated as empty and yields
			// "", which still takes up one argument slot.
			if (value == null)
				value = string.Empty;
			StringBuilder sb = new StringBuilder("\"");
			int backslashes = 0;
			foreach (char c in value)
			{
				// Backslashes are counted rather than copied because what they mean depends on the
				// character that follows them.
				if (c == '\\')
				{
					backslashes++;
					continue;
				}
				if (c == '"')
					sb.Append('\\', backslashes * 2 + 1);
				else
					sb.Append('\\', backslashes);
				backslashes = 0;
				sb.Append(c);
			}
			// Doubled so the trailing backslashes are not read as escaping the closing quote.
			sb.Append('\\', backslashes * 2);
			sb.Append('"');
			return sb.ToString();
		}

		/// This function will generate the command line parameters to pass when starting the command line client from Java.
		/// isDownload: Whether or not the transfer is a download. true if download, false otherwise.
		private string GenerateParameters(bool isDownload)
		{
			// Builds one space-separated argument string that ends with a space. Every free-text
			// value goes through EscapeArgument, while numbers are appended as they are. Host,
			// port, file, bandwidth, user and password are always sent, so an empty file or
			// password still appears as "" instead of being dropped. The advanced options at the
			// end are only sent when they differ from the values their fields start with, so
			// unchanged settings add no arguments.
			string param = "";
			param += "-host " + EscapeArgument(RemoteServer) + " ";
			param += "-port " + RemotePort + " ";
			param += "-file " + EscapeArgument(FileToTransfer) + " ";
			param += "-bandwidth " + TargetRate + " ";
			param += "-user " + EscapeArgument(UserName) + " ";
			param += "-passwd " + EscapeArgument(Password) + " ";

			// Only modes 1, 2 and 3 get their own branch. Mode 4 and any other value take the last
			// branch, where GetMode turns every value except 1 to 4 into AUTO. For example, Mode 0
			// produces -mode AUTO -numencoders 5 with no servlet or FTP stream options.
			if (Mode == 3)
			{
				if (ServletLocation != string.Empty)
				{
					param += "-mode " + GetMode(Mode) + " ";
					param += "-servletlocation " + EscapeArgument(ServletLocation) + " ";
					param += "-servletMultiplier " + ServletMultiplier + " ";
					if (Cookie != string.Empty)
					{
						param += "-cookie " + EscapeArgument(Cookie) + " ";
					}
				}
				else
				{
					// HTTP mode is only sent together with a servlet location. Without one, the
					// transfer falls back to UDP, and the Mode property itself is set to 4, so
					// later calls also see UDP.
					Mode = 4;
					param += "-mode " + GetMode(Mode) + " ";
				}
			}
			else if (Mode == 1)
			{
				param += "-mode " + GetMode(Mode) + " ";
				param += "-numFTPStreams " + NumFTPStreams + " ";
			}
			else if (Mode == 2)
			{
				param += "-mode " + GetMode(Mode) + " ";
				if (ServletLocation != string.Empty)
				{
					param += "-servletlocation " + EscapeArgument(ServletLocation) + " ";
					param += "-servletMultiplier " + ServletMultiplier + " ";
					if (Cookie != string.Empty)
					{
						param += "-cookie " + EscapeArgument(Cookie) + " ";
					}
				}
				param += "-numencoders " + NumThreads + " ";
				param += "-numFTPStreams " + NumFTPStreams + " ";
			}
			else
			{
				param += "-mode " + GetMode(Mode) + " ";
				param += "-numencoders " + NumThreads + " ";
			}

			param += "-blocksize " + BlockSize + " ";
			param += "-unitsize " + UnitSize + " ";
			if (isDownload)
			{
				param += "-download ";
			}
			if (RemoteDirectory != string.Empty)
			{
				param += "-remotedir " + EscapeArgument(RemoteDirectory) + " ";
			}
			if (ClientConnectKey != string.Empty)
			{
				param += "-clientConnectKey " + EscapeArgument(ClientConnectKey) + " ";
			}
			if (ClientIdentifier != string.Empty)
			{
				param += "-clientIdentifier " + EscapeArgument(ClientIdentifier) + " ";
			}
			if (ClientSubIdentifier != string.Empty)
			{
				param += "-clientSubIdentifier " + EscapeArgument(ClientSubIdentifier) + " ";
			}
			if (this.LogLocation != string.Empty)
			{
				param += "-logloc " + EscapeArgument(LogLocation) + " ";
			}
			if (AutoZip)
			{
				param += "-autozip ";
				// A limit of 0 sends no size argument.
				if (ZipFileSizeLimit != 0)
				{
					param += "-zipFileSizeLimit " + ZipFileSizeLimit + " ";
				}
			}
			if (VerifyIntegrity)
			{
				param += "-verify ";
				// VerifyMode is only sent together with -verify, and StartRate below is only sent
				// together with congestion control.
				param += "-verifyMode " + VerifyMode + " ";
			}
			if (UseCongestionControl)
			{
				param += "-congestionControl ";
				param += "-startRate " + StartRate + " ";
			}
			// The tool takes a single flag here, so setting either property sends the same
			// argument.
			if (MaintainPermissions || MaintainLastModified)
			{
				param += "-preserve ";
			}
			if (UseIncremental)
			{
				param += "-incremental ";
				if (IncrementalMode == 1)
					param += "-incdelta ";
			}
			if (this.UseSSL)
				param += "-ssl ";
			if (this.LocalWorkingDirectory != string.Empty)
			{
				param += "-localdir " + EscapeArgument(LocalWorkingDirectory) + " ";
			}
			if (AutoResume)
			{
				param += "-autoresume ";
			}
			if (ProgressiveTransfers)
			{
				param += "-progressive ";
			}
			if (this.TransferWithTempName)
			{
				param += "-useTempName ";
			}
			param += "-connecttimeoutsec " + ConnectTimeout + " ";
			param += "-readtimeoutsec " + ReadTimeout + " ";
			param += "-readextendedtimeoutsec " + ExtendedReadTimeout + " ";
			if (IncomingDataPort != 0)
			{
				param += "-dataport " + IncomingDataPort + " ";
			}
			param += "-dotnetapi ";
			if (ClientConnectKey != string.Empty)
			{
				param += "-clientConnectKey " + EscapeArgument(ClientConnectKey) + " ";
			}
			if (UseCompression)
			{
				param += "-compression ";
				// if we use a custom comp level
				if (CompLevel != 4)
				{
					// Level 4 is left out because the CompLevel documentation gives it as the
					// level used when none is specified.
					param += "-compLevel " + CompLevel + " ";
				}
			}
			if (DeleteAfterTransfer)
			{
				param += "-deleteAfterTransfer ";
			}
            if (CongestionControlAggression != 5)
            {
                param += "-aggression " + CongestionControlAggression + " ";
            }
            if (CongestionControlStrategy != 1)
            {
                param += "-congCtrlStrategy " + CongestionControlStrategy + " ";
            }
            if (NumberSenderSockets != 1)
            {
                param += "-numSenderSockets " + NumberSenderSockets + " ";
            }
            if (NumReceiveSockets != 1)
            {
                param += "-numReceiveSockets " + NumReceiveSockets + " ";
            }
            if (NumPacketProcessors != 0)
            {
                param += "-numPacketProcessors " + NumPacketProcessors + " ";
            }
            if (PacketQueueDepth != 0)
            {
                param += "-packetQueueDepth " + PacketQueueDepth + " ";
            }
            if (NumBlockWriters != 0)
            {
                param += "-numBlockWriters " + NumBlockWriters + " ";
            }
            if (WriteBufferSizeKB != 0)
            {
                param += "-writeBufferSizeKB " + WriteBufferSizeKB + " ";
            }
            if (WriteFileMode != string.Empty)
            {
                param += "-writeFileMode " + EscapeArgument(WriteFileMode) + " ";
            }
            if (NumBlockReaders != 0)
            {
                param += "-numBlockReaders " + NumBlockReaders + " ";
            }
            if (ReadBufferSizeKB != 0)
            {
                param += "-readBufferSizeKB " + ReadBufferSizeKB + " ";
            }
			return param;
		}

		/// Retrieves the transfer mode supplied to a string value.
		private string GetMode(int Mode)
		{
			// Mode 0 and any value above 4 give AUTO, the same as 2.
			if (Mode == 4)
			{
				return "UDP";
			}
			else if (Mode == 1)
			{
				return "FTP";
			}
			else if (Mode == 3)
			{
				return "HTTP";
			}
			else if (Mode == 2)
			{
				return "AUTO";
			}
			return "AUTO";
		}



		/// This will provide a split of the string given, and include keeping anything in quotes as one grouping.
		/// text: Text to split.
		/// seperators: The characters to split on. 
		/// quotes: The characters to consider parts of one string.
		private string[] SplitQuoted(string text, string seperators, string quotes)
		{
			// With the arguments used in this class, the pattern is \s*("([^"]*)"|([^ ]+))\s*.
			// Group 2 holds the text inside quotes without the quotes, and group 3 holds a bare
			// token. For example, CONNECTING "my host" 21 splits into three tokens: CONNECTING, my
			// host and 21. Only the first and last characters of quotes are used, as the opening
			// and closing quote.
			if (text == null)
				throw new ArgumentNullException("text", "text is null.");

			// The separators are placed inside a regex character class exactly as given, so they
			// must be characters that are literal inside brackets.
			if ((seperators == null) || (seperators.Length < 1))
				seperators = " \t";

			if ((quotes == null) || (quotes.Length < 1))
				quotes = "\"\"";

			ArrayList arrList = new ArrayList();
			string quotesStart = Regex.Escape(quotes[0].ToString());
			string quotesEnd = Regex.Escape(quotes[quotes.Length - 1].ToString());

			string pattern = @"\s*(" + quotesStart + @"([^" + quotesEnd + @"]*)" + quotesEnd + "|([^" + seperators + "]+))\\s*";

			foreach (Match match in Regex.Matches(text, pattern))
			{
				// An empty quoted string "" leaves group 3 empty and adds an empty token. It still
				// counts toward the token total that the caller dispatches on.
				string token = match.Groups[3].Value;
				if ((token != null) && (token.Length > 0))
					arrList.Add(token);
				else
				{
					arrList.Add(match.Groups[2].Value);
				}
			}
			return (string[])arrList.ToArray(typeof(string));
		}

		#endregion
	}
}
