namespace ValnoVel {
  internal interface ITransferHook {

    /// <summary>
    ///  Cancelled
    /// </summary>

    bool Cancelled { get; set; }

    /// <summary>
    ///  TotalFiles
    /// </summary>

    int TotalFiles { get; set; }

    /// <summary>
    ///  FilesSoFar
    /// </summary>

    int FilesSoFar { get; set; }

    /// <summary>
    ///  StatusMessage
    /// </summary>

    string StatusMessage { get; set; }

    /// <summary>
    ///  SizeTransferredAlreadyCurrentFile
    ///  Used when resuming files
    /// </summary>

    long SizeTransferredAlreadyCurrentFile { get; set; }

    /// <summary>
    ///  SizeTransferredAlreadyAllFiles
    ///  Used when resuming transfers
    /// </summary>

    long SizeTransferredAlreadyAllFiles { get; set; }

    /// <summary>
    ///  Amount of bytes transferred so far
    ///  BytesSoFarCurrentFile
    /// </summary>

    long BytesSoFarCurrentFile { get; set; }

    /// <summary>
    ///  SizeCurrentFile
    /// </summary>

    long SizeCurrentFile { get; set; }

    /// <summary>
    ///  Total Size of data to Transfer
    ///  SizeAllFiles
    /// </summary>

    long SizeAllFiles { get; set; }

    /// <summary>
    ///  Total Amount of bytes this transfer has transferred so far
    ///  BytesSoFarAllFiles
    /// </summary>

    long BytesSoFarAllFiles { get; set; }

    /// <summary>
    ///  Overall progress as indicated by the transfer call
    ///
    ///  Percent
    /// </summary>

    int Percent { get; set; }

    /// <summary>
    ///  CurrentPercent of the current file transferring only
    /// </summary>

    int CurrentPercent { get; set; }

    /// <summary>
    ///  OverallRate
    /// </summary>

    int OverallRate { get; set; }

    /// <summary>
    ///  Speed of the transfer (b/ms)
    ///  Rate
    /// </summary>

    int Rate { get; set; }

    /// <summary>
    ///  Average speed of the transfer (b/ms)
    ///  Calculated since start of transfer
    /// </summary>

    int RateAverage { get; set; }

    /// <summary>
    ///  Speed of the transfer in KB/s
    /// </summary>

    double RateInKBperSecond { get; set; }

    /// <summary>
    ///  Average Speed in KB/s
    /// </summary>

    double RateAverageInKBperSecond { get; set; }

    /// <summary>
    ///  Total Speed of the transfer in KB/s
    /// </summary>

    double OverallRateInKBperSecond { get; set; }

    /// <summary>
    ///  Time Remaining in ms for the transfer
    /// </summary>

    long TimeRemainingMillis { get; set; }

    /// <summary>
    ///  Total Time Remaining in ms for the entire transfer session
    /// </summary>

    long OverallTimeRemainingMillis { get; set; }

    /// <summary>
    ///  Time remaining for this file as a formatted string
    /// </summary>

    string TimeRemaining { get; set; }

    /// <summary>
    ///  Time remaining for all transfers as a formatted string
    /// </summary>

    string OverallTimeRemaining { get; set; }

    /// <summary>
    ///  Total time in Ms that this transfer call has been running
    /// </summary>

    long OverallTransferTime { get; set; }

    /// <summary>
    ///  Total time this transfer call has been running as a formatted string
    /// </summary>

    string FormattedOverallTransferTime { get; set; }

    /// <summary>
    ///  Total time this file has been transferring as a formatted string
    /// </summary>

    string FormattedTransferTime { get; set; }

    /// <summary>
    ///  Did the Transfer complete
    /// </summary>

    bool TransferComplete { get; set; }

    /// <summary>
    ///  Did the Transfer Cancel
    /// </summary>

    bool TransferCancelled { get; set; }

    /// <summary>
    ///  Did the Transfer fail?
    /// </summary>

    bool TransferError { get; set; }

    /// <summary>
    ///  Error message of the transfer if an error did occur and was not categorized
    ///  as a cancelation
    /// </summary>

    string ErrorMessage { get; set; }

    /// <summary>
    ///  Transfer completed successfully but with a warning
    /// </summary>

    bool TransferWarning { get; set; }

    /// <summary>
    ///  Warning message for the transfer
    /// </summary>

    string TransferWarningMessage { get; set; }

    /// <summary>
    ///  Status code of how the transfer terminated
    /// </summary>

    int StatusCode { get; set; }

    string CurrentFilename { get; set; }

    long TransferTime { get; set; }

    int CountTransferred { get; set; }

    double PacketLossPercent { get; set; }

    int ErrorCode { get; }

  }

}
