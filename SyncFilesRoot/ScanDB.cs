/*
 * Keeps an in-memory schedule of queued scans and mirrors it in the QueuedScans table. A queued
 * scan sits in a ready list sorted by WhenToScan, in a delayed list, or in a busy map, and
 * s_ScansByPath holds one wrapper per relation and path across all three. LoadQueuedScansTable
 * rebuilds this state from the database, and AddScanToDB and AddScanBatchToDB queue new scans,
 * merging duplicates through AddScanToReadyQueue and UpdateAnyExistingScan. GetNextScan hands out
 * the earliest ready scan as busy, and ProcessScanCompleted, DelayTheScan or DeleteDuplicateScan
 * take it back to delete, reschedule or park it. Methods that touch the collections take
 * s_LockQueuedScans, and the private helpers are only called while it is held.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using SPIBaseSource = SPIStdBaseLib.SPIBaseSourceUse;
using SPIBase = SPIStdBaseLib.SPIBase;
using SureSyncEnums = SPIStdEnumLib.SureSyncEnums;
using SPIStdEnumLib;
using SPIStdBaseLib;
using SPIFileIOHelpers = SPIFileIOShared.SPIFileIOHelpers;
using System.Data.Entity;
using SyncSQLDBLib;
using FileTaskRequest = SPIFileIOShared.FileTaskRequest;
using WelreRix;

namespace SyncFilesRoot
{
	internal static class ScanDB
	{
		private static string ModuleName = "ScanDB";

		/// <summary>
		/// Guards every collection and both counters below. Several locked methods call other
		/// locked methods (AddScanToDB calls DeleteSubfolderScans, and log lines call
		/// NextQueuedScanDate), so the same thread takes this lock again while already holding it.
		/// </summary>
		private static SPIMutexTraced s_LockQueuedScans = new SPIMutexTraced( "s_LockQueuedScans" );
		/// <summary>
		/// Scans with a real date, kept in ascending WhenToScan order so that First is always the
		/// next one due. A scan whose WhenToScan equals DBDateSafeMax is never placed here.
		/// </summary>
		private static LinkedList< QueuedScanWrapper > s_ReadyScans = new LinkedList< QueuedScanWrapper >();
		/// <summary>
		/// Parked scans. AddScanToReadyQueue and DelayTheScan append DBDateSafeMax scans at the
		/// tail, and DelayTheScan puts scans with a real date at the head. ReleaseDelayedScans
		/// depends on this split when it walks back from the tail.
		/// </summary>
		private static LinkedList< QueuedScanWrapper > s_DelayedScans = new LinkedList< QueuedScanWrapper >();
		/// <summary>
		/// Holds one entry per relation and path across the ready, delayed and busy states. This
		/// is what enforces a single queued scan per path of a relation.
		/// </summary>
		private static Dictionary< Tuple< int, string >, QueuedScanWrapper > s_ScansByPath = new Dictionary< Tuple< int, string >, QueuedScanWrapper >();
		/// <summary>
		/// Uppercased Subfolder plus PrimaryFileName of scans completed in a Trial Run or Preview.
		/// AddScanToReadyQueue checks it and refuses to queue those again.
		/// </summary>
		private static HashSet<string> s_CompletedTrialScanKeys = new HashSet<string>();
		/// <summary>
		/// Scans handed out by GetNextScan and not yet returned, keyed by QueuedScanId. While a
		/// scan is here its s_ScansByPath entry stays in place, so new requests for the same path
		/// find it.
		/// </summary>
		private static Dictionary< Guid, QueuedScanWrapper > s_BusyScans = new Dictionary< Guid, QueuedScanWrapper >();

		/// <summary>
		/// Count of queued file-level scans (path not ending in "\") with a real date. It is raised
		/// in AddScanToReadyQueue and lowered wherever such a scan leaves the queue for good.
		/// </summary>
		private static int _NumRetriesQueued = 0;
		public static int NumRetriesQueued
		{
			get
			{ return _NumRetriesQueued; }
			// Logs and notifies progress only when the value changes, so a decrement followed by
			// an increment for the same scan produces two notifications.
			private set
			{
				if ( _NumRetriesQueued != value )
				{
					_NumRetriesQueued = value;
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumRetriesQueued={0:n0}", NumRetriesQueued ), true, true );
					Globals.cProgress.RetryCountChanged();
				}
			}
		}

		/// <summary>
		/// Count of queued folder scans (path ending in "\") with a real date, leaving out Thinning
		/// and ThinningForDelete reasons. It is kept by the same paired increments and decrements
		/// as _NumRetriesQueued.
		/// </summary>
		private static int _NumFolderScansQueued = 0;
		public static int NumFolderScansQueued
		{
			get
			{ return _NumFolderScansQueued; }
			private set
			{
				if ( _NumFolderScansQueued != value )
				{
					_NumFolderScansQueued = value;
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumFolderScansQueued={0:n0}", _NumFolderScansQueued ), true, true );
					Globals.cProgress.UpdateQueuedFolderScans( _NumFolderScansQueued );
				}
			}
		}

		/// <summary>
		/// Read without taking the lock.
		/// </summary>
		public static int NumBusyScans
		{
			get { return s_BusyScans.Count; }
		}

		/// <summary>
		/// Discards all in-memory state and rebuilds it from the QueuedScans rows of the relations
		/// in the current job set. Each row is read in WhenToScan order and run through
		/// AddScanToReadyQueue with AlreadyInDB true, so duplicate rows for a path are merged and
		/// deleted. Parked rows are then released to run now.
		/// </summary>
		internal static void LoadQueuedScansTable()
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".LoadQueuedScansTable", SPIBase.EnterExitTraceLevels.Basic );

				// The lock is released in finally, which also runs on the early exits and rethrows
				// below.
				s_LockQueuedScans.WaitOne();

				s_ReadyScans.Clear();
				s_DelayedScans.Clear();
				s_BusyScans.Clear();
				s_ScansByPath.Clear();
				s_CompletedTrialScanKeys.Clear();

				// Both counters are reset before reloading because AddScanToReadyQueue raises them
				// again for each row it queues.
				NumRetriesQueued = 0;
				NumFolderScansQueued = 0;

				DateTime utcNow = DateTime.UtcNow;
				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					SureSyncEntities EntitiesContext = esw.SureSyncEntities;

					// AsNoTracking returns detached entities. Later changes are written with
					// explicit SQL statements, not through this context.
					List< QueuedScan > ScanList = EntityHelper.ExecuteLinqQuery( () =>
																			EntitiesContext.QueuedScans.AsNoTracking().Where( r => Globals.JobSet.RelationIdList.Contains( r.RelationId ) ).OrderBy( r => r.WhenToScan ).ToList(), "ScanList" );

					// Relations that already have a MustFinish root scan loaded. Because rows
					// arrive in WhenToScan order, any row of such a relation that is due later is
					// deleted. For example, with a root scan at 10:00 and a "\A\" scan at 10:05,
					// the 10:05 row is removed. A "\A\" scan at 09:55 would already be queued and
					// is kept.
					List< int > RootRelIdWithScansQueued = new List< int >();

					foreach ( QueuedScan ScanItem in ScanList )
					{
						if ( RootRelIdWithScansQueued.Contains( ScanItem.RelationId ) )
						{
							if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
								SPIBaseSource.cSPI.cSPILog.InsertMsg( "Deleting: " + ScanItem.ToString(), true, true );
							Globals.cSyncDBAccess.ExecuteSqlCommand( EntitiesContext, "Delete QueuedScans Where QueuedScanId=@P0 ", ScanItem.QueuedScanId );
							continue;
						}

						// Retry counters start again from zero on each load.
						ScanItem.RetryCount = 0;
						ScanItem.OpenRetryCount = 0;
						// An OrigWhenToScan at the safe maximum is set back to the load time, so
						// it holds a real date.
						if ( ScanItem.OrigWhenToScan >= SPIBase.DBDateSafeMax ) ScanItem.OrigWhenToScan = utcNow;

						AddScanToReadyQueue( ScanItem, true, true );
						if ( ScanItem.RelativeScanPath == "\\" && ( ScanItem.Flags & ( int ) QueuedScanFlags.MustFinish ) != 0 ) RootRelIdWithScansQueued.Add( ScanItem.RelationId );
					}

					// The defaults match every relation and every path, so all DBDateSafeMax scans
					// at the tail of the delayed list become ready with WhenToScan set to now.
					ReleaseDelayedScans();

					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumRetriesQueued={0:n0}, NumFolderScansQueued={1:n0}, s_ReadyScans.Count={2:n0}, s_DelayedScans.Count={3:n0}",
							NumRetriesQueued,
							NumFolderScansQueued,
							s_ReadyScans.Count,
							s_DelayedScans.Count ), true, true);
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Moves matching parked scans back into the ready list with WhenToScan set to now and,
		/// when SetScanReason is not Unknown, with that reason. RelationId 0 matches every
		/// relation. A null or empty ScanPathUpper matches every path. Without AllDates, only the
		/// DBDateSafeMax tail of the delayed list is considered.
		/// </summary>
		internal static void ReleaseDelayedScans( int RelationId = 0, string ScanPathUpper = null, SureSyncEnums.ScanReasons SetScanReason = SureSyncEnums.ScanReasons.Unknown, bool ReleaseSubfolders = false, bool AllDates = false )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter(ModuleName + ".ReleaseDelayedScans", SPIBase.EnterExitTraceLevels.Basic);

				s_LockQueuedScans.WaitOne();

				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "RelationId={0:n0}, AllDates={1}, ReleaseSubfolders={2}, SetScanReason={3}, ScanPathUpper={4}",
																				RelationId,
																				AllDates,
																				ReleaseSubfolders,
																				SetScanReason,
																				ScanPathUpper ), true, true );

				DateTime utcNow = DateTime.UtcNow;

				// The walk goes from the tail because DBDateSafeMax scans are appended there. The
				// first scan with a real date ends the walk unless AllDates is set.
				LinkedListNode< QueuedScanWrapper > Node = s_DelayedScans.Last;
				while ( Node != null )
				{
					QueuedScanWrapper ScanWrapper = Node.Value;
					QueuedScan ScanItem = ScanWrapper.ScanEntity;
					if ( !AllDates && ScanItem.WhenToScan != SPIBase.DBDateSafeMax ) break;
					// The node is advanced before any removal, so removing the current node does
					// not break the walk.
					Node = Node.Previous;

					if ( RelationId > 0 && ScanItem.RelationId != RelationId ) continue;

					if ( !string.IsNullOrEmpty( ScanPathUpper ) )
					{
						// A scan matches on an exact path, or, when ReleaseSubfolders is set and
						// ScanPathUpper ends in "\", on any path under it. For example, "\A\"
						// releases "\A\", "\A\B\" and "\A\x.txt". ScanPathUpper is compared as
						// given and is not uppercased here.
						if ( ScanItem.RelativeScanPath != ScanPathUpper && ( !ReleaseSubfolders || !ScanPathUpper.EndsWith( "\\" ) || !ScanItem.RelativeScanPath.StartsWith( ScanPathUpper ) ) )
							continue;
					}

					s_DelayedScans.Remove( ScanWrapper.ListNode );
					ScanWrapper.InDelayedList = false;
					// The path entry must go before AddScanToReadyQueue, which adds a new wrapper
					// under the same key. If the entry were left, UpdateAnyExistingScan would find
					// the old wrapper and the Add would not run.
					s_ScansByPath.Remove( Tuple.Create( ScanItem.RelationId, ScanItem.RelativeScanPath ) );

					// A delayed scan with a real date was still counted while parked, so it is
					// uncounted here, and AddScanToReadyQueue counts it again. DBDateSafeMax scans
					// were never counted.
					if ( ScanItem.WhenToScan != SPIBase.DBDateSafeMax )
					{
						if ( ScanItem.RelativeScanPath.EndsWith( "\\" ) )
						{
							if ( ScanItem.ScanReason != (short)SureSyncEnums.ScanReasons.Thinning &&
									ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
								--NumFolderScansQueued;
						}
						else
							--NumRetriesQueued;
					}

					// The new time is set only on the in-memory entity. AlreadyInDB is false, so a
					// merge with an existing scan leaves this scan's row in place.
					ScanItem.WhenToScan = utcNow;
					if ( SetScanReason != SureSyncEnums.ScanReasons.Unknown ) ScanItem.ScanReason = (short) SetScanReason;
					AddScanToReadyQueue( ScanItem, false, true );
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Returns a busy scan to the delayed list instead of finishing it. The s_ScansByPath entry
		/// stays, so the path remains reserved. The counters are left unchanged, so a scan with a
		/// real date stays counted until it is released or deleted.
		/// </summary>
		internal static void DelayTheScan( QueuedScanWrapper QueuedScanWrapper )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".DelayTheScan", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				QueuedScan ScanItem = QueuedScanWrapper.ScanEntity;

				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( "Delaying: " + ScanItem.ToString(), true, true );

				s_BusyScans.Remove( ScanItem.QueuedScanId );
				QueuedScanWrapper.IsBusy = false;

				// Keeps the layout ReleaseDelayedScans relies on: DBDateSafeMax scans go at the
				// tail and scans with a real date go at the head.
				if ( ScanItem.WhenToScan == SPIBase.DBDateSafeMax )
				{
					QueuedScanWrapper.ListNode = s_DelayedScans.AddLast( QueuedScanWrapper );
					QueuedScanWrapper.InDelayedList = true;
				}
				else
				{
					QueuedScanWrapper.ListNode = s_DelayedScans.AddFirst( QueuedScanWrapper );
					QueuedScanWrapper.InDelayedList = true;
				}

				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
				{
					SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "QueuedScanId={0} added to s_DelayedScans", ScanItem.QueuedScanId ) + Environment.NewLine +
																		string.Format( "    NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans={2:n0}, s_DelayedScans={3:n0}",
																NumFolderScansQueued,
																NumRetriesQueued,
																s_ReadyScans.Count,
																s_DelayedScans.Count ) + Environment.NewLine +
																string.Format( "    NumBusyScans={0:n0}, NextQueuedScanDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}",
																NumBusyScans,
																NextQueuedScanDate().ToLocalTime() ), true, true );
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Drops the busy scan ScanWrapper as a duplicate of the busy scan ExistingScanId. It first
		/// marks the existing scan NeedsRestart in memory and in its row. Only when that UPDATE
		/// changes at least one row is the duplicate removed from the busy map, the path index and
		/// the table, and then the method returns true. It returns false when the existing scan is
		/// not busy or its row was not updated.
		/// </summary>
		internal static bool DeleteDuplicateScan( Guid ExistingScanId, QueuedScanWrapper ScanWrapper )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".DeleteDuplicateScan", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				QueuedScanWrapper ExistingScanWrapper = null;
				if ( !s_BusyScans.TryGetValue( ExistingScanId, out ExistingScanWrapper ) )
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "Existing QueuedScanId={0} was not found in s_BusyScans. ", ExistingScanId ), true, true );
					return false;
				}

				QueuedScan ExistingScan = ExistingScanWrapper.ScanEntity;

				// The flag is set in memory before the UPDATE, so it stays set even when the
				// UPDATE changes no row and false is returned.
				ExistingScan.Flags |= ( int ) QueuedScanFlags.NeedsRestart;  // we have to restart when done so that any scan request during this one is included

				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					SureSyncEntities EntitiesContext = esw.SureSyncEntities;

					if ( Globals.cSyncDBAccess.ExecuteSqlCommand( EntitiesContext, "Update QueuedScans Set Flags=@P0 Where QueuedScanId=@P1 ", ExistingScan.Flags, ExistingScanId ) > 0 )
					{
						if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
							SPIBaseSource.cSPI.cSPILog.InsertMsg( "Deleting: " + ScanWrapper.ScanEntity.ToString(), true, true );

						s_BusyScans.Remove( ScanWrapper.ScanEntity.QueuedScanId );
						ScanWrapper.IsBusy = false;
						s_ScansByPath.Remove( Tuple.Create( ScanWrapper.ScanEntity.RelationId, ScanWrapper.ScanEntity.RelativeScanPath ) );

						Globals.cSyncDBAccess.ExecuteSqlCommand( EntitiesContext, "Delete QueuedScans Where QueuedScanId=@P0 ", ScanWrapper.ScanEntity.QueuedScanId );

						// The same counting rule as AddScanToReadyQueue. A busy scan came from the
						// ready list and so has a real date, which means no DBDateSafeMax check is
						// needed here.
						if ( ScanWrapper.ScanEntity.RelativeScanPath.EndsWith( "\\" ) )
						{
							if ( ScanWrapper.ScanEntity.ScanReason != ( short ) SureSyncEnums.ScanReasons.Thinning &&
									 ScanWrapper.ScanEntity.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
								--NumFolderScansQueued;
						}
						else
							--NumRetriesQueued;

						return true;
					}
					else
						return false;
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Queues one new scan and inserts its row. AddScanToReadyQueue runs first with AlreadyInDB
		/// false, so a scan merged into an existing entry is never inserted. A new folder scan then
		/// removes queued scans under its folder, because it will cover them.
		/// </summary>
		internal static void AddScanToDB( QueuedScan NewQueuedScan )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".AddScanToDB", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				if ( !AddScanToReadyQueue( NewQueuedScan, true, false ) ) return;

				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					esw.SureSyncEntities.QueuedScans.Add( NewQueuedScan );
					Globals.cSyncDBAccess.SaveChanges( esw.SureSyncEntities );
				}

				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
				{
					SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans={2:n0}, s_DelayedScans={3:n0}",
																				NumFolderScansQueued,
																				NumRetriesQueued,
																				s_ReadyScans.Count,
																				s_DelayedScans.Count ) + Environment.NewLine +
															string.Format( "    NumBusyScans={0:n0}, NextQueuedScanDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}",
															NumBusyScans,
															NextQueuedScanDate().ToLocalTime() ), true, true );
					}

				if ( NewQueuedScan.RelativeScanPath.EndsWith( "\\" ) )
				{
					// The folder path also matches the new scan itself, which is why its own
					// QueuedScanId is passed to be skipped.
					DeleteSubfolderScans( NewQueuedScan.RelativeScanPath, NewQueuedScan.RelationId, NewQueuedScan.QueuedScanId );
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// The batch form of AddScanToDB. Each scan is queued or merged, and only the scans that
		/// were queued are inserted in one SaveChanges call. No subfolder scans are removed here.
		/// An empty batch returns before the trace or the lock is taken.
		/// </summary>
		internal static void AddScanBatchToDB( List<QueuedScan> FolderScanBatch )
		{
			if ( FolderScanBatch.Count == 0 ) return;
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".AddScanBatchToDB", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				List<QueuedScan> NewScans = new List<QueuedScan>();

				foreach ( QueuedScan ScanItem in FolderScanBatch )
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( "Adding: " + ScanItem.ToString(), true, true );

					if ( AddScanToReadyQueue( ScanItem, true, false ) )
						NewScans.Add( ScanItem );
				}

				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					esw.SureSyncEntities.QueuedScans.AddRange( NewScans );
					Globals.cSyncDBAccess.SaveChanges( esw.SureSyncEntities );
				}

				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
				{
					SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans={2:n0}, s_DelayedScans={3:n0}",
																				NumFolderScansQueued,
																				NumRetriesQueued,
																				s_ReadyScans.Count,
																				s_DelayedScans.Count ) + Environment.NewLine +
															string.Format( "    NumBusyScans={0:n0}, NextQueuedScanDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}",
															NumBusyScans,
															NextQueuedScanDate().ToLocalTime() ), true, true );
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Removes queued, non-busy scans at or under Subfolder, for one relation when RelId is
		/// above 0 or for every relation otherwise, except IgnoreScanId. They are taken out of the
		/// lists, the path index and the counters, and then their rows are deleted. Exceptions are
		/// reported and not rethrown.
		/// </summary>
		internal static void DeleteSubfolderScans( string Subfolder, int RelId, Guid IgnoreScanId )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".DeleteSubfolderScans", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				// The folder is uppercased and given a trailing "\", so "\Data" becomes "\DATA\".
				// That matches "\DATA\SUB\" and "\DATA\F.TXT" but not "\DATABASE\".
				string ScanPathUpper = Subfolder.ToUpperInvariant();
				if ( !ScanPathUpper.EndsWith( "\\" ) ) ScanPathUpper += "\\";
				List<QueuedScan> ScansToRemove = new List<QueuedScan>();

				// The matching keys are copied with ToList because entries are removed from
				// s_ScansByPath inside the loop.
				foreach ( Tuple< int, string > RelPath in s_ScansByPath.Keys.Where( s => s.Item2.StartsWith( ScanPathUpper ) ).ToList() )
				{
					QueuedScanWrapper ScanWrapper = s_ScansByPath[ RelPath ];
					// Busy scans are skipped and left to finish, so they keep their path entries
					// and rows.
					if ( ScanWrapper.IsBusy ) continue;
					QueuedScan ScanItem = ScanWrapper.ScanEntity;
					if ( RelId > 0 && ScanItem.RelationId != RelId ) continue;
					if ( ScanItem.QueuedScanId == IgnoreScanId ) continue;

					// Only the first 10 removals are logged, so a large folder does not flood the
					// log.
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive && ScansToRemove.Count < 10 )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( "Deleting: " + ScanItem.ToString(), true, true );
					ScansToRemove.Add( ScanItem );

					if ( ScanItem.WhenToScan != SPIBase.DBDateSafeMax )
					{
						if ( ScanItem.RelativeScanPath.EndsWith( "\\" ) )
						{
							if ( ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.Thinning &&
																					ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
								--NumFolderScansQueued;
						}
						else
							--NumRetriesQueued;
					}

					// InDelayedList tells which list owns ListNode. A scan that is not busy and
					// not delayed is in the ready list.
					if ( ScanWrapper.InDelayedList )
						s_DelayedScans.Remove( ScanWrapper.ListNode );
					else
						s_ReadyScans.Remove( ScanWrapper.ListNode );

					s_ScansByPath.Remove(RelPath);
				}

				if ( ScansToRemove.Count <= 0 ) return;

				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					SureSyncEntities EntitiesContext = esw.SureSyncEntities;
					{
						// The deletes are sent in groups of at most 200 ids, each bound to its own
						// @Pn parameter. For example, 450 ids are sent as 200, 200 and 50.
						while (ScansToRemove.Count > 0)
						{
							List<Guid> QueuedScanIdsToRemove = ScansToRemove.Select(s => s.QueuedScanId).Take(200).ToList();
							ScansToRemove.RemoveRange(0, QueuedScanIdsToRemove.Count);

							StringBuilder IDSet = new StringBuilder();

							for ( int i = 0; i < QueuedScanIdsToRemove.Count; ++i )
								IDSet.AppendFormat("@P{0},", i);

							// Drops the trailing comma, so "@P0,@P1," becomes "@P0,@P1". A group
							// always has at least one id here, so the length stays non-negative.
							IDSet.Length -= 1;
							Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, 
								"Delete q from QueuedScans as q " +
									"Where QueuedScanId in (" + IDSet.ToString() + ") ",
								QueuedScanIdsToRemove.Cast<object>().ToArray());
						}
					}
				}

				return;
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				return;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Takes back the busy scan named by CompletedJrnlItem.QID and removes it from the busy
		/// map, the path index and the counters. It then either deletes the row or requeues the
		/// scan. It clears FromQueuedScan when the id is unknown or not busy, in Trial Run or
		/// Preview mode, and when the row is deleted.
		/// </summary>
		internal static void ProcessScanCompleted( FileTaskRequest CompletedJrnlItem )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".ProcessScanCompleted", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				Guid QueuedScanId = CompletedJrnlItem.QID;

				QueuedScanWrapper ScanWrapper = null;
				// The id can be missing if UpdateAnyExistingScan already replaced this busy scan
				// with a new request for the same path, or if DeleteDuplicateScan removed it.
				if ( !s_BusyScans.TryGetValue( QueuedScanId, out ScanWrapper ) )
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "QueuedScanId={0} was not found. ", QueuedScanId ), true, true );
					CompletedJrnlItem.FromQueuedScan = false;
					return;
				}

				if ( !ScanWrapper.IsBusy )
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "QueuedScanId={0} is not busy. ", QueuedScanId ), true, true );
					CompletedJrnlItem.FromQueuedScan = false;
					return;
				}

				s_BusyScans.Remove( QueuedScanId );
				ScanWrapper.IsBusy = false;

				s_ScansByPath.Remove( Tuple.Create( ScanWrapper.ScanEntity.RelationId, ScanWrapper.ScanEntity.RelativeScanPath ) );

				if ( ScanWrapper.ScanEntity.RelativeScanPath.EndsWith( "\\" ) )
				{
					if ( ScanWrapper.ScanEntity.ScanReason != ( short ) SureSyncEnums.ScanReasons.Thinning &&
																			ScanWrapper.ScanEntity.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
						--NumFolderScansQueued;
				}
				else
					--NumRetriesQueued;

				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					SureSyncEntities EntitiesContext = esw.SureSyncEntities;

					// In Trial Run and Preview the row is left in the table. The key is remembered
					// so that AddScanToReadyQueue ignores further requests for it during this run.
					if ( Globals.SyncRunMode == SureSyncEnums.SyncRunModes.TrialRun ||
									Globals.SyncRunMode == SureSyncEnums.SyncRunModes.Preview )
					{
						CompletedJrnlItem.FromQueuedScan = false;
						string ScanKey = ( CompletedJrnlItem.Subfolder + CompletedJrnlItem.PrimaryFileName ).ToUpperInvariant();
						s_CompletedTrialScanKeys.Add(ScanKey);
						return;
					}

					JobItem JobItem = Globals.JobSet[CompletedJrnlItem.IdxRel];
					// The scan is requeued when the task asks for it, when a merge or duplicate
					// set NeedsRestart while it ran, or when not every root path of the relation
					// is valid.
					if ( ( ( int ) CompletedJrnlItem.Flags & ( int ) FileTaskFlags.QueuedScanTriggered ) != 0 ||
							( ScanWrapper.ScanEntity.Flags & ( int ) QueuedScanFlags.NeedsRestart ) != 0 ||
							JobItem.Roots.RootPathDictionary.Count != JobItem.Roots.NumValidPaths )
					{
						// With some roots invalid, the scan is parked with DBDateSafeMax, so
						// AddScanToReadyQueue sends it to the delayed list until
						// ReleaseDelayedScans frees it.
						if ( JobItem.Roots.RootPathDictionary.Count != JobItem.Roots.NumValidPaths )
						{
							ScanWrapper.ScanEntity.WhenToScan = SPIBase.DBDateSafeMax;
						}
						else if ( ( ScanWrapper.ScanEntity.Flags & ( int ) QueuedScanFlags.NeedsRestart ) != 0 )
						{
							// NeedsRestart is cleared and the scan runs again at once.
							// OrigWhenToScan is moved too, so the restart counts as a fresh
							// request.
							ScanWrapper.ScanEntity.Flags &= ~( int ) QueuedScanFlags.NeedsRestart;
							ScanWrapper.ScanEntity.WhenToScan = DateTime.UtcNow;
							ScanWrapper.ScanEntity.OrigWhenToScan = ScanWrapper.ScanEntity.WhenToScan;
						}
						else
							ScanWrapper.ScanEntity.WhenToScan = DateTime.UtcNow.AddSeconds(10);

						if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
							SPIBaseSource.cSPI.cSPILog.InsertMsg( "Updating: " + ScanWrapper.ScanEntity.ToString(), true, true );
						Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext, 
							"Update QueuedScans Set WhenToScan=@P1, OrigWhenToScan=@P2, Flags=@P3 Where QueuedScanId=@P0 ",
							QueuedScanId, ScanWrapper.ScanEntity.WhenToScan, ScanWrapper.ScanEntity.OrigWhenToScan, ScanWrapper.ScanEntity.Flags );
						AddScanToReadyQueue( ScanWrapper.ScanEntity, true, true );

						return;
					}
					else
					{
						// A scan still due within 5 seconds of now is finished and its row
						// deleted. A later WhenToScan, for example one set while the scan ran, is
						// put back in the ready list with its row kept.
						DateTime utcNow = DateTime.UtcNow.AddSeconds( 5 );
						if ( ScanWrapper.ScanEntity.WhenToScan < utcNow )
						{
							if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
								SPIBaseSource.cSPI.cSPILog.InsertMsg( "Deleting: " + ScanWrapper.ScanEntity.ToString(), true, true );
							Globals.cSyncDBAccess.ExecuteSqlCommand( EntitiesContext, "Delete QueuedScans Where QueuedScanId=@P0 ", QueuedScanId );

							CompletedJrnlItem.FromQueuedScan = false;

							if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
								SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans.Count={2:n0}",
									NumFolderScansQueued,
									NumRetriesQueued,
									s_ReadyScans.Count ), true, true );
						}
						else
							AddScanToReadyQueue( ScanWrapper.ScanEntity, true, true );
					}
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				// Runs on every exit, including the early returns, and logs the counters after the
				// change.
				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans={2:n0}, s_DelayedScans={3:n0}",
																					NumFolderScansQueued,
																					NumRetriesQueued,
																					s_ReadyScans.Count,
																					s_DelayedScans.Count ) + Environment.NewLine +
																			string.Format( "    NumBusyScans={0:n0}, NextQueuedScanDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}",
																			NumBusyScans,
																			NextQueuedScanDate().ToLocalTime() ), true, true );
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Logs an event for each queued retry due within the next day, from the ready list and
		/// then the delayed list. Scans without a trigger root path, thinning scans, scans outside
		/// the current relation when filtering, and paths ending in the queue manager's temp folder
		/// name are skipped. Only scans whose trigger root belongs to Globals.CurJobItem are
		/// reported.
		/// </summary>
		public static void ReportRetriesForNextSchedule()
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter(ModuleName + ".ReportRetriesForNextSchedule", SPIBase.EnterExitTraceLevels.Basic);

				s_LockQueuedScans.WaitOne();

				// The cutoff is one day ahead, despite the variable name utcNow.
				DateTime utcNow = DateTime.UtcNow.AddDays(1);

				int RelationId = 0;
				// The filter applies only when the sync object is not a relation and a current job
				// item exists. Otherwise RelationId stays 0 and every relation is included.
				if ( Globals.SyncObjType != SPIEnums.SyncObjectTypes.Relation && Globals.CurJobItem != null )
					RelationId = Globals.CurJobItem.RelationId;

				List< QueuedScan > RetriesToReport = new List<QueuedScan>();

				LinkedListNode< QueuedScanWrapper > ScanNode = s_ReadyScans.First;
				while (ScanNode != null)
				{
					QueuedScan ScanItem = ScanNode.Value.ScanEntity;
					// The ready list is sorted, so the first scan past the cutoff ends this walk.
					if (ScanItem.WhenToScan > utcNow)
						break;
					ScanNode = ScanNode.Next;

					if ( ScanItem.TriggerRootPathId == Guid.Empty ) continue;
					if ( RelationId > 0 && ScanItem.RelationId != RelationId ) continue;
					if ( ScanItem.ScanReason == ( short ) SureSyncEnums.ScanReasons.Thinning ||
							ScanItem.ScanReason == ( short ) SureSyncEnums.ScanReasons.ThinningForDelete ) continue;

					RetriesToReport.Add( ScanItem );
				}

				ScanNode = s_DelayedScans.First;
				while (ScanNode != null)
				{
					QueuedScan ScanItem = ScanNode.Value.ScanEntity;
					// The delayed list is not fully sorted, so this walk stops at the first entry
					// past the cutoff in list order.
					if (ScanItem.WhenToScan > utcNow)
						break;
					ScanNode = ScanNode.Next;

					if ( ScanItem.TriggerRootPathId == Guid.Empty ) continue;
					if ( RelationId > 0 && ScanItem.RelationId != RelationId ) continue;
					if ( ScanItem.ScanReason == ( short ) SureSyncEnums.ScanReasons.Thinning ||
							ScanItem.ScanReason == ( short ) SureSyncEnums.ScanReasons.ThinningForDelete ) continue;

					RetriesToReport.Add( ScanItem );
				}

				foreach ( QueuedScan ScanItem in RetriesToReport )
				{
					RootPathItem RootPathItem = null;
					if ( Globals.CurJobItem != null && Globals.CurJobItem.Roots.RootPathDictionary.TryGetValue( ScanItem.TriggerRootPathId, out RootPathItem ) )
					{
						if ( ScanItem.RelativeScanPath.EndsWith( Globals.cQueueMgr.SureSyncTempFolder ) ) continue;

						string DescribeRetry = Globals.cProgress.DescribeRetry( ScanItem, RootPathItem );
						SPIBase.EventSeverity eventSeverity = SPIBase.EventSeverity.Warning;
						SPIBase.EventCategory eventCategory = Globals.EventCategoryFromScanReason( (SureSyncEnums.ScanReasons) ScanItem.ScanReason );
						// Monitoring categories are logged as Normal, access failures and
						// lock-file locks as HighPriorityWarning, and every other category as the
						// default Warning.
						switch ( eventCategory )
						{
							case SPIBase.EventCategory.MonitoringRootPath:
							case SPIBase.EventCategory.MonitoringRootPathNowActive:
							case SPIBase.EventCategory.MonitoringSubfolder:
							case SPIBase.EventCategory.MonitoringPaused:
								eventSeverity = SPIBase.EventSeverity.Normal;
								break;
							case SPIBase.EventCategory.AccessFailed:
							case SPIBase.EventCategory.LockFileLocked:
								eventSeverity = SPIBase.EventSeverity.HighPriorityWarning;
								break;
						}

						// Report this retry
						Globals.cSyncCommon.LogEvent( eventSeverity, eventCategory, DescribeRetry + SPIBaseSource.SPI_Msg( (int)EnumMessages.EndOfReportForItem ), relPath: RootPathItem.Path + ScanItem.RelativeScanPath, comServiceName: RootPathItem.ComServiceName,
																qualifiedRootPath: ( RootPathItem.QualifiedRootPath( false ) + ScanItem.RelativeScanPath ), relationId: RootPathItem.RelItem.RelationId, rootPathId: RootPathItem.RootPathId );
					}
				}
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Answers whether a scan with a real date and a non-thinning reason is queued for the
		/// exact relation and path in any state, including busy. The path is uppercased before
		/// lookup, which matches the uppercased keys that the other lookups in this file use.
		/// </summary>
		public static bool IsRetryPresent( int RelId, string SubfolderPath )
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".IsRetryPresent", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				QueuedScanWrapper ScanWrapper = null;

				if ( !s_ScansByPath.TryGetValue( Tuple.Create( RelId, SubfolderPath.ToUpperInvariant() ), out ScanWrapper ) ) return false;

				QueuedScan ScanItem = ScanWrapper.ScanEntity;
				return ScanItem.WhenToScan != SPIBase.DBDateSafeMax &&
										ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.Thinning &&
										ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete;
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Reports whether a root ("\") scan is running or waiting in the ready list, for the
		/// current relation when filtering or for any relation otherwise. Parked scans in the
		/// delayed list are not considered.
		/// </summary>
		internal static bool RootScanPendingOrActive()
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".RootScanPendingOrActive", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				int RelationId = 0;
				if ( Globals.SyncObjType != SPIEnums.SyncObjectTypes.Relation && Globals.CurJobItem != null )
					RelationId = Globals.CurJobItem.RelationId;

				foreach ( QueuedScanWrapper ScanWrapper in s_BusyScans.Values )
				{
					QueuedScan ScanItem = ScanWrapper.ScanEntity;
					if ( RelationId > 0 && ScanItem.RelationId != RelationId ) continue;
					if ( ScanItem.RelativeScanPath == "\\" )
					{
						if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
							SPIBaseSource.cSPI.cSPILog.InsertMsg( "Root scan is busy. ", true, true );
						return true;
					}
				}

				LinkedListNode<QueuedScanWrapper> Node = s_ReadyScans.First;
				while ( Node != null )
				{
					QueuedScan ScanItem = Node.Value.ScanEntity;
					Node = Node.Next;
					if ( RelationId > 0 && ScanItem.RelationId != RelationId ) continue;
					if ( ScanItem.RelativeScanPath == "\\" )
					{
						if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
							SPIBaseSource.cSPI.cSPILog.InsertMsg( "Root scan is queued. ", true, true );
						return true;
					}
				}

				return false;
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Pops the head of the ready list, which is the earliest WhenToScan, and marks it busy. It
		/// does not compare that time with now, and it returns null only when the list is empty.
		/// The s_ScansByPath entry is kept, so later requests for the path merge with or replace
		/// this scan.
		/// </summary>
		internal static QueuedScanWrapper GetNextScan()
		{
			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".GetNextScan", SPIBase.EnterExitTraceLevels.Basic );

				s_LockQueuedScans.WaitOne();

				if ( s_ReadyScans.Count == 0 )
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( "GetNextScan: (null)", true, true );
					return null;
				}

				QueuedScanWrapper ScanWrapper = s_ReadyScans.First.Value;
				s_ReadyScans.RemoveFirst();
				// A busy wrapper has no list node. ListNode is assigned again when the scan is put
				// back in a list.
				ScanWrapper.ListNode = null;

				QueuedScan ScanItem = ScanWrapper.ScanEntity;
				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( "GetNextScan: " + ScanItem.ToString(), true, true );

				s_BusyScans.Add(ScanItem.QueuedScanId, ScanWrapper);
				ScanWrapper.IsBusy = true;

				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans={2:n0}, s_DelayedScans={3:n0}",																					NumFolderScansQueued,
																					NumRetriesQueued,
																					s_ReadyScans.Count,
																					s_DelayedScans.Count ) + Environment.NewLine +
																			string.Format( "    NumBusyScans={0:n0}, NextQueuedScanDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}",
																			NumBusyScans,
																			NextQueuedScanDate().ToLocalTime() ), true, true );
				return ScanWrapper;
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				throw;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
				s_LockQueuedScans.ReleaseMutex();
			}
		}

		/// <summary>
		/// Returns the WhenToScan of the head of the ready list, or DBDateSafeMax when the list is
		/// empty. It is called from log lines while the lock is already held.
		/// </summary>
		internal static DateTime NextQueuedScanDate()
		{
			using ( SPIMutexWait MWait = new SPIMutexWait( s_LockQueuedScans ) )
			{
				if ( s_ReadyScans.Count <= 0 ) return SPIBase.DBDateSafeMax;

				return s_ReadyScans.First.Value.ScanEntity.WhenToScan;
			}
		}

		/// <summary>
		/// Keeps the ready queue sorted by WhenToScan, and returns false when the scan is not
		/// queued: it belongs to a completed trial run key, or it was merged into an existing entry
		/// for the same relation and path. When AlreadyInDB is true and the scan is merged, this
		/// method deletes the incoming row itself, so callers must only insert into the database
		/// when it returns true.
		/// </summary>
		private static bool AddScanToReadyQueue( QueuedScan ScanItem, bool FavorEnd, bool AlreadyInDB )
		{
			// The lookup uses RelativeScanPath alone, while ProcessScanCompleted stores Subfolder
			// plus PrimaryFileName.
			if ( s_CompletedTrialScanKeys.Contains(ScanItem.RelativeScanPath) )
			{
				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( "Ignoring scan already completed for a Trial Run or Preview.", true, true );
				return false;
			}

			if ( UpdateAnyExistingScan( ScanItem ) )
			{
				if ( AlreadyInDB )
				{
					using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
					{
						Globals.cSyncDBAccess.ExecuteSqlCommand( esw.SureSyncEntities, "Delete QueuedScans Where QueuedScanId=@P0 ", ScanItem.QueuedScanId );
					}
				}
				return false;
			}

			// A new wrapper is created each time, so callers that requeue an existing entity must
			// already have removed its old path entry.
			QueuedScanWrapper ScanWrapper = new QueuedScanWrapper();
			ScanWrapper.ScanEntity = ScanItem;
			// Dictionary.Add throws if the key exists, so this relies on UpdateAnyExistingScan
			// having returned false, which means no entry was found or the old one was removed.
			s_ScansByPath.Add(Tuple.Create(ScanWrapper.ScanEntity.RelationId, ScanWrapper.ScanEntity.RelativeScanPath), ScanWrapper);

			string ScanListName = "s_ReadyScans";

			if ( ScanItem.WhenToScan == SPIBase.DBDateSafeMax )
			{
				ScanWrapper.ListNode = s_DelayedScans.AddLast( ScanWrapper );
				ScanWrapper.InDelayedList = true;
				ScanListName = "s_DelayedScans";
			}
			else
			{
				if ( ScanItem.RelativeScanPath.EndsWith( "\\" ) )
				{
					if ( ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.Thinning &&
																		ScanItem.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
						++NumFolderScansQueued;
				}
				else
					++NumRetriesQueued;

				// Note: It is important to favor the end for any scans where the date could be the same, and the scan will always need to be run.
				// If you favor the begin, and if many other scans are currently sorted there, you could wind up with this scan at the very end.
				if ( FavorEnd )
				{
					// Walks back from the tail and inserts after the last scan whose time is not
					// later. For ready times 10, 20, 20 and 30, a new 20 lands after the second
					// 20.
					LinkedListNode<QueuedScanWrapper> InsertAfterNode = s_ReadyScans.Last;
					while (InsertAfterNode != null)
					{
						QueuedScanWrapper FoundInsertAfterWrapper = InsertAfterNode.Value;
						if (ScanItem.WhenToScan >= FoundInsertAfterWrapper.ScanEntity.WhenToScan)
						{
							ScanWrapper.ListNode = s_ReadyScans.AddAfter(InsertAfterNode, ScanWrapper);
							break;
						}

						InsertAfterNode = InsertAfterNode.Previous;
					}
					if (InsertAfterNode == null)
						ScanWrapper.ListNode = s_ReadyScans.AddFirst(ScanWrapper);
				}
				else
				{
					// Walks forward and inserts before the first scan with a later time. For 10,
					// 20, 20 and 30, a new 20 also lands after the second 20, just before 30.
					LinkedListNode<QueuedScanWrapper> InsertBeforeNode = s_ReadyScans.First;
					while (InsertBeforeNode != null)
					{
						QueuedScanWrapper FoundInsertBeforeWrapper = InsertBeforeNode.Value;
						if (ScanItem.WhenToScan < FoundInsertBeforeWrapper.ScanEntity.WhenToScan)
						{
							ScanWrapper.ListNode = s_ReadyScans.AddBefore(InsertBeforeNode, ScanWrapper);
							break;
						}

						InsertBeforeNode = InsertBeforeNode.Next;
					}
					if (InsertBeforeNode == null)
						ScanWrapper.ListNode = s_ReadyScans.AddLast(ScanWrapper);
				}
			}

			if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
				SPIBaseSource.cSPI.cSPILog.InsertMsg( string.Format( "Added to {0}: ", ScanListName ) + ScanItem.ToString() + Environment.NewLine +
																Environment.NewLine +
																string.Format( "    NumFolderScansQueued={0:n0}, NumRetriesQueued={1:n0}, s_ReadyScans={2:n0}, s_DelayedScans={3:n0}",
																NumFolderScansQueued,
																NumRetriesQueued,
																s_ReadyScans.Count,
																s_DelayedScans.Count ) + Environment.NewLine +
																string.Format( "    NumBusyScans={0:n0}, NextQueuedScanDate.ToLocalTime={1:yyyy-MM-dd HH:mm:ss}",
																NumBusyScans,
																NextQueuedScanDate().ToLocalTime() ), true, true );
			return true;
		}

		/// <summary>
		/// Returns up to 10 file-level scans (paths not ending in "\") due within the next 5
		/// minutes, taken from the head of the ready list and then, if fewer than 10 were found,
		/// from the head of the delayed list. Each walk is limited to the ready list's count,
		/// capped at 20. The list holds the queued QueuedScan objects themselves.
		/// </summary>
		public static List< QueuedScan > GetTopRetries()
		{
			List< QueuedScan > RetriesList = new List<QueuedScan>();

			// NumRetriesQueued is read before the lock is taken. When it is 0 an empty list is
			// returned without locking.
			if ( NumRetriesQueued > 0 )
			{
				using ( SPIMutexWait MWait = new SPIMutexWait( s_LockQueuedScans ) )
				{
					DateTime dtMaxDate = DateTime.UtcNow.AddMinutes(5);

					int MaxScansToXmit = s_ReadyScans.Count;
					if ( MaxScansToXmit > 20 ) MaxScansToXmit = 20;

					LinkedListNode<QueuedScanWrapper> Node = s_ReadyScans.First;
					for ( int i = 0; i < MaxScansToXmit; ++i )
					{
						if ( Node == null ) break;
						QueuedScan ScanItem = Node.Value.ScanEntity;
						if ( ScanItem.WhenToScan > dtMaxDate ) break;
						if ( !ScanItem.RelativeScanPath.EndsWith( "\\" ) )
						{
							RetriesList.Add( ScanItem );
							if ( RetriesList.Count >= 10 ) break;
						}
						Node = Node.Next;
					}

					if ( RetriesList.Count < 10 )
					{
						Node = s_DelayedScans.First;
						for ( int i = 0; i < MaxScansToXmit; ++i )
						{
							if ( Node == null ) break;
							QueuedScan ScanItem = Node.Value.ScanEntity;
							if ( ScanItem.WhenToScan > dtMaxDate ) break;
							if ( !ScanItem.RelativeScanPath.EndsWith( "\\" ) )
							{
								RetriesList.Add( ScanItem );
								if ( RetriesList.Count >= 10 ) break;
							}
							Node = Node.Next;
						}
					}
				}
			}

			return RetriesList;
		}
		
		/// <summary>
		/// Merges a new scan into an existing one of the same relation with the same
		/// RelativeScanPath. Returning true means the new scan was absorbed and must not be queued.
		/// Returning false means either no scan exists for the path, or a delayed or busy one was
		/// dropped so that the new scan replaces it.
		/// </summary>
		private static bool UpdateAnyExistingScan( QueuedScan NewQueuedScan )
		{
			// The key is the relation and the path as stored on the new scan, with no uppercasing
			// here.
			QueuedScanWrapper ScanWrapper = null;
			if ( !s_ScansByPath.TryGetValue(Tuple.Create(NewQueuedScan.RelationId, NewQueuedScan.RelativeScanPath), out ScanWrapper) ) return false;

			QueuedScan FoundQueuedScan = ScanWrapper.ScanEntity;
			if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
				SPIBaseSource.cSPI.cSPILog.InsertMsg("Attempting to add duplicate scan: " + Environment.NewLine +
					NewQueuedScan.ToString() + Environment.NewLine +
					string.Format("Found existing scan: InDelayedList={0}, IsBusy={1}",
						ScanWrapper.InDelayedList,
						ScanWrapper.IsBusy) +
					FoundQueuedScan.ToString(), true, true);

			// A delayed or busy scan with the same path is dropped in favor of the new one. Its
			// list node or busy entry, its path entry, its count and its row are all removed. A
			// busy scan removed this way is not found by ProcessScanCompleted when it finishes.
			if ( ScanWrapper.InDelayedList || ScanWrapper.IsBusy )
			{
				if (ScanWrapper.InDelayedList)
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( "Deleting the existing scan that was found in the delay queue. ", true, true );

					s_DelayedScans.Remove(ScanWrapper.ListNode);
					ScanWrapper.ListNode = null;
					ScanWrapper.InDelayedList = false;
				}
				else
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg( "Deleting the existing scan that was found in the busy queue. ", true, true );

					s_BusyScans.Remove( FoundQueuedScan.QueuedScanId );
					ScanWrapper.IsBusy = false;
				}

				s_ScansByPath.Remove( Tuple.Create( NewQueuedScan.RelationId, NewQueuedScan.RelativeScanPath ) );

				if ( FoundQueuedScan.WhenToScan != SPIBase.DBDateSafeMax )
				{
					if ( FoundQueuedScan.RelativeScanPath.EndsWith( "\\" ) )
					{
						if ( FoundQueuedScan.ScanReason != ( short ) SureSyncEnums.ScanReasons.Thinning &&
																				FoundQueuedScan.ScanReason != ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
							--NumFolderScansQueued;
					}
					else
						--NumRetriesQueued;
				}

				using ( SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper( System.Data.IsolationLevel.ReadCommitted ) )
				{
					SureSyncEntities EntitiesContext = esw.SureSyncEntities;
					Globals.cSyncDBAccess.ExecuteSqlCommand(EntitiesContext,
						"Delete QueuedScans Where QueuedScanId=@P0 ", FoundQueuedScan.QueuedScanId);
				}

				return false;
			}

			// From here on the existing scan is in the ready list. A thinning request whose reason
			// differs from the queued scan's reason is dropped unchanged.
			if ( NewQueuedScan.ScanReason == (short) SureSyncEnums.ScanReasons.Thinning ||
								NewQueuedScan.ScanReason == ( short ) SureSyncEnums.ScanReasons.ThinningForDelete )
			{
				if ( NewQueuedScan.ScanReason != FoundQueuedScan.ScanReason )
				{
					if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
						SPIBaseSource.cSPI.cSPILog.InsertMsg("Ignoring thinning scan request. ", true, true);
					return true;
				}
			}

			// A request to park is absorbed by a scan already due, which keeps its date.
			if ( NewQueuedScan.WhenToScan == SPIBase.DBDateSafeMax )
			{
				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg("Ignoring max date scan request. ", true, true);
				return true;
			}

			bool UpdateDB = false;

			// The existing scan adopts the new time and reason when the new time is within 5
			// minutes of now or earlier than its own. With the existing scan at now+30min, a
			// request for now+10min moves it to now+10min. A request for now+1h leaves it
			// unchanged.
			if ( NewQueuedScan.WhenToScan < DateTime.UtcNow.AddMinutes(5) || NewQueuedScan.WhenToScan < FoundQueuedScan.WhenToScan )
			{
				FoundQueuedScan.WhenToScan = NewQueuedScan.WhenToScan;
				FoundQueuedScan.OrigWhenToScan = NewQueuedScan.WhenToScan;
				FoundQueuedScan.ScanReason = NewQueuedScan.ScanReason;
				UpdateDB = true;
				// Changing WhenToScan breaks the sort order, so the node is moved to its new place
				// straight away.
				RepositionReadyScan( ScanWrapper );
			}

			if ( NewQueuedScan.WhenToScan == SPIBase.DBDateSafeMax )
			{
				FoundQueuedScan.WhenToScan = NewQueuedScan.WhenToScan;
				FoundQueuedScan.ScanReason = NewQueuedScan.ScanReason;
				UpdateDB = true;
			}

			// Ensure scan is rerun if the current has already FS-Compared everything but matches are expected
			int CalcFlags = FoundQueuedScan.Flags | NewQueuedScan.Flags;
			// If the queue manager reports this scan's id as in use, the merged request could miss
			// that run, so NeedsRestart makes ProcessScanCompleted run the scan again.
			if ( Globals.cQueueMgr.QIDInUse( FoundQueuedScan.QueuedScanId ) ) CalcFlags |= ( int ) QueuedScanFlags.NeedsRestart;
			// CalcFlags, including any NeedsRestart from the line above, is only written back when
			// it differs from the stored flags.
			if ( CalcFlags != FoundQueuedScan.Flags )
			{
				FoundQueuedScan.Flags = CalcFlags;
				UpdateDB = true;
			}

			// For file-level scans the latest request's reason replaces the stored reason even
			// when the time was not adopted.
			if ( NewQueuedScan.ScanReason != FoundQueuedScan.ScanReason && !NewQueuedScan.RelativeScanPath.EndsWith( "\\" ) )  // not sure why we care about scanreasons here
			{
				FoundQueuedScan.ScanReason = NewQueuedScan.ScanReason;
				UpdateDB = true;
			}

			// Retry counters keep the higher of the two values.
			if ( NewQueuedScan.RetryCount > FoundQueuedScan.RetryCount )
			{
				FoundQueuedScan.RetryCount = NewQueuedScan.RetryCount;
				UpdateDB = true;
			}

			if ( NewQueuedScan.OpenRetryCount > FoundQueuedScan.OpenRetryCount )
			{
				FoundQueuedScan.OpenRetryCount = NewQueuedScan.OpenRetryCount;
				UpdateDB = true;
			}

			// One UPDATE writes all tracked columns whenever any of them changed.
			if ( UpdateDB )
			{
				if ( SPIBaseSource.cSPI.cSPILog.LogIsActive )
					SPIBaseSource.cSPI.cSPILog.InsertMsg( "Updating: " + FoundQueuedScan.ToString(), true, true );

				using (SureSyncEntitiesWrapper esw = Globals.cSyncDBAccess.CreateSureSyncEntitiesWrapper(System.Data.IsolationLevel.ReadCommitted))
				{
					Globals.cSyncDBAccess.ExecuteSqlCommand(esw.SureSyncEntities,
						"Update QueuedScans Set WhenToScan=@P1, OrigWhenToScan=@P2, ScanReason=@P3, RetryCount=@P4, OpenRetryCount=@P5, Flags=@P6 Where QueuedScanId=@P0 ",
						FoundQueuedScan.QueuedScanId, FoundQueuedScan.WhenToScan, FoundQueuedScan.OrigWhenToScan, FoundQueuedScan.ScanReason, FoundQueuedScan.RetryCount, FoundQueuedScan.OpenRetryCount, FoundQueuedScan.Flags);
				}
			}

			// Found a duplcate scan
			return true;
		}

		/// <summary>
		/// Moves a ready-list node after a change to its WhenToScan. It walks back from the tail
		/// past later scans and reinserts after the last scan whose time is not later, or at the
		/// head if there is none. The wrapper must be in the ready list, which
		/// UpdateAnyExistingScan guarantees by returning early for delayed and busy scans.
		/// </summary>
		private static void RepositionReadyScan( QueuedScanWrapper ScanWrapper )
		{
			s_ReadyScans.Remove( ScanWrapper.ListNode );
			LinkedListNode<QueuedScanWrapper> InsertAfterNode = s_ReadyScans.Last;
			while ( InsertAfterNode != null && ScanWrapper.ScanEntity.WhenToScan < InsertAfterNode.Value.ScanEntity.WhenToScan )
				InsertAfterNode = InsertAfterNode.Previous;
			if ( InsertAfterNode == null )
				ScanWrapper.ListNode = s_ReadyScans.AddFirst( ScanWrapper );
			else
				ScanWrapper.ListNode = s_ReadyScans.AddAfter( InsertAfterNode, ScanWrapper );
		}

		/// <summary>
		/// Writes every busy, ready and delayed scan to the log in one message, followed by the
		/// queue manager's own listing. It does nothing when logging is off and reports exceptions
		/// without rethrowing.
		/// </summary>
		internal static void TraceAllPendingAndActiveScans()
		{
			if ( !SPIBaseSource.cSPI.cSPILog.LogIsActive ) return;

			int nTrace = 0;
			try
			{
				nTrace = SPIBaseSource.cSPI.SPIEnter( ModuleName + ".TraceAllPendingAndActiveScans", SPIBase.EnterExitTraceLevels.Basic );

				using ( SPIMutexWait MWait = new SPIMutexWait( s_LockQueuedScans ) )
				{
					StringBuilder ScansMsg = new StringBuilder( 4096 );

					ScansMsg.AppendFormat( "NumBusyScans={0:n0} ", NumBusyScans );
					foreach ( QueuedScanWrapper ScanWrapper in s_BusyScans.Values )
					{
						ScansMsg.Append( Environment.NewLine );
						ScansMsg.Append( "Busy Scan: " );
						ScansMsg.Append( ScanWrapper.ScanEntity.ToString() );
					}

					ScansMsg.Append( Environment.NewLine );
					ScansMsg.AppendFormat( "s_ReadyScans.Count={0:n0} ", s_ReadyScans.Count );
					foreach ( QueuedScanWrapper ScanWrapper in s_ReadyScans )
					{
						ScansMsg.Append( Environment.NewLine );
						ScansMsg.Append( "Ready Scan: " );
						ScansMsg.Append( ScanWrapper.ScanEntity.ToString() );
					}

					ScansMsg.Append( Environment.NewLine );
					ScansMsg.AppendFormat( "s_DelayedScans.Count={0:n0} ", s_DelayedScans.Count );
					foreach ( QueuedScanWrapper ScanWrapper in s_DelayedScans )
					{
						ScansMsg.Append( Environment.NewLine );
						ScansMsg.Append( "Delayed Scan: " );
						ScansMsg.Append( ScanWrapper.ScanEntity.ToString() );
					}

					SPIBaseSource.cSPI.cSPILog.InsertMsg( ScansMsg.ToString(), true, true );
				}

				// This call is made after the lock has been released.
				SPIBaseSource.cSPI.cSPILog.InsertMsg( Globals.cQueueMgr.DisplayAllQueued(), true, true );
			}
			catch ( Exception Exc )
			{
				SPIBaseSource.SPI_AssertErrAttach( Exc );
				return;
			}
			finally
			{
				SPIBaseSource.cSPI.SPIExit( nTrace );
			}
		}

		/// <summary>
		/// The in-memory holder for one queued scan and its place in the schedule. InDelayedList
		/// and IsBusy say which collection holds it, and neither is set while it is in the ready
		/// list.
		/// </summary>
		internal class QueuedScanWrapper
		{
			public QueuedScan ScanEntity { get; set; }
			public bool InDelayedList { get; set; }
			public bool IsBusy { get; set; }
			/// <summary>
			/// The node in s_ReadyScans or s_DelayedScans that holds this wrapper, used to remove
			/// it directly without a search. It is set to null while the scan is busy.
			/// </summary>
			public LinkedListNode<QueuedScanWrapper> ListNode { get;set; }
		}
	}
}
