namespace ValnoVel {
  internal interface IFCClient {

    /// <summary>
    ///  RemoteServer
    /// </summary>

    string RemoteServer { get; set; }

    /// <summary>
    ///  Mode
    /// </summary>

    int Mode { get; set; }

    /// <summary>
    ///  TargetRate
    /// </summary>

    int TargetRate { get; set; }

    /// <summary>
    ///  UseCongestionControl
    /// </summary>

    bool UseCongestionControl { get; set; }

    /// <summary>
    ///  BlockSize
    /// </summary>

    long BlockSize { get; set; }

    /// <summary>
    ///  UnitSize
    /// </summary>

    int UnitSize { get; set; }

    /// <summary>
    ///  AutoResume
    /// </summary>

    bool AutoResume { get; set; }

    /// <summary>
    ///  VerifyIntegrity
    /// </summary>

    bool VerifyIntegrity { get; set; }

    /// <summary>
    ///  VerifyMode
    /// </summary>

    int VerifyMode { get; set; }

    /// <summary>
    ///  MaintainPermissions
    /// </summary>

    bool MaintainPermissions { get; set; }

    /// <summary>
    ///  MaintainLastModified
    /// </summary>

    bool MaintainLastModified { get; set; }

    /// <summary>
    ///  UseIncremental
    /// </summary>

    bool UseIncremental { get; set; }

    /// <summary>
    ///  IncrementalMode
    /// </summary>

    int IncrementalMode { get; set; }

    /// <summary>
    ///  OptimizeBlockSize
    /// </summary>

    bool OptimizeBlockSize { get; set; }

    /// <summary>
    ///  UserName
    /// </summary>

    string UserName { get; set; }

    /// <summary>
    ///  Password
    /// </summary>

    string Password { get; set; }

    /// <summary>
    ///  UseSSL
    /// </summary>

    bool UseSSL { get;set; }

    /// <summary>
    ///  StartRate
    /// </summary>

    int StartRate { get; set; }

    /// <summary>
    ///  LogLocation
    /// </summary>

    string LogLocation { get; set; }

    /// <summary>
    ///  RemotePort
    /// </summary>

    int RemotePort { get; set; }

    /// <summary>
    ///  ShowConsoleLog
    /// </summary>

    bool ShowConsoleLog { get; set; }

    /// <summary>
    ///  NumThreads
    /// </summary>

    int NumThreads { get; set; }

    /// <summary>
    ///  Debug
    /// </summary>

    bool Debug { get; set; }

    /// <summary>
    ///  NumFTPStreams
    /// </summary>

    int NumFTPStreams { get; set; }

    /// <summary>
    ///  UseCompression
    /// </summary>

    bool UseCompression { get; set; }

    /// <summary>
    ///  CompLevel
    /// </summary>
    
    int CompLevel { get; set; }

    /// <summary>
    ///  CompStrategy
    /// </summary>

    int CompStrategy { get; set; }

    /// <summary>
    ///  AutoZip
    /// </summary>

    bool AutoZip { get; set; }

    /// <summary>
    ///  ZipFileSizeLimit
    /// </summary>

    long ZipFileSizeLimit { get; set; }

    /// <summary>
    ///  TransferWithTempName
    /// </summary>

    bool TransferWithTempName { get; set; }

    /// <summary>
    ///  TempMode
    /// </summary>

    int TempMode { get; set; }

    /** Socket R/W Timeouts */

    /// <summary>
    ///  ConnectTimeout
    /// </summary>

    int ConnectTimeout { get; set; }

    /// <summary>
    ///  ReadTimeout
    /// </summary>

    int ReadTimeout { get; set; }

    /// <summary>
    ///  ExtendedReadTimeout
    /// </summary>

    int ExtendedReadTimeout { get; set; }

    /// <summary>
    ///  ServletLocation
    /// </summary>

    string ServletLocation { get; set; }

    /// <summary>
    ///  ServletMultiplier
    /// </summary>

    int ServletMultiplier { get; set; }

    /// <summary>
    ///  LocalWorkingDirectory
    /// </summary>

    string LocalWorkingDirectory { get; set; }

    /// <summary>
    ///  FCClient will delete source file after giving it to transfer engine
    ///  Therefore, forcing engine to transfer actual source file instead of copying it
    /// </summary>

    bool DeleteAfterTransfer { get; set; }

    /// <summary>
    ///  Progressive Transfers Support
    /// </summary>

    bool ProgressiveTransfers { get; set; }

    /** Incoming Data Port */

    /// <summary>
    ///  IncomingDataPort
    /// </summary>

    int IncomingDataPort { get; set; }

    /** Client Identifiers */

    /// <summary>
    ///  ClientConnectKey
    /// </summary>

    string ClientConnectKey { get; set; }

    /// <summary>
    ///  ClientIdentifier
    /// </summary>

    string ClientIdentifier { get; set; }

    /// <summary>
    ///  ClientSubIdentifier
    /// </summary>

    string ClientSubIdentifier { get; set; }

    /// <summary>
    ///  WelcomeMessage
    /// </summary>

    string WelcomeMessage { get; set; }

    /// <summary>
    ///  RemoteDirectory
    /// </summary>

    string RemoteDirectory { get; set; }

    /// <summary>
    ///  FileToTransfer
    /// </summary>

    string FileToTransfer { get; set; }

    /// <summary>
    ///  CommandLineArgs are the Command line args to call this service with in a new TEC process
    ///  These args are usually replicated from the TransferQueue application
    /// </summary>

    string CommandLineArgs { get; }

    /// <summary>
    ///  Cookie
    ///  A Common object passed from the Client to the Server to help app layer identify this
    ///  session
    ///  Can be used by Listeners to pass info back to plugins
    /// </summary>

    string Cookie { get; set; }

    /// <summary>
    ///  Do not Create a window for the TEC process
    /// </summary>

    bool CreateNoWindow { get; set; }

    /// <summary>
    ///  Window Style Control param to ProcessStartInfo.WindowStyle
    /// </summary>

    int WindowStyle { get; set; }

    /// <summary>
    ///  Output STDOUT information to console stream
    /// </summary>

    bool OutputToConsole { get; set; }

    /// <summary>
    ///  CongestionControlAggression
    /// </summary>

    int CongestionControlAggression { get; set; }

    /// <summary>
    ///  CongestionControlStrategy
    /// </summary>

    int CongestionControlStrategy { get; set; }

    /// <summary>
    ///  NumberSenderSockets
    /// </summary>

    int NumberSenderSockets { get; set; }

    /// <summary>
    ///  NumReceiveSockets
    /// </summary>

    int NumReceiveSockets { get; set; }

    /// <summary>
    ///  NumPacketProcessors
    /// </summary>

    int NumPacketProcessors { get; set; }

    /// <summary>
    ///  PacketQueueDepth
    /// </summary>

    int PacketQueueDepth { get; set; }

    /// <summary>
    ///  NumBlockWriters
    /// </summary>

    int NumBlockWriters { get; set; }

    /// <summary>
    ///  WriteBufferSizeKB
    /// </summary>

    int WriteBufferSizeKB { get; set; }

    /// <summary>
    ///  WriteFileMode
    /// </summary>

    string WriteFileMode { get; set; }

    /// <summary>
    ///  NumBlockReaders
    /// </summary>

    int NumBlockReaders { get; set; }

    /// <summary>
    ///  ReadBufferSizeKB
    /// </summary>

    int ReadBufferSizeKB { get; set; }

    /// <summary>
    ///  JavaArguments
    /// </summary>

    string JavaArguments { get; set; }
  
  }

}
