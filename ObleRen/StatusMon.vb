' Maintains a live view of job and group status gathered from scheduler and agent services for a
' WPF Dispatcher-bound UI. It creates one or more ComServiceSet connections, subscribes to them,
' and turns incoming status packages and object-change records into JobStatusItem rows. The rows
' live in three linked structures: a case-insensitive key dictionary, a flat list of non-group
' jobs, and a tree of groups and jobs; most update methods re-post themselves to the Dispatcher
' thread before touching them. A three-minute timer, restarted after each poll, drives
' AskSchedulersForJobsStatus, which reconnects services, tracks offline ones under a named mutex
' and publishes their names through StatusErrorMessages, while the license state decides whether
' packages are shown at all.
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Security.Principal
Imports DorleTra
Imports PelneVex
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports System.Reflection
Imports MELRADEXFileIOShared
Imports System.IO
Imports MELRADEXLicenseLib4

''' <summary>
''' Within this class OnPropertyChanged is called only by the StatusErrorMessages setter; the
''' license properties and the service-set properties change without raising PropertyChanged.
''' Dispose stops the polling timer and disposes every service set.
''' </summary>
Public Class StatusMon : Implements INotifyPropertyChanged, IDisposable


    Private Const ModuleName As String = "StatusMon"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public, so callers can raise PropertyChanged for any name. The event is raised synchronously
    ''' on whichever thread calls this, and for StatusErrorMessages that can be a thread-pool task
    ''' started by the connection or timer handlers.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Poll interval of 3 * 60 * 1000 = 180,000 ms, three minutes. The timer is created disabled
    ''' and is started only in the Finally of AskSchedulersForJobsStatus, so polling begins after
    ''' the first explicit poll. Because the Elapsed handler stops it, the next timer poll is due
    ''' three minutes after a poll finishes rather than on a fixed beat.
    ''' </summary>
    Private WithEvents m_Timer As New System.Timers.Timer(3 * 60 * 1000)

    'This Event doesn't need to be surrounded with SyncLock as there is
    'no need to update the UI for Column changes every time a new status comes in.
    Public Event StatusItemChanged(ByVal StatusItem As JobStatusItem)

    ''' <summary>
    ''' Raised for CollectionChanged on both JobStatusItems and JobStatusRootTreeItems with the
    ''' original event args but without a reference to the collection that changed.
    ''' </summary>
    Public Event StatusItemListChanged(ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    Public Event StatusListSorted()

    ''' <summary>
    ''' Flat list of job rows only: InsertNewStatusRow never adds group items here, so group rows
    ''' exist only in the key dictionary and the tree. Every change to this list happens under
    ''' SyncLock JobStatusItems, and the same object is the lock for the dictionary and tree updates
    ''' in InsertNewStatusRow and RemoveStatusItem.
    ''' </summary>
    Public WithEvents JobStatusItems As New ObservableCollection(Of JobStatusItem)
    ''' <summary>
    ''' Top level of the status tree. Items whose DesktopFolderId is 0 and DesktopFolderIdGuid is
    ''' empty go here, and all others hang under a group's Children. Items reach the tree only
    ''' through m_WaitingForParentGroups, which InsertNewStatusRow fills only when cMELRADEX.IsMFT
    ''' is set.
    ''' </summary>
    Public WithEvents JobStatusRootTreeItems As New ObservableCollection(Of JobStatusItem)
    ''' <summary>
    ''' A HashSet, so repeated Add calls for an item already present on successive polls leave a
    ''' single entry and one name in the offline message. Adds, removes and enumeration all happen
    ''' while m_LockAskSched is held.
    ''' </summary>
    Private m_OfflineSchedulerList As New HashSet(Of ComServiceItem) ' Collection holds list of schedulers without status
    ''' <summary>
    ''' Named traced mutex that serializes AskSchedulersForJobsStatus, UpdateOfflineList and the
    ''' ConnectionLost task, so the offline list is read and changed by one of them at a time.
    ''' </summary>
    Private m_LockAskSched As New DorleTra.MELRADEXMutexTraced("LockAskSched")

    Private _StatusErrorMessages As String = ""
    ' Contains list of offline schedulers
    Public Property StatusErrorMessages As String
        Get
            Return _StatusErrorMessages
        End Get
        Set(value As String)
            ' Assigning an equal string does nothing, so PropertyChanged and the log line are
            ' produced only when the offline text actually changes; a poll that finds the same
            ' offline services stays quiet.
            If value <> _StatusErrorMessages Then
                _StatusErrorMessages = value
                OnPropertyChanged("StatusErrorMessages")
                If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StatusErrorMessages={0}", _StatusErrorMessages), True, True)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Filled by LoadLicenses through the auto-property backing fields. When LoadLicenses never
    ''' runs (product categories other than SureSyncMFT) or fails early, the properties keep their
    ''' defaults, and a LicensedOrgId of 0 turns off the expiry gate in ProcessStatusPackages.
    ''' </summary>
    Public ReadOnly Property LicensedOrgId As Integer
    Public ReadOnly Property LicensedOrgName As String
    Public ReadOnly Property LicenseExpirationDate As DateTime


    Private Class StatusPackageWrapper
        Public ComServiceId As Guid
        Public Pkg As StatusPackage
    End Class


    ''' <summary>
    ''' Index from job or group key to its JobStatusItem, with an initial capacity of 256. It
    ''' compares with OrdinalIgnoreCase, so keys that differ only in letter case name the same row.
    ''' InsertNewStatusRow uses it to reject duplicates, and RemoveStatusItem and ProcessGroupChange
    ''' use it to find the row to change.
    ''' </summary>
    Private m_JobStatusByKey As New Dictionary(Of String, JobStatusItem)(256, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Items inserted in MFT mode whose parent group is not yet in the tree. AddItemsToStatusTree
    ''' retries them after every insertion, so a job that arrives before its group is placed once
    ''' the group arrives.
    ''' </summary>
    Private m_WaitingForParentGroups As New List(Of JobStatusItem)
    ''' <summary>
    ''' Earliest UTC time at which ProcessStatusPackages may start another LicenseCheck while the
    ''' license is expired. It starts as DateTime.MinValue, so the first expired batch triggers a
    ''' check at once.
    ''' </summary>
    Private m_NextLicenseCheck As DateTime


    ''' <summary>
    ''' Public and not set in this class. When it is set, methods that touch the collections re-post
    ''' themselves with BeginInvoke if they are called on another thread. When it is Nothing, they
    ''' run directly on the calling thread.
    ''' </summary>
    Public Dispatcher As System.Windows.Threading.Dispatcher

    ''' <summary>
    ''' The first set added. AddServerSet assigns it only while it is still Nothing, and the
    ''' constructor that takes a MELRADEXComConfig assigns it directly.
    ''' </summary>
    Private m_ServiceSet As MELRADEXComServiceSetLib.ComServiceSet

	Public ReadOnly Property ServiceSet() As MELRADEXComServiceSetLib.ComServiceSet
		Get
			Return m_ServiceSet
		End Get
	End Property
	''' <summary>
	''' Returns the live list rather than a copy, so changes made through it are seen by every
	''' lookup that walks ServiceSets.
	''' </summary>
	Public ReadOnly Property ServiceSets() As List(Of MELRADEXComServiceSetLib.ComServiceSet)
		Get
			Return m_ServiceSets
		End Get
	End Property
	Private WithEvents m_ServiceSets As New List(Of ComServiceSet)

	'Constructor to receive MELRADEX Framework initialization object
	''' <summary>
	''' Constructor to receive MELRADEX Framework initialization object
	''' </summary>
	''' <param name="clsMELRADEX"></param>
	Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon)

        ' cMELRADEX is a Shared field, so every constructor replaces it for all instances.
        DorleTra.MELRADEXCommon.cMELRADEX = clsMELRADEX
        Dim iMethodNdx As Integer
        Try
            ' Each traced method pushes its name and pops the returned index in Finally, so the
            ' trace stack stays balanced even when the body throws.
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", MELRADEXCommon.TraceFilters.TraceFilterDefault)

            DorleTra.MELRADEXCommon.cMELRADEX.TraceDLLVersion()

			' Any category other than SureSyncMFT gets a single set for the running product. For
			' SureSyncMFT, one set is added for each product whose configuration file exists, so
			' zero, one or two sets can result, and then licenses are loaded.
			If DorleTra.MELRADEXCommon.cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.SureSyncMFT Then
				AddServerSet(DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ProductId)
			Else

				Dim strDir = DorleTra.MELRADEXCommon.cMELRADEX.SharedDataFolderForProductVersion

				' The file name comes from the enum member name:
				' ProductIds.SchedulingService.ToString() gives "SchedulingService", so the test
				' is for ConfigSchedulingService.xml appended directly to
				' SharedDataFolderForProductVersion.
				If IO.File.Exists(strDir & String.Format("Config{0}.xml", MELRADEXCommon.ProductIds.SchedulingService.ToString())) Then
					AddServerSet(MELRADEXCommon.ProductIds.SchedulingService)
				End If

				If IO.File.Exists(strDir & String.Format("Config{0}.xml", MELRADEXCommon.ProductIds.MFTHubService.ToString())) Then
					AddServerSet(MELRADEXCommon.ProductIds.MFTHubService)
				End If
				If DorleTra.MELRADEXCommon.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncMFT Then
					LoadLicenses()
				End If
			End If


		Catch ex As Exception
            ' Construction failures are attached to the error log and rethrown, so this
            ' constructor either completes or throws; it never returns a partly built StatusMon.
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Sub


	' This constructor will be used when reading config from Local configuration folder
	''' <summary>
	''' This constructor will be used when reading config from Local configuration folder
	''' </summary>
	''' <param name="clsMELRADEX">The SureSync configuration object</param>
	''' <param name="clsMELRADEXComConfig">The SureSync service configuration object</param>
	Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon, ByVal clsMELRADEXComConfig As MELRADEXComConfigLib.MELRADEXComConfig)

        DorleTra.MELRADEXCommon.cMELRADEX = clsMELRADEX
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", MELRADEXCommon.TraceFilters.TraceFilterDefault)

            DorleTra.MELRADEXCommon.cMELRADEX.TraceDLLVersion()

            ' Builds the single set from the caller's configuration object instead of creating one
            ' per product id. It does not call InitServiceConfig2 on it, unlike AddServerSet.
            m_ServiceSet = New ComServiceSet(DorleTra.MELRADEXCommon.cMELRADEX, clsMELRADEXComConfig)
			m_ServiceSets.Add(m_ServiceSet)
            If DorleTra.MELRADEXCommon.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncMFT Then
                LoadLicenses()
            End If
        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Sub

	''' <summary>
	''' Adds connection parameters to a specific Hub
	''' </summary>
	''' <param name="clsMELRADEX">The SureSync configuration object</param>
	''' <param name="ProductIds">The Product Id of the Configuration that we want to add connection parameters for</param>
	Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon, ByVal ProductIds As List(Of MELRADEXCommon.ProductIds))

		DorleTra.MELRADEXCommon.cMELRADEX = clsMELRADEX
		Dim iMethodNdx As Integer
		Try
			iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", MELRADEXCommon.TraceFilters.TraceFilterDefault)

			DorleTra.MELRADEXCommon.cMELRADEX.TraceDLLVersion()

			' Sets are added in list order, so the first product id becomes ServiceSet. An empty
			' list leaves ServiceSet as Nothing and ServiceSets empty.
			For Each prodid In ProductIds
				Me.AddServerSet(prodid)
			Next
			If DorleTra.MELRADEXCommon.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSyncMFT Then
				LoadLicenses()
			End If
		Catch ex As Exception
			DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
			Throw
		Finally
			DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
		End Try
	End Sub


    ''' <summary>
    ''' Adds connection parameters to a specific Hub
    ''' </summary>
    ''' <param name="ProductId">The Product Id of the Configuration that we want to add connection parameters for</param>
    Public Function AddServerSet(ProductId As DorleTra.MELRADEXCommon.ProductIds) As ComServiceSet
        Dim iMethodNdx As Integer
        Dim currentServerSet As ComServiceSet = Nothing
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddServerSet", MELRADEXCommon.TraceFilters.TraceFilterDefault)

            ' ForLocalConfigUtility is True only when the running program id is
            ' MELRADEX_PROGID_CFG or MELRADEX_PROGID_SSG.
            Dim CurrentServerConfig As MELRADEXComConfigLib.MELRADEXComConfig = New MELRADEXComConfigLib.MELRADEXComConfig(DorleTra.MELRADEXCommon.cMELRADEX, ProductId) With {
                                                                    .ForLocalConfigUtility = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_CFG OrElse DorleTra.MELRADEXCommon.cMELRADEX.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSG}
            CurrentServerConfig.InitServiceConfig2(False, True)

            currentServerSet = New ComServiceSet(DorleTra.MELRADEXCommon.cMELRADEX, CurrentServerConfig)
            m_ServiceSets.Add(currentServerSet)
            ' The first successful call fixes ServiceSet; later calls only append to ServiceSets.
            If m_ServiceSet Is Nothing Then
                m_ServiceSet = currentServerSet
            End If

            ' Handlers are attached only here. The constructor taking a MELRADEXComConfig adds its
            ' set without them, so that set's events do not reach these handlers.
            AddHandler currentServerSet.StatusPackages, AddressOf m_ServiceSet_StatusPackages
            AddHandler currentServerSet.ConnectionLost, AddressOf m_ServiceSet_ConnectionLost
            AddHandler currentServerSet.ConnectionRecovered, AddressOf m_ServiceSet_ConnectionRecovered
            AddHandler currentServerSet.StatusObjectChange, AddressOf m_ServiceSet_StatusObjectChange
        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try

        ' Reached only on success, because every exception is rethrown from the Catch, so callers
        ' never get Nothing back.
        Return currentServerSet
    End Function

    ''' <summary>
    ''' Marks a lost service as offline and refreshes the offline text. The job rows are not changed
    ''' here; RemoveDisconnectedSchedulers does that when it is called.
    ''' </summary>
    Private Sub m_ServiceSet_ConnectionLost(ByVal ServiceItem As ComServiceItem, ByVal exMELRADEX As MELRADEXException, ByVal ServiceName As String)
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_ConnectionLost", MELRADEXCommon.TraceFilters.TraceFilterDefault)
			DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Lost connection to {0} on {1}. ", ServiceName, ServiceItem.DisplayName) & vbCrLf & If(exMELRADEX Is Nothing, "", MELRADEXException.MELRADEX_ExceptionMessage(exMELRADEX)), True, True)
			' The offline bookkeeping runs on a thread-pool task, so the service's event thread
			' returns without waiting for m_LockAskSched. A running poll can hold that lock across
			' all of its network requests.
			Task.Factory.StartNew(
                Sub()
                    Using New DorleTra.MELRADEXMutexWait(m_LockAskSched)
                        m_OfflineSchedulerList.Add(ServiceItem)
                    End Using
                    ' UpdateOfflineList takes m_LockAskSched itself, so it is called after the
                    ' Using block has released the lock. The lost service appears in the text only
                    ' if its item has a scheduler.
                    Me.UpdateOfflineList()
                End Sub)

		Catch ex As Exception
			DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
		Finally
			DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
		End Try
	End Sub

	' this is part of recovering after a lost connection
	Private Sub m_ServiceSet_ConnectionRecovered(ByVal ServiceItem As ComServiceItem, ByVal ServiceName As String)
		Dim iMethodNdx As Integer
		Try
			iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_ConnectionRecovered", MELRADEXCommon.TraceFilters.TraceFilterDefault)
			DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Recovering ServiceName={0} on {1}", ServiceName, ServiceItem.DisplayName), True, True)

            ' If scheduler is MFT Hub it will request job status automatically, otherwise we need to ask
            Task.Factory.StartNew(Sub()
                                      ' With ForceJobQuery False, a service that is already
                                      ' connected and not marked offline gets only a
                                      ' GetAgentStatus request instead of a full scheduler query.
                                      AskSchedulersForJobsStatus(False)
                                  End Sub)

		Catch ex As Exception
			DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
		Finally
			DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
		End Try
	End Sub
	''' <summary>
	''' Handles one object-change record pushed by a service. It normalizes relation-only records,
	''' deletes rows for deleted objects, refreshes prompt text for SSA changes and may start a
	''' forced status query.
	''' </summary>
	Private Sub m_ServiceSet_StatusObjectChange(ObjChange As ObjectChange, ComServiceId As Guid)
		Dim iMethodNdx As Integer
		Try
			iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_StatusObjectChange", MELRADEXCommon.TraceFilters.TraceFilterDefault)

			If DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_TerminateProgram Then
				Exit Sub
			End If

			' Resolves the sending service across all sets only to build the log prefix.
			' "(Unknown)" is used when no set knows the id, and the change is still processed.
			Dim ServiceItem As ComServiceItem = Nothing
			Dim ServiceName As String = "(Unknown)"
			For Each svc In ServiceSets
				If svc.dictServices.TryGetValue(ComServiceId, ServiceItem) Then
					ServiceName = ServiceItem.DisplayName
					Exit For
				End If
			Next
			With ObjChange
				' Example: ScheduleId 0, RuleSetId empty and RelationId 7 become ScheduleId -7 and
				' RelationId 0, which then passes the test below and yields the same key as a
				' package with ScheduleId -7.
				If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty AndAlso .RelationId <> 0 Then
					' Strange record from SsDataAccess.Connect that needs to be cascaded. SsDataAccess.Connect for Sync and SQL
					.ScheduleId = -.RelationId
					.RelationId = 0
				End If
				' Only job-level changes are handled: a nonzero ScheduleId with RelationId 0, or
				' any rule-set change. Records for a single relation of a schedule, with both ids
				' nonzero, are ignored here.
				If (.ScheduleId <> 0 AndAlso .RelationId = 0) OrElse .RuleSetId <> Guid.Empty Then

					If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then _
							DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(ServiceName & ": " & ObjChange.ToString(), True, True)

                    Dim iScheduleId As Integer = .ScheduleId
                    If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty Then
                        iScheduleId = -.RelationId
                    End If
                    ' The key is built with the same CreateJobKey argument order that
                    ' ProcessStatusPackages uses, so deletions and prompt updates here find rows
                    ' created from status packages.
                    Dim JobKey As String = JobStatusItem.CreateJobKey(iScheduleId, .DBGuid, .RuleSetId)
					If (.Flags And ObjectChange.ObjectChangeFlags.Deleted) Then
						' Status object was deleted. Remove it from the lists
						RemoveStatusItem(JobKey)
					Else
						' Prompt messages are refreshed only for changes whose publisher is
						' MELRADEX_PROGID_SSA.
						If .PublisherType = MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSA Then
							ProcessObjectChange(JobKey, ObjChange)
						End If
						If ObjChange.RuleSetId = Guid.Empty Then
							' A full status query starts for non-rule-set jobs when the new status
							' is not busy, or whenever SSA published the change. Busy changes from
							' other publishers start nothing. The query runs on a task, so this
							' event thread never waits for the mutex or the network calls.
							If Not MELRADEXEnums.JobObjectStatusIsBusy(.NewStatus) OrElse .PublisherType = MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSA Then
								Dim DBGuid As Guid = .DBGuid
								Task.Factory.StartNew(Sub()
														  AskSchedulersForJobsStatus(True)
													  End Sub)
							End If
						End If
					End If
				End If
			End With

		Catch ex As Exception
			DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
		Finally
			DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
		End Try
	End Sub

	' Receives status back from schedulers and MFT Agents
	Private Sub m_ServiceSet_StatusPackages(ByVal StatusPackages() As MELRADEXFileIOShared.StatusPackage, ComServiceId As Guid)
		Dim iMethodNdx As Integer
		Try
			iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".m_ServiceSet_StatusPackages", MELRADEXCommon.TraceFilters.TraceFilterDefault)

			' Finds the service that sent the packages by searching each set's dictServices; the
			' first set that knows the id wins.
			Dim ServiceItem As ComServiceItem = Nothing
			For Each svc In ServiceSets
				If svc.dictServices.TryGetValue(ComServiceId, ServiceItem) Then
					Exit For
				End If
			Next
			' Packages from a service id that no set knows are dropped. When logging is active,
			' each dropped package is written to the log first.
			If ServiceItem Is Nothing Then
				If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
					DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring status package with unknown ComServiceId={0}", ComServiceId), True, True)
					For Each pkg As StatusPackage In StatusPackages
						DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(pkg.ToString(), True, True)
					Next
				End If
			Else

				' ProcessStatusPackages re-posts itself to the Dispatcher when needed, so this
				' handler returns as soon as the work is queued.
				ProcessStatusPackages(StatusPackages, ServiceItem)
			End If

		Catch cfex As MELRADEXException
			DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(cfex)
		Catch ex As Exception
			DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
		Finally
			DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
		End Try
	End Sub

	''' <summary>
	''' Public entry point that always forces the scheduler query and covers every schedule, because
	''' ScheduleId and RelationId default to 0. It runs synchronously on the caller's thread,
	''' including the wait on m_LockAskSched.
	''' </summary>
	Public Sub AskSchedulersForJobsStatus()
        AskSchedulersForJobsStatus(True)
    End Sub
    ''' <summary>
    ''' Polls every configured scheduler. It makes sure each one has a ComServiceItem, connects,
    ''' subscribes newly connected or previously offline ones, sends status requests in non-MFT
    ''' sets, and records failures in m_OfflineSchedulerList before refreshing StatusErrorMessages.
    ''' ForceJobQuery is True from object changes, the public overload and LicenseCheck, and False
    ''' from the timer and connection recovery.
    ''' </summary>
    Private Sub AskSchedulersForJobsStatus(ForceJobQuery As Boolean, Optional ScheduleId As Integer = 0, Optional RelationId As Integer = 0)
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AskSchedulersForJobsStatus", MELRADEXCommon.TraceFilters.TraceFilterDefault)
            ' The mutex is held for the whole poll, including all connects and commands, and
            ' released in Finally. A ConnectionLost task or a second poll waits here until this
            ' one finishes.
            m_LockAskSched.WaitOne()

            ' Determine if we should ask the Scheduler / Agent for the status (assume yes)
			Dim IsMFT = False

            For Each svcSet In ServiceSets
                ' IsMFT is recomputed for each set, so within one poll the hub set and the
                ' scheduling set follow different branches below.
                IsMFT = svcSet.clsMELRADEXComConfig.ProductId = MELRADEXCommon.ProductIds.MFTHubService

                For Each SchedConfig In svcSet.clsMELRADEXComConfig.ServiceConfigList
                    Dim item As ComServiceItem = Nothing
                    With SchedConfig
                        ' Only configuration records with the HasScheduler flag are polled; all
                        ' other records are skipped entirely.
                        If Not ((.ConfigFlags And PelneVex.MFTEnums.AgentConfig_Flags.HasScheduler) = 0) Then
                            ' This is a Scheduler record

                            item = svcSet.FindServiceByComputerName(.ComputerNameUpper)
                            ' A scheduler that has no item yet, or whose status link is down, is
                            ' created if needed and marked offline before the connect attempt. A
                            ' fully successful attempt below removes the mark again.
                            If item Is Nothing OrElse Not item.StatusConnected Then
                                item = svcSet.FindOrCreateServiceItem(.ComputerNameUpper)
                                m_OfflineSchedulerList.Add(item)
                            End If

                            ' wasConnected is read before StatusConnectToService, so it tells
                            ' whether this poll is the one bringing the link up.
                            Dim wasConnected As Boolean = False
                            Try
                                wasConnected = item.StatusConnected
                                Dim exC As MELRADEXException = Nothing
                                ' Success needs both a True return and no exception object. Either
                                ' failure sends the item to the Else below, which marks it
                                ' offline.
                                If item.StatusConnectToService(exC) AndAlso exC Is Nothing Then
                                    ' The step above adds every previously disconnected item to
                                    ' the offline list, so this test is true for any item that was
                                    ' not connected or that failed on an earlier poll. Those items
                                    ' get a fresh subscription.
                                    If Not wasConnected OrElse m_OfflineSchedulerList.Contains(item) Then
                                        ' Subscribes to all databases and jobs, using an empty
                                        ' DBGuid and JobId, with history, requested and attribute
                                        ' details.
                                        Dim SubReq As New SubscribeRequest With {
                                                                        .DBGuid = Guid.Empty,
                                                                        .DetailsNeeded = SubscribeRequest.StatusDetailFlags.HistoryDetail Or SubscribeRequest.StatusDetailFlags.Requested Or SubscribeRequest.StatusDetailFlags.AttributesNeeded,
                                                                        .JobId = Guid.Empty
                                                                        }
                                        item.StatusSubscribe(SubReq)

										' status request will be delivered automatically when we are subscribed
										If Not IsMFT Then
											' Make request to Agent for all status. The Scheduler will skip this request but will
											' process it for Agent and offline Schedulers

											Dim BusyRequest As New CommandRequest
                                            With BusyRequest
                                                .CommandType = CommandRequest.CommandTypes.GetSchedulerStatus
                                                .DBGuid = Guid.Empty
                                                ' IncludeAgentJobs is added only when the computer's
                                                ' configuration reports an agent scheduler; the
                                                ' forced request below follows the same rule.
                                                If (item.ComputerConfig.ServiceConfigsFlags And MFTEnums.AgentConfig_Flags.HasAgentScheduler) <> 0 Then
                                                    .Flags = .Flags Or CommandRequest.CommandFlags.IncludeAgentJobs
                                                End If
                                            End With
                                            ' StatusSendCommand reports failure through
                                            ' BusyRequest.ExData. A severity of Error or higher
                                            ' keeps the item offline, and Continue For skips the
                                            ' Remove below and moves to the next configuration
                                            ' record.
                                            item.StatusSendCommand(BusyRequest)

                                            If BusyRequest.ExData IsNot Nothing AndAlso BusyRequest.ExData.EventSeverity >= MELRADEXCommon.EventSeverity.Error Then
                                                m_OfflineSchedulerList.Add(item)
                                                Continue For
                                            End If
                                        End If
                                    Else
                                        ' Steady state: the link was already up and the item was
                                        ' not marked offline. Non-MFT sets send GetAgentStatus,
                                        ' or, when ForceJobQuery is set, a GetSchedulerStatus
                                        ' carrying the caller's ScheduleId and RelationId, which
                                        ' default to 0. MFT sets send nothing here.
                                        If Not IsMFT Then
                                            ' Reconnected
                                            Dim BusyRequest As New CommandRequest
                                            With BusyRequest
                                                .CommandType = CommandRequest.CommandTypes.GetAgentStatus
                                                .DBGuid = Guid.Empty
                                                If ForceJobQuery Then
                                                    With BusyRequest
                                                        .CommandType = CommandRequest.CommandTypes.GetSchedulerStatus
                                                        .DBGuid = Guid.Empty
                                                        .ScheduleId = ScheduleId
                                                        .RelationId = RelationId
                                                        If (item.ComputerConfig.ServiceConfigsFlags And MFTEnums.AgentConfig_Flags.HasAgentScheduler) <> 0 Then
                                                            .Flags = .Flags Or CommandRequest.CommandFlags.IncludeAgentJobs
                                                        End If
                                                    End With
                                                End If
                                            End With
                                            item.StatusSendCommand(BusyRequest)
                                            If BusyRequest.ExData IsNot Nothing AndAlso BusyRequest.ExData.EventSeverity >= MELRADEXCommon.EventSeverity.Error Then
                                                m_OfflineSchedulerList.Add(item)
                                                Continue For
                                            End If
                                        End If
                                    End If
                                    ' Reached only when the connection and any request succeeded,
                                    ' including MFT sets where no request is sent.
                                    m_OfflineSchedulerList.Remove(item)
                                Else
                                    ' A failed connect leaves the item offline without any
                                    ' subscription or request.
                                    m_OfflineSchedulerList.Add(item)
                                End If
                            Catch ex As Exception
                                ' An exception from connect, subscribe or send is logged and marks
                                ' the item offline. The loop then continues with the next
                                ' scheduler instead of abandoning the poll.
                                DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ErrAttach(0, "", True, , , , , , ex)
                                m_OfflineSchedulerList.Add(item)
                            End Try

                        End If

                    End With
                Next
            Next

            ' Refreshes StatusErrorMessages from the final offline set while this thread still
            ' owns the mutex.
            UpdateOfflineList()

        Catch cfex As MELRADEXException
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(cfex)
        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
            ' The mutex is released even after an error. The timer is restarted only while the
            ' object is not disposed, so Dispose ends the polling cycle.
            m_LockAskSched.ReleaseMutex()
            If Not Me.disposedValue Then
                m_Timer.Start()
            End If

        End Try
    End Sub


    ''' <summary>
    ''' Creates a ComServiceItem, without connecting it, for each configuration record across all
    ''' sets that has a scheduler. Errors are logged and rethrown.
    ''' </summary>
    Friend Sub CreateClientsFromConfig()
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CreateClientsFromConfig", MELRADEXCommon.TraceFilters.TraceFilterDefault)

            For Each server In ServiceSets
                Dim lst = server.clsMELRADEXComConfig.ServiceConfigList
                For Each setting In lst


                    'Find Scheduler records and create client queue and thread
                    'MFT Agents with Schedulers run in the Agent process

                    If setting.HasScheduler Then
                        server.FindOrCreateServiceItem(setting.ComputerName)
                    End If
                Next
            Next

        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)

        End Try
    End Sub

    Private Sub JobStatusItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles JobStatusItems.CollectionChanged
        RaiseEvent StatusItemListChanged(e)
    End Sub

    ''' <summary>
    ''' Prunes job rows whose schedulers are gone and flags rows whose schedulers are all
    ''' disconnected. It runs only on the Dispatcher thread: a call from any other thread is queued
    ''' with BeginInvoke and returns before any change is made.
    ''' </summary>
    Public Sub RemoveDisconnectedSchedulers()
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveDisconnectedSchedulers", MELRADEXCommon.TraceFilters.TraceFilterDefault)
            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      Me.RemoveDisconnectedSchedulers()
                                                  End Sub), New Object() {})
                Exit Sub
            End If
            ' SyncLock is re-entrant for the same thread, so RemoveStatusItem, which locks
            ' JobStatusItems again, can be called inside this block.
            SyncLock JobStatusItems
                ' The loop walks from the end because RemoveStatusItem runs synchronously on this
                ' Dispatcher thread and removes the current row from JobStatusItems; earlier
                ' indices stay valid.
                For CurSchedNdx As Integer = JobStatusItems.Count - 1 To 0 Step -1
                    Dim Schedev As JobStatusItem = JobStatusItems(CurSchedNdx)
                    Dim bAnySchedulersConnected As Boolean = False
                    ' Scheduler names are copied first because entries are removed from
                    ' SchedulerList while the loop runs over them.
                    Dim SchedNames As New List(Of String)(Schedev.SchedulerList.Keys)
                    For Each schedName In SchedNames
                        Dim itm As ComServiceItem = Nothing
                        For Each server In ServiceSets
                            ' A name is looked up only in sets whose ProductId matches the row's,
                            ' and the first set that finds it ends the search. A name that no such
                            ' set knows is dropped from the row.
                            If server.clsMELRADEXComConfig.ProductId = Schedev.ProductId Then
                                itm = server.FindServiceByComputerName(schedName)
                                If itm IsNot Nothing Then
                                    Exit For
                                End If
                            End If
                        Next
                        If itm Is Nothing Then
                            Schedev.SchedulerList.Remove(schedName)
                        Else
                            If itm.StatusConnected Then
                                bAnySchedulersConnected = True
                            End If
                        End If
                    Next
                    ' Example: a row listing SCHED1 and SCHED2 where neither is found in any
                    ' matching set ends with an empty SchedulerList and is removed. If SCHED1 is
                    ' found but disconnected, the row stays and gets an error message naming its
                    ' SchedulerName.
                    If Schedev.SchedulerList.Count = 0 Then
                        ' No schedulers registered. Remove job from grid
                        RemoveStatusItem(Schedev.EntKey)

                    ElseIf Not bAnySchedulersConnected Then
                        ' No connected schedulers 
                        If Schedev.RuleSetId = Guid.Empty Then
                            ' Rows without a rule set get the scheduler wording; rule-set rows get
                            ' the MFT Hub Service wording.
                            Schedev.ErrorMessage = String.Format("Not connected to the SureSync Scheduler on {0}.", Schedev.SchedulerName)

                        Else
                            Schedev.ErrorMessage = String.Format("Not connected to the SureSync MFT Hub Service on {0}.", Schedev.SchedulerName)
                        End If

                    End If
                Next
            End SyncLock

        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertNotify(ex)
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try

    End Sub


    ''' <summary>
    ''' Removes the first row whose RuleSetId, DBGuid and ScheduleId all match. The search runs from
    ''' the end of the list and stops after one removal. Like the other update methods, it re-posts
    ''' itself to the Dispatcher thread and returns at once when called from another thread.
    ''' </summary>
    Public Sub RemoveJob(RuleSetId As Guid, DBGuid As Guid, ScheduleId As Integer)
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveJob", MELRADEXCommon.TraceFilters.TraceFilterDefault)
            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      RemoveJob(RuleSetId, DBGuid, ScheduleId)
                                                  End Sub), New Object() {})
                Exit Sub
            End If
            SyncLock JobStatusItems
                For CurSchedNdx As Integer = JobStatusItems.Count - 1 To 0 Step -1
                    Dim job = JobStatusItems(CurSchedNdx)
                    If job.RuleSetId = RuleSetId AndAlso job.DBGuid = DBGuid AndAlso job.ScheduleId = ScheduleId Then
                        RemoveStatusItem(job.EntKey)
                        Exit For
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertNotify(ex)
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Sub

    Public Function GetUserGroups(WinId As WindowsIdentity) As String
        Dim iMethodNdx As Integer
        Dim sb As New Text.StringBuilder(512)
        GetUserGroups = ""
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetUserGroups", MELRADEXCommon.TraceFilters.TraceFilterDefault)
            If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Retrieving groups for '{0}'", WinId.Name), True, True)
            End If
            If Len(WinId.Name) Then
                Dim aryName() As String = WinId.Name.Split("\"c)
                Dim smServerDomain As String = aryName(0).ToUpperInvariant
                Dim smServerComp As String = MachineName.LocalMachine.ComputerNameUpper
                ' The identity's own name comes first, with its backslash turned into a slash.
                sb.Append(WinId.Name.Replace("\"c, "/"c))  ' UserName
                Try
                    ' This code id intended to get WindowsIdentity from a different domain
                    ' if we are running with a Web identity
                    Dim WinIdNew As New WindowsIdentity(String.Format("{0}@{1}.com", aryName(1), aryName(0)))
                    If WinIdNew IsNot Nothing Then
                        WinId = WinIdNew
                    End If
                Catch ex As Exception
                    DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)

                End Try
                If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} Groups found", WinId.Groups.Count), True, True)
                End If
                For Each group As IdentityReference In WinId.Groups
                    Try
                        If group.Value = "S-1-18-1" OrElse group.Value = "S-1-18-2" Then
                            ' Skip ultimate machine groups
                            Continue For
                        End If
                        ' Each group is translated both to an account name and to a
                        ' SecurityIdentifier. A group that fails either translation is logged and
                        ' left out, and because the comma is appended only after both succeed, it
                        ' leaves no empty entry.
                        Dim grpName As String = group.Translate(GetType(NTAccount)).Value
                        Dim SID As SecurityIdentifier = CType(group.Translate(GetType(SecurityIdentifier)), SecurityIdentifier)
                        sb.Append(",")
                        Dim intPos As Integer = grpName.IndexOf("\")
                        If intPos = -1 Then
                            intPos = grpName.IndexOf("/")
                        End If
                        ' Domain-qualified names are written as DOMAIN/NAME, with either a
                        ' backslash or a slash accepted as the separator. A non-account SID is
                        ' also written as DOMAIN/{SID} and, when the local computer name differs
                        ' from the user's domain, as COMPUTER/{SID} as well.
                        If intPos <> -1 Then
                            sb.Append(grpName.Substring(0, intPos))
                            sb.Append("/")
                            sb.Append(grpName.Substring(intPos + 1))
                            If Not SID.IsAccountSid Then
                                sb.Append(",")
                                sb.Append(grpName.Substring(0, intPos))
                                sb.Append("/")
                                sb.Append("{" & SID.Value & "}")
                                If smServerComp <> smServerDomain Then
                                    sb.Append(",")
                                    sb.Append(smServerComp)
                                    sb.Append("/")
                                    sb.Append("{" & SID.Value & "}")
                                End If
                            End If
                        Else
                            ' Names without a domain part are appended as they are; in debug mode,
                            ' non-account ones are also logged with their SID.
                            sb.Append(grpName)
                            If Not SID.IsAccountSid AndAlso DorleTra.MELRADEXCommon.cMELRADEX.DebugMode Then
                                DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Well Known GroupName={0} is groupSecurityID={1}", grpName, SID.Value), True, True)
                            End If
                        End If
                    Catch ex As Exception
                        DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ErrAttach(0, String.Format("Unable to translate GroupIdentity from {0}.", group.Value), True, , , , , , ex)
                    End Try
                Next

            End If
        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
        Finally
            ' The result is assigned in Finally, so an exception partway through still returns the
            ' entries collected so far, in upper case.
            GetUserGroups = sb.ToString.ToUpperInvariant
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Function

    ''' <summary>
    ''' Loads the web license files and the audit file, applies the library's selection rules and
    ''' writes any changes back. It then copies the org id, the org name and the current product's
    ''' expiration into the read-only properties. Failures go to AssertNotify and are not rethrown,
    ''' so construction continues with whatever values were already set.
    ''' </summary>
    Private Sub LoadLicenses()
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LoadLicenses", MELRADEXCommon.TraceFilters.TraceFilterDefault)

            Const FileName = "SureSyncWebLicense.lic"
            Const TempFileName = "SureSyncWebTempLicense.lic"
            Const QuickFileName = "SureSyncWebTrialLicense.lic"


            Using clsMELRADEXLic As New MELRADEXLicenseLib4.MELRADEXLicense(DorleTra.MELRADEXCommon.cMELRADEX)
                ' The audit file is named after the numeric product id; for example, product id 12
                ' gives "12.adt" inside AuditPath.
                Dim AuditFile = CInt(DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ProductId).ToString() & ".adt"
                clsMELRADEXLic.LoadLicenses(FileName, TempFileName, QuickFileName, AuditPath & AuditFile)
                clsMELRADEXLic.UseLicense(True)         ' Invoke rules to find license that should be used
                Dim AuditCount As Integer = 0, AuditRemoved As Integer = 0
                clsMELRADEXLic.SaveLicenseChangesToFile(FileName, TempFileName, AuditPath & AuditFile, AuditCount, AuditRemoved, False)

                ' Assigns the backing fields of the ReadOnly auto-properties, which is the only
                ' way they change after construction.
                _LicensedOrgId = clsMELRADEXLic.LicensedOrgId
                _LicensedOrgName = clsMELRADEXLic.LicensedOrgName
                _LicenseExpirationDate = clsMELRADEXLic.LicenseSummary(DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ProductId).Expiration
            End Using

        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertNotify(ex)
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Sub

    Private ReadOnly Property AuditPath As String
        Get
            ' Audit folder under SharedDataFolder with a fixed GUID-shaped name. It ends in a
            ' backslash so file names can be appended directly.
            Dim strAuditPath As String = DorleTra.MELRADEXCommon.cMELRADEX.SharedDataFolder & "\{FA98661C-6BD7-443e-A77A-032E2DA14306}\"
            If Not IO.Directory.Exists(strAuditPath) Then
                IO.Directory.CreateDirectory(strAuditPath)
                ' On first creation the folder is marked Hidden and System. The trailing backslash
                ' is trimmed so SetAttributes receives the folder path itself. An existing folder
                ' keeps whatever attributes it has.
                IO.File.SetAttributes(strAuditPath.Substring(0, strAuditPath.Length - 1), FileAttributes.Hidden Or FileAttributes.System)
            End If
            Return strAuditPath
        End Get
    End Property

	''' <summary>
	''' Reloads the licenses and rebuilds the job rows: when the license has expired, all rows are
	''' replaced by one error row; otherwise the rows are cleared and a forced status query refills
	''' them. Calls from other threads are re-posted to the Dispatcher, so the query and its lock
	''' waits then run on that thread.
	''' </summary>
	Private Sub LicenseCheck()
		If Dispatcher IsNot Nothing AndAlso Not Dispatcher.CheckAccess Then
			Dispatcher.BeginInvoke(New Action(Sub()
												  LicenseCheck()
											  End Sub), New Object() {})
			Exit Sub
		End If
		Dim iMethodNdx As Integer
		Try
			iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LicenseCheck", MELRADEXCommon.TraceFilters.TraceFilterDefault)
			LoadLicenses()
			' NullDate stands for no expiration. Otherwise the license counts as expired from the
			' expiration day itself: when the expiration value is a date at midnight, Today equals
			' it on that day and the test is already true.
			SyncLock JobStatusItems
				' Validate best license
				If LicenseExpirationDate <> MELRADEXCommon.NullDate AndAlso Today >= LicenseExpirationDate Then
					'Status monitor is not licensed

					JobStatusItems.Clear()
					m_JobStatusByKey.Clear()

					Dim strLicenseErrorMsg As String = String.Format("The license for {0} expired on {1} for {2} [{3}]", DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ProductNameAndVersionFromId(DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_ProductId), LicenseExpirationDate, LicensedOrgName, LicensedOrgId)
					' The synthetic row gets a new random DBGuid, so its key is unlikely to match
					' a real job. It also gets ExecId -1, Error status, the MFT or sync
					' configuration type depending on the product, and one scheduler entry
					' "SYSTEM" mapped to the row's ComServiceId.
					Dim job As New JobStatusItem
					With job
						.DBGuid = Guid.NewGuid
						.ErrorMessage = strLicenseErrorMsg
						.ExecId = -1
						.JobStatus = PelneVex.MELRADEXEnums.JobObjectStatus.Error
						.JobType = If(DorleTra.MELRADEXCommon.cMELRADEX.IsMFT, PelneVex.MELRADEXEnums.SyncObjectTypes.eMFTConfig, PelneVex.MELRADEXEnums.SyncObjectTypes.eSSConfig)
						.SchedulerList.Add("SYSTEM", .ComServiceId)
						.SchedulerListChanged()
					End With
					InsertNewStatusRow(job.EntKey, job)
				Else
					'Status monitor is licensed
					JobStatusItems.Clear()
					m_JobStatusByKey.Clear()
					' Runs the forced poll while still holding SyncLock JobStatusItems on the
					' Dispatcher thread. Rows return later through the status-package events.
					AskSchedulersForJobsStatus(True)

				End If
			End SyncLock

		Catch ex As Exception
			DorleTra.MELRADEXCommon.MELRADEX_AssertNotify(ex)
		Finally
			DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
		End Try
	End Sub

	''' <summary>
	''' Adds a new row once per key. Jobs go into the key index and the flat list; groups go only
	''' into the key index. In MFT mode every new item, job or group, is also queued for the tree. A
	''' key that is already present is ignored, so the first item wins and later duplicates are
	''' dropped.
	''' </summary>
	Private Sub InsertNewStatusRow(Key As String, NewItem As JobStatusItem)
		If Dispatcher IsNot Nothing AndAlso Not Dispatcher.CheckAccess Then
			Dispatcher.BeginInvoke(New Action(
										Sub()
											InsertNewStatusRow(Key, NewItem)
										End Sub),
										New Object() {})
			Exit Sub
		End If

		SyncLock JobStatusItems
			If Not m_JobStatusByKey.ContainsKey(Key) Then
				If DorleTra.MELRADEXCommon.cMELRADEX.IsMFT Then
					m_WaitingForParentGroups.Add(NewItem)
				End If
				m_JobStatusByKey.Add(Key, NewItem)
				If Not NewItem.IsGroup Then
					JobStatusItems.Add(NewItem)
					If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
						DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JobStatusItem Added. JobStatusItems.Count={0:n0}, Key={1}", JobStatusItems.Count, Key) & Environment.NewLine & NewItem.ToString(), True, True)

					End If
				End If

				' Called after every new key, so one arriving group can release items queued
				' earlier that were waiting for it.
				AddItemsToStatusTree()
			End If
		End SyncLock

	End Sub

    ''' <summary>
    ''' Repeats passes over the queue until a pass places nothing, because bDone is set whenever an
    ''' item is placed. Example: queue [job J in group G2, group G2 in group G1] with G1 already in
    ''' the tree. The backward pass places G2 first and then J in the same pass, and a second pass
    ''' finds nothing and ends. Items whose parent never arrives stay queued and are only logged.
    ''' </summary>
    Private Sub AddItemsToStatusTree()
        Dim bDone As Boolean = True
        While bDone
            bDone = False
            For i As Integer = m_WaitingForParentGroups.Count - 1 To 0 Step -1
                Dim item = m_WaitingForParentGroups(i)
                If AddItemToStatusTree(item) Then
                    m_WaitingForParentGroups.RemoveAt(i)
                    bDone = True
                End If
            Next
        End While
        If m_WaitingForParentGroups.Count > 0 Then
            If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AddItemsToStatusTree m_WaitingForParentGroups.Count={0:n0}", m_WaitingForParentGroups.Count), True, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Places one item in the tree and returns True, or returns False without changes when its
    ''' parent group is not in the tree yet. Groups are kept ahead of jobs, and groups are ordered
    ''' by upper-case ScheduleName.
    ''' </summary>
    Private Function AddItemToStatusTree(NewItem As JobStatusItem) As Boolean
        Dim ParentCollection As ObservableCollection(Of JobStatusItem)
        Dim Parent As JobStatusItem
        Dim iInsertPos As Integer
        AddItemToStatusTree = False

        ' An item with both folder ids empty belongs at the root, and its ParentNode is cleared.
        If NewItem.DesktopFolderIdGuid = Guid.Empty AndAlso NewItem.DesktopFolderId = 0 Then
            NewItem.ParentNode = Nothing
            ParentCollection = Me.JobStatusRootTreeItems
        Else
            ' The parent is matched by DBGuid and the folder id pair, because group rows store
            ' their own ids in ScheduleId and RuleSetId.
            Parent = FindParentWithChildrenToUpdate(NewItem.DBGuid, NewItem.DesktopFolderId, NewItem.DesktopFolderIdGuid, Me.JobStatusRootTreeItems)
            If Parent Is Nothing Then
                If DorleTra.MELRADEXCommon.cMELRADEX.IsMFT Then
                    If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AddItemToStatusTree parent not yet found for ScheduleName='{0}'", NewItem.ScheduleName), True, True)
                    End If
                End If
                Exit Function
            End If
            NewItem.ParentNode = Parent
            ParentCollection = Parent.Children
        End If
        ' Finds the first position to insert before. Example with children [group ALPHA, group
        ' DELTA, job X]: a new group CHARLIE stops at DELTA and lands at index 1, and a new job W
        ' with the same RuleSetSeq as X stops at X and lands at index 2. When no position
        ' qualifies, iInsertPos ends at Count and the item is appended.
        For iInsertPos = 0 To ParentCollection.Count - 1
            Dim jsi As JobStatusItem = ParentCollection(iInsertPos)
            If NewItem.IsGroup Then
                If Not jsi.IsGroup Then
                    Exit For
                End If
                If jsi.ScheduleName.ToUpper > NewItem.ScheduleName.ToUpper Then
                    Exit For
                End If
            Else
                If Not jsi.IsGroup AndAlso jsi.RuleSetSeq >= NewItem.RuleSetSeq AndAlso jsi.ScheduleName.ToUpper > NewItem.ScheduleName.ToUpper Then
                    Exit For
                End If
            End If
        Next

        If iInsertPos >= ParentCollection.Count Then
            ParentCollection.Add(NewItem)
        Else
            ParentCollection.Insert(iInsertPos, NewItem)
        End If


        ' ChildrenListUpdated is called on the parent after every insertion, just as
        ' RemoveStatusItem and DeleteJobGroup call it after removals.
        If NewItem.ParentNode IsNot Nothing Then
            NewItem.ParentNode.ChildrenListUpdated()
            If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AddItemToStatusTree added ScheduleName='{0}' to '{1}'", NewItem.ScheduleName, NewItem.ParentNode.ScheduleName), True, True)
            End If
        Else
            If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("AddItemToStatusTree added ScheduleName='{0}' to root", NewItem.ScheduleName), True, True)
            End If
        End If

        Return True  ' Child Added OK
    End Function


    ''' <summary>
    ''' Removes a row by key from the index, the flat list and the tree; a missing key does nothing.
    ''' For a group key, the flat-list Remove finds nothing, since groups are never added there.
    ''' Calls from other threads are re-posted to the Dispatcher.
    ''' </summary>
    Private Sub RemoveStatusItem(Key As String)
        If Dispatcher IsNot Nothing AndAlso Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New Action(
                                        Sub()
                                            RemoveStatusItem(Key)
                                        End Sub),
                                        New Object() {})
            Exit Sub
        End If
        SyncLock JobStatusItems
            Dim item As JobStatusItem = Nothing
            If m_JobStatusByKey.TryGetValue(Key, item) Then
                m_JobStatusByKey.Remove(Key)
                JobStatusItems.Remove(item)
                If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RemoveStatusItem removed Key={0}, JobStatusItems.Count={1:n0}", Key, JobStatusItems.Count), True, True)
                End If
                If item.ParentNode Is Nothing Then
                    JobStatusRootTreeItems.Remove(item)
                Else
                    item.ParentNode.Children.Remove(item)
                    item.ParentNode.ChildrenListUpdated()
                End If
            End If
        End SyncLock
    End Sub

	''' <summary>
	''' Refreshes the start and stop prompt messages of an existing row from an object change's
	''' ChangeText. The text is split on '|' and needs at least three fields, and only the third is
	''' parsed, so for "a|b|c" only "c" is read. Empty text, an unknown key or fewer fields leave
	''' the row unchanged.
	''' </summary>
	Private Sub ProcessObjectChange(Key As String, ObjChange As ObjectChange)

		' The Len test comes before the Dispatcher check, so changes without text are never
		' re-posted.
		If Len(ObjChange.ChangeText) Then
			If Dispatcher IsNot Nothing AndAlso Not Dispatcher.CheckAccess Then

				Dispatcher.BeginInvoke(New Action(
											Sub()
												ProcessObjectChange(Key, ObjChange)
											End Sub),
											New Object() {})
				Exit Sub
			End If
			SyncLock JobStatusItems
				Dim item As JobStatusItem = Nothing
				If m_JobStatusByKey.TryGetValue(Key, item) Then
					Dim aryChanges() As String = ObjChange.ChangeText.Split("|"c)
					If aryChanges.Length >= 3 Then
						Dim JobStatus As New MELRADEXFileIOShared.JobStatus
						JobStatus.ParseStartStopMessages(aryChanges(2))
						' A prompt that is turned off clears its message. A prompt that is on
						' takes the parsed text, and falls back to the fixed authorization text
						' when that is empty. ProcessStatusPackages applies the same rule to SSA
						' packages.
						If item.PromptForStartComment Then
							item.PromptForStartMessage = JobStatus.PromptForStartMessage
							If Len(item.PromptForStartMessage) = 0 Then
								item.PromptForStartMessage = "Enter an authorization code to start this job. "
							End If
						Else
							item.PromptForStartMessage = ""
						End If
						If item.PromptForStopComment Then
							item.PromptForStopMessage = JobStatus.PromptForStopMessage
							If Len(item.PromptForStopMessage) = 0 Then
								item.PromptForStopMessage = "Enter an authorization code to stop this job. "
							End If
						Else
							item.PromptForStopMessage = ""
						End If
					End If
				End If
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Applies a batch of status packages from one service to the rows. For each package it handles
	''' embedded object changes first, then applies the filters, corrects the times, looks up the
	''' key or builds a new row, copies the fields, and finally inserts the row or raises
	''' StatusItemChanged. The batch runs on the Dispatcher thread, and an exception stops the rest
	''' of the batch and is reported through AssertNotify.
	''' </summary>
	Private Sub ProcessStatusPackages(ByVal StatusPackages() As StatusPackage, ByVal ServiceItem As ComServiceItem)
		If Dispatcher IsNot Nothing AndAlso Not Dispatcher.CheckAccess Then
			Dispatcher.BeginInvoke(New Action(
										Sub()
											ProcessStatusPackages(StatusPackages, ServiceItem)
										End Sub),
										New Object() {})
			Exit Sub
		End If
		Dim iMethodNdx As Integer
		Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name, MELRADEXCommon.TraceFilters.TraceFilterDefault)
            ' One UTC timestamp serves the whole batch, both for the license re-check schedule and
            ' for the elapsed time of running jobs.
            Dim CurrentTime As DateTime = DateTime.UtcNow
            ' ServerTimeDiff is subtracted from the start and completion times below; for example,
            ' a start of 12:02:00 with a difference of 2 minutes becomes 12:00:00.
            Dim ServerTimeDiff As TimeSpan = ServiceItem.ServerTimeDiff
			If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
				DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StatusPackages.Count={0:n0}, from agent={1}", StatusPackages.Count, ServiceItem.DisplayName), True, True)
			End If

			' The license gate applies only when a licensed organization was loaded, that is,
			' LicensedOrgId is not 0. While the license is expired, every batch is dropped and a
			' LicenseCheck is queued at most once every five minutes.
			If LicensedOrgId <> 0 Then
                If LicenseExpirationDate <> MELRADEXCommon.NullDate AndAlso Today >= LicenseExpirationDate Then
                    ' Validate best license
                    'Status monitor is not licensed
                    If CurrentTime >= m_NextLicenseCheck Then
                        ' The next check time is set before the task starts, so batches arriving
                        ' within the next five minutes don't queue more checks.
                        m_NextLicenseCheck = CurrentTime.AddMinutes(5)
                        Task.Factory.StartNew(Sub()
                                                  LicenseCheck()
                                              End Sub)
                    End If
                    If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("License expired {0} for Org {1} {2}", LicenseExpirationDate, LicensedOrgId, LicensedOrgName), True, True)
                    End If
                    Exit Sub
                End If
            End If

            For Each pkg As StatusPackage In StatusPackages
                With pkg
                    ' Checked for each package, so a shutdown stops a large batch partway through.
                    If DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_TerminateProgram Then
                        Exit Sub
                    End If


                    If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        If DorleTra.MELRADEXCommon.cMELRADEX.DebugMode Then
                            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(.ToString(), True, True)
                        Else
                            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(.StatusPackageSummary(), True, True)
                        End If
                    End If

                    ' Object changes embedded in the package are handled before its own status,
                    ' even when the filters that follow skip the package itself.
                    If .ObjectChangeList IsNot Nothing AndAlso .ObjectChangeList.Count > 0 Then
                        ProcessObjectChanges(.ObjectChangeList)
                    End If
                    If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty Then
                        ' Not a job related status record
                        If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping ScheduleId=0, RuleSetId=Guid.Empty for JobId={0}", .JobId.ToString), True, True)
                        End If
                        Continue For
                    End If
                    ' A negative ScheduleId is accepted only from a service whose configuration
                    ' reports an agent scheduler.
                    If .ScheduleId < 0 AndAlso (ServiceItem.ComputerConfig.ServiceConfigsFlags And MFTEnums.AgentConfig_Flags.HasAgentScheduler) = 0 Then
                        ' Ignore schedule status from standalone agents
                        If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping stand-alone job for ScheduleId={0:n0}", .ScheduleId), True, True)
                        End If
                        Continue For
                    End If
                    ' The package's own JobStatus is adjusted in place, so the row later receives
                    ' the corrected times.
                    If .JobStatus IsNot Nothing Then
                        With .JobStatus
                            If (pkg.Flags And StatusPackage.StatusPackageFlags.FinalStatus) AndAlso Not DorleTra.MELRADEXCommon.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SureSync Then
                                ' SureSyncMFT server receives final status when destination agent is unavailable
                                ' When agent is back online it will get a junk status request and the last status package gets canceled out
                                ' The only way to avoid this behavior would be to connect directly to the scheduler.
                                .JobCompletedTime = MELRADEXCommon.NullDate
                            End If
                            ' NullDate is left untouched, so an unset time is never shifted into a
                            ' real date.
                            If .JobCompletedTime <> MELRADEXCommon.NullDate Then
                                .JobCompletedTime -= ServerTimeDiff
                            End If
                            If .JobStartTime <> MELRADEXCommon.NullDate Then
                                .JobStartTime -= ServerTimeDiff
                            End If
                        End With
                    End If
                    ' Key and row work happens under the collection lock, which InsertNewStatusRow
                    ' and RemoveStatusItem take again on this same thread.
                    SyncLock JobStatusItems
                        Dim Key As String
                        ' Group packages use CreateGroupKey with ScheduleId and JobId, and
                        ' ProcessGroupChange builds the same kind of key from GroupId and
                        ' GroupIdGuid. Both paths therefore update one row when those values
                        ' correspond.
                        If (pkg.Flags And StatusPackage.StatusPackageFlags.IsGroup) Then
                            Key = JobStatusItem.CreateGroupKey(pkg.DBGuid, pkg.ScheduleId, pkg.JobId)
                        Else
                            Key = JobStatusItem.CreateJobKey(pkg.ScheduleId, pkg.DBGuid, pkg.RuleSetId)
                        End If
                        Dim bInsertNewRow As Boolean = False
                        Dim item As JobStatusItem = Nothing
                        ' A new row is built only when the package carries a job name; otherwise
                        ' the package is dropped, so an unknown job never appears without a name.
                        If Not m_JobStatusByKey.TryGetValue(Key, item) Then
                            If (.JobStatus Is Nothing OrElse Len(.JobStatus.JobName) = 0) Then
                                If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring status missing JobName for Key={0}", Key), True, True)
                                End If
                                Continue For
                            End If
                            ' Missing DBConnectInfo and RelationStatistics are filled with new
                            ' objects on the package, so a new row always gets empty-string
                            ' connection fields, an empty permission dictionary and step
                            ' statistics copied from them.
                            If .DBConnectInfo Is Nothing Then
                                .DBConnectInfo = New MELRADEXFileIOShared.DBConnectInfo
                                .DBConnectInfo.DBGuid = .DBGuid
                            End If

                            If .RelationStatistics Is Nothing Then
                                .RelationStatistics = New MELRADEXFileIOShared.JobStatistics
                            End If

                            ' Only identity fields are set here; the rest is filled from the
                            ' package before the row is inserted at the end.
                            item = New JobStatusItem
                            bInsertNewRow = True

                            item.DBGuid = .DBGuid
                            item.ScheduleId = .ScheduleId
                            item.JobKey = .JobKey
                        End If
                        With item
                            .RuleSetId = pkg.RuleSetId
                            .JobId = pkg.JobId
                            If (pkg.Flags And StatusPackage.StatusPackageFlags.IsGroup) Then
                                .IsGroup = True
                            End If
                            ' ProductId comes from the set that owns the sending service;
                            ' RemoveDisconnectedSchedulers uses it to choose which sets to search.
                            .ProductId = ServiceItem.ParentClass.clsMELRADEXComConfig.ProductId
							.ComServiceId = ServiceItem.ComServerGuid

							.IsSyncEndpoint = (pkg.Flags And StatusPackage.StatusPackageFlags.IsSyncEndpoint) <> 0
							.IsSQLProtect = (pkg.Flags And StatusPackage.StatusPackageFlags.IsSQLProtect) <> 0
                        End With
						' Prompt flags are taken only from SSA packages; packages from other
						' publishers leave the existing prompt settings as they are.
						If .PublisherType = DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSA Then
							item.PromptForStartComment = (.Flags And StatusPackage.StatusPackageFlags.PromptForStartComment) <> 0
							item.PromptForStopComment = (.Flags And StatusPackage.StatusPackageFlags.PromptForStopComment) <> 0
							If item.PromptForStartComment Then
								If .JobStatus IsNot Nothing Then
									item.PromptForStartMessage = .JobStatus.PromptForStartMessage
								End If
								If Len(item.PromptForStartMessage) = 0 Then
									item.PromptForStartMessage = "Enter an authorization code to start this job. "
								End If
							Else
								item.PromptForStartMessage = ""
							End If
							If item.PromptForStopComment Then
								If .JobStatus IsNot Nothing Then
									item.PromptForStopMessage = .JobStatus.PromptForStopMessage
								End If
								If Len(item.PromptForStopMessage) = 0 Then
									item.PromptForStopMessage = "Enter an authorization code to stop this job. "
								End If
							Else
								item.PromptForStopMessage = ""
							End If
						End If

                        ' The publisher's machine name is added to SchedulerList in upper case and
                        ' mapped to the sending service's id. This is skipped when the row is a
                        ' sync endpoint and the publisher is SSS. A name already present keeps its
                        ' first mapping.
                        If Len(.PublisherMachine) > 0 AndAlso (Not item.IsSyncEndpoint OrElse .PublisherType <> MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSS) Then
                            ' Publisher is something other than a remote scheduler

                            ' Add Scheduler to the list of schedulers that published status for this job
                            .PublisherMachine = .PublisherMachine.ToUpperInvariant
                            If Not item.SchedulerList.ContainsKey(.PublisherMachine) Then
                                item.SchedulerList.Add(.PublisherMachine, ServiceItem.ComServerGuid)
                                item.SchedulerListChanged()

                            End If
                        End If
                        ' SchedTotalAlerts prefers the unresolved total from the L statistics,
                        ' then the classic total. When the package has neither, an empty
                        ' JobStatistics is attached so the copy below still runs.
                        If .PublisherType = MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSA Then
                            ' This is a local status package received from SSA directly
                            If .JobStatisticsL IsNot Nothing Then
                                item.SchedTotalAlerts = .JobStatisticsL.TotalUnresolvedAlerts
                            ElseIf .JobStatistics IsNot Nothing Then
                                item.SchedTotalAlerts = .JobStatistics.TotalAlerts
                            Else
                                .JobStatistics = New MELRADEXFileIOShared.JobStatistics
                            End If
                            ' A final, not busy, SSA status for a non-endpoint row ends here: the
                            ' row is inserted or its change is announced, and all field copies
                            ' below are skipped. Busy SSA statuses continue to the full copy.
                            If .JobStatus IsNot Nothing AndAlso Not item.IsSyncEndpoint AndAlso Not MELRADEXEnums.JobObjectStatusIsBusy(.JobStatus.JobStatus) Then
                                ' This is a final status package and was minimaly processed from an object change
                                ' Insert missing details returned by SSS before reaching this point
                                ' Detect a new item
                                ' Job has completed. Undisplay the processing indicator
                                If bInsertNewRow Then ' Insert the new row (item is fully populated now)
                                    InsertNewStatusRow(Key, item)
                                Else 'Not bInsertNewRow
                                    'Update an existing row
                                    If item.HasChanges Then
                                        If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg("Updated from Scheduler: " & item.ToString(), True, True)
                                        End If
                                        item.HasChanges = False
                                        RaiseEvent StatusItemChanged(item)
                                    Else
                                        If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No change to status for EntKey={0}", item.EntKey), True, True)
                                        End If
                                    End If
                                End If
                                Continue For ' Continue this loop if we processed a status from SSA
                            End If
                        End If
                        ' StatusLine1 examples: an empty Messages with ScanSubFolder "Docs" gives
                        ' "Scanning: Docs"; Messages "Copying" with the same folder gives
                        ' "Copying", a CR LF, then "Scanning: Docs"; both empty gives an empty
                        ' line.
                        If Len(.Messages) = 0 Then
                            If Len(.ScanSubFolder) > 0 Then
                                item.StatusLine1 = String.Format("Scanning: {0}", .ScanSubFolder)
                            Else
                                item.StatusLine1 = ""
                            End If
                        Else
                            item.StatusLine1 = .Messages
                            If Len(.ScanSubFolder) > 0 Then
                                item.StatusLine1 &= vbCrLf & String.Format("Scanning: {0}", .ScanSubFolder)
                            End If
                        End If
                        If .DBConnectInfo IsNot Nothing Then
                            ' Nothing values become empty strings, so after a package with
                            ' connection info these text fields never hold Nothing.
                            item.JetPath = If(.DBConnectInfo.JetPath, "")
                            item.Register1 = If(.DBConnectInfo.Register1, "")
                            item.Register2 = If(.DBConnectInfo.Register2, "")
                            item.SQLDBName = If(.DBConnectInfo.SQLDBName, "")
                            item.SQLFailServer = If(.DBConnectInfo.SQLFailServer, "")
                            item.SQLServerName = If(.DBConnectInfo.SQLServerName, "")

                            ' PermissionsGroups(i) pairs with PermissionsGranted(i), and the
                            ' dictionary is rebuilt from scratch each time; a repeated group name
                            ' makes Dictionary.Add throw, which ends the batch. Without permission
                            ' arrays, an existing dictionary is kept, and an empty one is created
                            ' only if the row has none.
                            If .DBConnectInfo.PermissionsGranted IsNot Nothing Then
                                item.GroupPermissions = New Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags)(.DBConnectInfo.PermissionsGranted.Length)
                                With .DBConnectInfo
                                    For i As Integer = 0 To .PermissionsGranted.Length - 1
                                        item.GroupPermissions.Add(.PermissionsGroups(i), .PermissionsGranted(i))
                                    Next
                                End With
                            ElseIf item.GroupPermissions Is Nothing Then
                                item.GroupPermissions = New Dictionary(Of String, PelneVex.MELRADEXEnums.PermissionGrantedFlags)
                            End If
                        End If
                        If .JobStatus IsNot Nothing Then
                            item.StepNum = .JobStatus.CurStep
                            item.ExecId = .JobStatus.ExecId
                            ' A nonzero MFTExecId replaces ExecId.
                            If .JobStatus.MFTExecId <> 0 Then
                                item.ExecId = .JobStatus.MFTExecId
                            End If
                            item.DesktopFolderId = .JobStatus.FolderId
                            item.DesktopFolderIdGuid = .JobStatus.DesktopFolderId
                            If item.DesktopFolderIdGuid = Guid.Empty Then
                                ' A missing folder GUID is built from the numeric FolderId as
                                ' eight hex digits followed by zeros; for example, FolderId 26
                                ' gives 0000001A-0000-0000-0000-000000000000. FolderId 0 yields
                                ' Guid.Empty, which together with DesktopFolderId 0 places the job
                                ' at the root of the tree.
                                item.DesktopFolderIdGuid = New Guid(String.Format("{0:X8}-0000-0000-0000-000000000000", .JobStatus.FolderId))
                            End If
                            item.DesktopFolderName = .JobStatus.DesktopFolderName

                            item.JobCompletedTime = .JobStatus.JobCompletedTime
                            item.RootsStartTime = .JobStatus.RelationStartTime

                            item.ScheduleName = .JobStatus.JobName
							item.JobStartTime = .JobStatus.JobStartTime
							item.JobType = .JobStatus.JobType
							item.NextExecution = .JobStatus.NextExecution
                            item.NumSteps = .JobStatus.NumSteps
                            item.RelationId = .JobStatus.RelationId
                            item.RelationName = .JobStatus.RelationName
                            item.RuleSetSeq = .JobStatus.RuleSetSeq
                            item.ScheduleId = .JobStatus.ScheduleId
                            item.ServerName = .JobStatus.ServerName
                            If .PublisherType = DorleTra.MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSA Then
                                item.PreferredSchedulerName = .JobStatus.PreferredSchedulerName
                            End If
                            ' Only a group with a relation start time counts as having its own
                            ' schedule.
                            item.HasGroupSchedule = item.IsGroup AndAlso .JobStatus.RelationStartTime <> MELRADEXCommon.NullDate
                            item.JobStatus = .JobStatus.JobStatus
                        End If
                        With item
                            ' For a finished row with a completion time, the elapsed time is
                            ' completion minus start; for a running row, it is the batch's UTC
                            ' time minus start. Example: start 10:00:00 and completion 10:05:30
                            ' display "00:05:30". Without a start time, the display is "00:00:00".
                            If Not MELRADEXEnums.JobObjectStatusIsBusy(.JobStatus) AndAlso .JobCompletedTime > MELRADEXCommon.NullDate Then
                                If .JobStartTime > MELRADEXCommon.NullDate Then
                                    Dim ts As TimeSpan = .JobCompletedTime - .JobStartTime
                                    ' Round to nearest second
                                    ts = DorleTra.MELRADEXCommon.RoundSeconds(ts, 1)
                                    item.ElapsedTimeDisplay = ts.ToString
                                Else
                                    item.ElapsedTimeDisplay = TimeSpan.Zero.ToString()
                                End If
                            Else
                                If .JobStartTime > MELRADEXCommon.NullDate Then
                                    Dim ts As TimeSpan = CurrentTime - .JobStartTime
                                    ' Round to nearest second
                                    ts = DorleTra.MELRADEXCommon.RoundSeconds(ts, 1)
                                    item.ElapsedTimeDisplay = ts.ToString
                                Else
                                    item.ElapsedTimeDisplay = TimeSpan.Zero.ToString()
                                End If
                            End If
                        End With
                        ' Classic statistics add files and folders for each column, and NumErrors
                        ' takes the warning count. TotalAlerts adds the scheduler's count kept in
                        ' SchedTotalAlerts to this package's NumAlerts; for example, 4 + 3 gives
                        ' 7.
                        If .JobStatistics IsNot Nothing Then
                            item.BytesCopied = .JobStatistics.BytesCopied
                            item.ItemsAdded = .JobStatistics.FilesAdded + .JobStatistics.FoldersAdded
                            item.ItemsAltered = .JobStatistics.FilesAltered + .JobStatistics.FoldersAltered
                            item.ItemsDeleted = .JobStatistics.FilesDeleted + .JobStatistics.FoldersDeleted
                            item.ItemsReplaced = .JobStatistics.FilesReplaced
                            item.ItemsScanned = .JobStatistics.FilesScanned + .JobStatistics.FoldersScanned
                            item.NumJrnlEvents = .JobStatistics.JournalItemsProcessed
                            item.NumJrnlSkipped = .JobStatistics.JournalItemsSkipped
                            item.NumActiveTasks = .JobStatistics.NumActiveTasks
                            item.NumAlerts = .JobStatistics.NumAlerts
                            item.NumExceptions = .JobStatistics.NumExceptions
                            item.NumLocks = .JobStatistics.NumLocks
                            item.NumResolvedAlerts = .JobStatistics.NumResolvedAlerts
                            item.NumErrors = .JobStatistics.NumWarnings
                            item.QueuedFolderItems = .JobStatistics.QueuedFolderItems
                            item.QueuedJrnlEvents = .JobStatistics.QueuedJrnlEvents
                            item.TotalAlerts = item.SchedTotalAlerts + .JobStatistics.NumAlerts

                        End If
                        ' L statistics are applied after the classic ones and overwrite the shared
                        ' columns. The queued folder and journal counts are set to 0, and
                        ' TotalAlerts is taken from the unresolved total instead of a sum.
                        If .JobStatisticsL IsNot Nothing Then
                            item.BytesCopied = .JobStatisticsL.BytesCopied
                            item.ItemsAdded = .JobStatisticsL.ItemsAdded
                            item.ItemsAltered = .JobStatisticsL.ItemsAltered
                            item.ItemsDeleted = .JobStatisticsL.ItemsDeleted
                            item.ItemsReplaced = .JobStatisticsL.ItemsReplaced
                            item.ItemsScanned = .JobStatisticsL.ItemsScanned
                            item.NumActiveTasks = .JobStatisticsL.NumActiveActions
                            item.NumAlerts = .JobStatisticsL.NumUnresolvedAlerts
                            item.NumErrors = .JobStatisticsL.NumWarnings
                            item.NumExceptions = .JobStatisticsL.NumExceptions
                            item.NumJrnlEvents = .JobStatisticsL.JournalItemsProcessed
                            item.NumJrnlSkipped = .JobStatisticsL.JournalItemsSkipped
                            item.NumLocks = .JobStatisticsL.NumLocks
                            item.NumResolvedAlerts = .JobStatisticsL.NumResolvedAlerts
                            item.QueuedFolderItems = 0
                            item.QueuedJrnlEvents = 0
                            item.TotalAlerts = .JobStatisticsL.TotalUnresolvedAlerts

                            item.BytesTransmitted = .JobStatisticsL.BytesTransmitted
                            item.FileStateCompares = .JobStatisticsL.FileStateCompares
                            item.FoldersScanned = .JobStatisticsL.FoldersScanned
                            item.NumActiveFileStateScans = .JobStatisticsL.NumActiveFileStateScans
                            item.NumActiveFolderScans = .JobStatisticsL.NumActiveFolderScans
                            item.NumQueuedInDBToolTip = String.Format("Queued {0:n0} Copies, {1:n0} Deletes, {2:n0} Alters", .JobStatisticsL.QueuedCopies, .JobStatisticsL.QueuedDeletes, .JobStatisticsL.QueuedAlters)
                            ' QueuedActions adds copies, deletes and alters: 3 copies, 1 delete
                            ' and 2 alters give 6, with the tooltip "Queued 3 Copies, 1 Deletes, 2
                            ' Alters".
                            item.QueuedActions = .JobStatisticsL.QueuedCopies + .JobStatisticsL.QueuedDeletes + .JobStatisticsL.QueuedAlters
                            item.QueuedDestBytes = .JobStatisticsL.QueuedDestBytes
                            item.QueuedFileStateScans = .JobStatisticsL.QueuedFileStateScans
                            item.QueuedFolderScans = .JobStatisticsL.QueuedFolderScans
                            item.QueuedRetries = .JobStatisticsL.QueuedRetries

                            ' The tooltip is cleared when the row reports no active scans.
                            ' Otherwise it lists the folder and state scan counts, for example "2
                            ' Active Folder Scans, 1 Active State Scans".
                            If item.NumActiveScans = 0 Then
                                item.NumActiveScansToolTip = Nothing
                            Else
                                item.NumActiveScansToolTip = String.Format("{0:n0} Active Folder Scans, {1:n0} Active State Scans", .JobStatisticsL.NumActiveFolderScans, .JobStatisticsL.NumActiveFileStateScans)
                            End If

                        End If
                        ' Step columns come from RelationStatistics, which every new row has
                        ' because an empty one was attached above.
                        If .RelationStatistics IsNot Nothing Then
                            item.BytesCopiedStep = .RelationStatistics.BytesCopied
                            item.ItemsAddedStep = .RelationStatistics.FilesAdded + .RelationStatistics.FoldersAdded
                            item.ItemsAlteredStep = .RelationStatistics.FilesAltered + .RelationStatistics.FoldersAltered
                            item.ItemsDeletedStep = .RelationStatistics.FilesDeleted + .RelationStatistics.FoldersDeleted
                            item.ItemsReplacedStep = .RelationStatistics.FilesReplaced
                            item.ItemsScannedStep = .RelationStatistics.FilesScanned + .RelationStatistics.FoldersScanned
                        End If

                        If bInsertNewRow Then ' Insert the new row (item is fully populated now)
                            InsertNewStatusRow(Key, item)
                        Else 'Not bInsertNewRow
                            'Update an existing row
                            If item.HasChanges Then
                                If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg("Updated: " & item.ToString(), True, True)
                                End If
                                ' HasChanges is reset before the event is raised, so a handler
                                ' that reads the item sees it as current. An unchanged package
                                ' produces only a log line.
                                item.HasChanges = False
                                RaiseEvent StatusItemChanged(item)
                            Else
                                If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No change to status for EntKey={0}", item.EntKey), True, True)
                                End If
                            End If
                        End If


                    End SyncLock
                End With
            Next


        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertNotify(ex)
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Sub

    Private Sub JobStatusRootTreeItems_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles JobStatusRootTreeItems.CollectionChanged
        RaiseEvent StatusItemListChanged(e)
    End Sub

    ''' <summary>
    ''' Handles the object changes embedded in status packages. Group records go to
    ''' ProcessGroupChange; job, task and folder records delete rows, refresh prompts and may start
    ''' a narrowed status query. The return value is reassigned for each change, so it reflects the
    ''' last group change or deletion handled. Exceptions are logged and rethrown, which ends the
    ''' caller's batch.
    ''' </summary>
    Private Function ProcessObjectChanges(ObjectChangeList As List(Of ObjectChange)) As Boolean
        Dim iMethodNdx As Integer
        ProcessObjectChanges = False
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name, MELRADEXCommon.TraceFilters.TraceFilterDefault)

            For Each ObjectChange As ObjectChange In ObjectChangeList
                With ObjectChange
                    If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                        DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg("Processing: " & ObjectChange.ToString(), True, True)
                    End If

                    If .PropertyType = MELRADEXEnums.PropertyPageTypes.eJobGroupStatus Then
                        ' Process Group Status
                        If .JobGroup IsNot Nothing Then
                            ProcessObjectChanges = ProcessGroupChange(.JobGroup)
                        End If
                    ElseIf .PropertyType = MELRADEXEnums.PropertyPageTypes.eJobStatus OrElse
                            .PropertyType = MELRADEXEnums.PropertyPageTypes.eTaskStatus OrElse
                            .PropertyType = MELRADEXEnums.PropertyPageTypes.eFolderStatus Then
                        ' Same key rule as the object-change handler: when both ScheduleId and
                        ' RuleSetId are empty, the negated RelationId is used, so RelationId 7
                        ' gives schedule key -7.
                        Dim iSchedId As Integer = .ScheduleId
                        If .ScheduleId = 0 AndAlso .RuleSetId = Guid.Empty Then
                            iSchedId = -.RelationId
                        End If
                        Dim strJobKey As String = JobStatusItem.CreateJobKey(iSchedId, .DBGuid, .RuleSetId)
                        If (.Flags And ObjectChange.ObjectChangeFlags.Deleted) Then
                            ' Status object was deleted. Remove it from the lists
                            RemoveStatusItem(strJobKey)
                            ProcessObjectChanges = True ' Indicate a change in the list
                        Else

                            ProcessObjectChange(strJobKey, ObjectChange)

                            If .RuleSetId = Guid.Empty Then
                                ' AndAlso binds tighter than OrElse, so the query starts when the
                                ' status is neither Canceled nor Idle, or whenever SSA published
                                ' it. Example: Idle from a non-SSA publisher starts nothing, while
                                ' any other status from any publisher starts a query.
                                If .NewStatus <> MELRADEXEnums.JobObjectStatus.Canceled AndAlso
                                    .NewStatus <> MELRADEXEnums.JobObjectStatus.Idle OrElse
                                    .PublisherType = MELRADEXCommon.MELRADEXProgramIds.MELRADEX_PROGID_SSA Then
                                    ' The ids are copied into locals so the task passes this
                                    ' change's values to AskSchedulersForJobsStatus, which narrows
                                    ' the forced query to that schedule and relation.
                                    Dim iScheduleId As Integer = .ScheduleId
                                    Dim iRelationId As Integer = .RelationId
                                    Task.Factory.StartNew(Sub()
                                                              AskSchedulersForJobsStatus(True, iScheduleId, iRelationId)
                                                          End Sub)
                                End If
                            End If
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
        End Try
    End Function

    ''' <summary>
    ''' Creates, updates, moves or deletes the tree row for one job group. It returns True only when
    ''' the group was deleted, whether known or not; inserts and updates return False.
    ''' </summary>
    Private Function ProcessGroupChange(GroupStatus As JobGroupStatus) As Boolean
        ProcessGroupChange = False
        If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
            DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg(GroupStatus.ToString(), True, True)
        End If
        Dim strGroupKey As String = JobStatusItem.CreateGroupKey(GroupStatus.DBGuid, GroupStatus.GroupId, GroupStatus.GroupIdGuid)
        Dim item As JobStatusItem = Nothing
        Dim bInsertNewRow As Boolean = False
        ' A group seen for the first time gets a row whose ScheduleId and RuleSetId hold the
        ' group's own ids and whose folder ids hold the parent's ids, which is what
        ' FindParentWithChildrenToUpdate compares.
        If Not m_JobStatusByKey.TryGetValue(strGroupKey, item) Then
            If (GroupStatus.Flags And JobGroupStatus.GroupObjectStatusFlags.Deleted) Then
                ' An item we know nothing about was deleted. Ignore it.
                Return True ' Indicate a change in the list
            Else
                'Not found, create a new ssItem from scratch and add to list box
                item = New JobStatusItem
                With item
                    .DBGuid = GroupStatus.DBGuid
                    .DesktopFolderId = GroupStatus.ParentGroupId
                    .DesktopFolderIdGuid = GroupStatus.ParentGroupIdGuid
                    .HasGroupSchedule = (GroupStatus.Flags And JobGroupStatus.GroupObjectStatusFlags.IsScheduled) <> 0
                    .IsGroup = True
                    .JobType = MELRADEXEnums.SyncObjectTypes.eGroup
                    .RuleSetId = GroupStatus.GroupIdGuid
                    .ScheduleId = GroupStatus.GroupId
                End With
                ' A New group was inserted. Add it to the list
                bInsertNewRow = True
            End If

        Else
            If (GroupStatus.Flags And JobGroupStatus.GroupObjectStatusFlags.Deleted) Then
                ' Something deleted a module that we knew about
                DeleteJobGroup(strGroupKey, item)
                Return True ' Indicate a change in the list
            End If
            ' We found the existing Status item and will update it
        End If
        With item
            .DesktopFolderName = GroupStatus.GroupName
            .ScheduleName = .DesktopFolderName
            .JobStatus = GroupStatus.ObjectStatus
            ' Name and status are refreshed on every update. An existing group whose parent is
            ' unchanged stops here. A group whose parent differs is taken out of the index and
            ' tree, given its new parent ids and reinserted, and it keeps its own Children
            ' collection.
            If bInsertNewRow Then
                ' Let code below add this to the collection
            ElseIf (item.ParentNode Is Nothing AndAlso GroupStatus.ParentGroupId = 0 AndAlso GroupStatus.ParentGroupIdGuid = Guid.Empty) OrElse
                   (item.ParentNode IsNot Nothing AndAlso GroupStatus.ParentGroupId = item.ParentNode.ScheduleId AndAlso GroupStatus.ParentGroupIdGuid = item.ParentNode.RuleSetId) Then
                ' No change in parent
                Exit Function
            Else
                ' Move group
                DeleteJobGroup(strGroupKey, item)
                .DesktopFolderId = GroupStatus.ParentGroupId
                .DesktopFolderIdGuid = GroupStatus.ParentGroupIdGuid
            End If
            If DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.LogIsActive Then
                DorleTra.MELRADEXCommon.cMELRADEX.cMELRADEXLog.InsertMsg("Adding JobStatusItem Group for Tree: " & Environment.NewLine & item.ToString(), True, True)
            End If
            ' Reinsertion works because DeleteJobGroup removed the key first, and
            ' InsertNewStatusRow ignores keys that are already present. A new or moved group is
            ' queued for the tree only in MFT mode.
            InsertNewStatusRow(strGroupKey, item)

        End With
    End Function

    ''' <summary>
    ''' Searches one whole level before descending: each group at this level is compared on
    ''' ScheduleId, RuleSetId and DBGuid, and then each group's Children is searched in order.
    ''' Returns Nothing when no group below ListToSearch matches.
    ''' </summary>
    Private Function FindParentWithChildrenToUpdate(DBGuid As Guid, ParentGroupId As Integer, ParentGroupIdGuid As Guid, ListToSearch As ObservableCollection(Of JobStatusItem)) As JobStatusItem
        FindParentWithChildrenToUpdate = Nothing
        Dim FolderList As New List(Of JobStatusItem)
        For Each item As JobStatusItem In ListToSearch
            If item.IsGroup Then
                If item.ScheduleId = ParentGroupId AndAlso item.RuleSetId = ParentGroupIdGuid AndAlso item.DBGuid = DBGuid Then
                    Return item
                End If
                FolderList.Add(item)
            End If
        Next
        ' Recurse for all child folders
        For Each item As JobStatusItem In FolderList
            Dim LiFound As JobStatusItem = FindParentWithChildrenToUpdate(DBGuid, ParentGroupId, ParentGroupIdGuid, item.Children)
            If LiFound IsNot Nothing Then
                Return LiFound
            End If
        Next
    End Function


    ''' <summary>
    ''' Takes a group out of the key index and out of its parent collection, leaving its own
    ''' Children attached to it.
    ''' </summary>
    Private Sub DeleteJobGroup(GroupKey As String, JobStatusForGroup As JobStatusItem)
        m_JobStatusByKey.Remove(GroupKey)
        If JobStatusForGroup.ParentNode Is Nothing Then
            JobStatusRootTreeItems.Remove(JobStatusForGroup)
        Else
            JobStatusForGroup.ParentNode.Children.Remove(JobStatusForGroup)
            JobStatusForGroup.ParentNode.ChildrenListUpdated()
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds StatusErrorMessages from the offline set under m_LockAskSched. Only items with a
    ''' scheduler are listed. In MFT mode the label is "MFT Hub"; otherwise it is "Scheduler" when
    ''' the status link is up and "SureSync Agent" when it is down.
    ''' </summary>
    Private Sub UpdateOfflineList()
        Dim iMethodNdx As Integer
        Try
            iMethodNdx = DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name, MELRADEXCommon.TraceFilters.TraceFilterDefault)
            m_LockAskSched.WaitOne()

            Dim sDisconnected As String = ""
            For Each itm In m_OfflineSchedulerList
                If itm.HasScheduler Then
                    If DorleTra.MELRADEXCommon.cMELRADEX.IsMFT Then
                        sDisconnected &= "MFT Hub  " & itm.ComServerName & ", "
                    Else
                        If itm.StatusConnected Then
                            sDisconnected &= "Scheduler " & itm.ComServerName & ", "
                        Else
                            sDisconnected &= "SureSync Agent " & itm.ComServerName & ", "
                        End If
                    End If
                End If
            Next
            If Len(sDisconnected) > 0 Then
                ' Drops the trailing ", " and lists names in the set's enumeration order; for
                ' example, SCHED1 and AGENT2 become "Offline: Scheduler SCHED1, SureSync Agent
                ' AGENT2". An empty set yields an empty string, which clears the message.
                sDisconnected = "Offline: " & sDisconnected.Substring(0, Len(sDisconnected) - 2)
            End If
            Me.StatusErrorMessages = sDisconnected

        Catch ex As Exception
            DorleTra.MELRADEXCommon.MELRADEX_AssertErrAttach(ex)
        Finally
            DorleTra.MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
            m_LockAskSched.ReleaseMutex()
        End Try
    End Sub

    Private Sub m_Timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        ' Stopping first keeps the timer from firing again while the poll runs;
        ' AskSchedulersForJobsStatus starts it again when the poll finishes.
        m_Timer.Stop()
        ' Timer polls pass ForceJobQuery False, so connected schedulers that are not marked
        ' offline get only a GetAgentStatus request.
        Task.Factory.StartNew(Sub()
                                  AskSchedulersForJobsStatus(False)

                              End Sub)
    End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls
	''' <summary>
	''' Only the first call with disposing True does any work. disposedValue is set before the timer
	''' is stopped, so a poll that finishes afterwards does not restart the timer. Each service set
	''' is then disposed and the list emptied.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				Me.disposedValue = True
				m_Timer.Stop()
				m_Timer.Dispose()

				Dim iMethodNdx As Integer

				Try
					iMethodNdx = MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", MELRADEXCommon.TraceFilters.TraceFilterDefault)
					For Each set1 In ServiceSets
						set1.Dispose()
					Next

					Me.ServiceSets.Clear()
				Catch ex As Exception
					MELRADEXCommon.MELRADEX_AssertNotify(ex)
				Finally
					MELRADEXCommon.cMELRADEX.MELRADEX_RoutinePop(iMethodNdx)
				End Try

			End If

		End If
		' A call with disposing False only sets the flag; it stops neither the timer nor the
		' service sets.
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
