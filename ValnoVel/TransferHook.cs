namespace ValnoVel
{
	/// <summary>
	/// The state of one transfer, written by FCClient's transfer thread and polled by its caller.
	/// FCClient sets _ErrorCode, the file-IO service
	/// (MELRADEXFileCatalyst) reads the hook and cancels through the property "canceled", which
	/// is the same flag as Cancelled. ErrorCode starts at 0; the caller stops on any other value.
	/// Strings start empty, as FCClient's own string settings do.
	/// </summary>
	public class TransferHook : ITransferHook
	{
		internal int _ErrorCode;
		public bool canceled { get; set; }
		public bool Cancelled { get { return canceled; } set { canceled = value; } }
		public int TotalFiles { get; set; }
		public int FilesSoFar { get; set; }
		public string StatusMessage { get; set; } = "";
		public long SizeTransferredAlreadyCurrentFile { get; set; }
		public long SizeTransferredAlreadyAllFiles { get; set; }
		public long BytesSoFarCurrentFile { get; set; }
		public long SizeCurrentFile { get; set; }
		public long SizeAllFiles { get; set; }
		public long BytesSoFarAllFiles { get; set; }
		public int Percent { get; set; }
		public int CurrentPercent { get; set; }
		public int OverallRate { get; set; }
		public int Rate { get; set; }
		public int RateAverage { get; set; }
		public double RateInKBperSecond { get; set; }
		public double RateAverageInKBperSecond { get; set; }
		public double OverallRateInKBperSecond { get; set; }
		public long TimeRemainingMillis { get; set; }
		public long OverallTimeRemainingMillis { get; set; }
		public string TimeRemaining { get; set; } = "";
		public string OverallTimeRemaining { get; set; } = "";
		public long OverallTransferTime { get; set; }
		public string FormattedOverallTransferTime { get; set; } = "";
		public string FormattedTransferTime { get; set; } = "";
		public bool TransferComplete { get; set; }
		public bool TransferCancelled { get; set; }
		public bool TransferError { get; set; }
		public string ErrorMessage { get; set; } = "";
		public bool TransferWarning { get; set; }
		public string TransferWarningMessage { get; set; } = "";
		public int StatusCode { get; set; }
		public string CurrentFilename { get; set; } = "";
		public long TransferTime { get; set; }
		public int CountTransferred { get; set; }
		public double PacketLossPercent { get; set; }
		public int ErrorCode { get { return _ErrorCode; } }
	}
}
