#Region "Imports statements"

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports SyviRel
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports PelneVex
Imports RalveTec

#End Region

Partial Public Class MELRADEXStatus
	Inherits MELRADEXServiceBase
	Implements ISPIStatus, IDisposable

	''' <summary>
	''' Called with a bit set of GetConfiguration options and returns the configuration dataset as
	''' XML, or Nothing when that dataset has no service rows. Errors reach the caller as a
	''' FaultException. With AllConfig the validated clone is returned whole. Otherwise a reduced
	''' dataset is built for the requesting machine: source services with their routable agents, the
	''' requester's own service, and re-homed copies of the local machine's routed connections to
	''' source services.
	''' </summary>
	Public Function GetConfiguration(Options As Int32) As String Implements ISPIStatus.GetConfiguration
		' A Static local keeps one value across calls. It becomes the DBGUID of the
		' SourceDatabases row and of each service row added to the reduced dataset.
		Static ZeroGUID As New Guid("{16F6B3D7-09F9-488B-A8C7-2C22DBD8E1F9}")

		Dim MELRADEX_Ndx As Integer

		Dim XMLSvcConfig As String = Nothing

		Try
			' The log task id is set before the routine push, so that everything this call logs
			' carries the service's task id.
			cMELRADEX.LogTaskId = m_ServiceLogTaskId
			MELRADEX_Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetConfiguration", -2)

			' The Int32 is reinterpreted as the options enum. Below it is compared for equality
			' with AllConfig and also tested bit by bit for SourceService.
			Dim MELRADEXGetConfigurationOptions As CommandRequest.GetConfigurationOptions = DirectCast(Options, CommandRequest.GetConfigurationOptions)

			Dim RequestingMachine As String = ""
			Dim RequestingApp As String = ""
			Dim RequestingId As Guid
			' Fills in the requester's identity from the call's headers. RequestingMachine later
			' names the destination service that is looked up or created.
			ExtractHeaderValues(RequestingId, RequestingApp, RequestingMachine)
			If cMELRADEX.cMELRADEXLog.LogIsActive Then
				cMELRADEX.cMELRADEXLog.InsertMsg($"Options={MELRADEXGetConfigurationOptions}, SourceMachine={RequestingMachine}", True, True)
			End If

			'Handles all cases below.  No matter how many servers are defined in Option, this clone of all servers
			' will have been created, copied, and validated.
			Dim CloneConfig As New DBAgentConfig
			CloneConfig = m_clsMELRADEXComConfig.CloneConfigDataset

			If cMELRADEX.cMELRADEXLog.LogIsActive Then
				' The full dataset dump is written only in debug mode or when bit value 128 is set
				' in the log detail level.
				If cMELRADEX.DebugMode OrElse (cMELRADEX.cMELRADEXLog.DetailLevel And 128) <> 0 Then
					cMELRADEX.cMELRADEXLog.InsertMsg("From CloneConfigDataset: " & Environment.NewLine &
										   MELRADEXAdoNet.DisplayDatasetRows(CloneConfig, True), True, True)
				End If
			End If

			'Then operate against the cloned dataset
			m_clsMELRADEXComConfig.ValidateConfigDB(CloneConfig)

			' AcceptChanges commits whatever the validation changed, so every row starts out
			' Unchanged. Setting EnforceConstraints to True checks the constraints again and
			' throws when a row breaks them.
			CloneConfig.AcceptChanges()
			CloneConfig.EnforceConstraints = True

			Dim NewConfig As DBAgentConfig
			' Only an exact AllConfig value returns the whole clone. Any other combination, even
			' one that includes SourceService, builds the reduced dataset.
			If MELRADEXGetConfigurationOptions = CommandRequest.GetConfigurationOptions.AllConfig Then
				NewConfig = CloneConfig
			Else
				NewConfig = New DBAgentConfig
				'Every dataset must contain a source database table row
				Dim sdbR As DBAgentConfig.SourceDatabasesRow = NewConfig.SourceDatabases.NewSourceDatabasesRow
				sdbR.AlterDate = DateTime.UtcNow
				' DBDateZero is set to the fixed base date of 1 January 1900.
				sdbR.DBDateZero = New Date(1900, 1, 1)
				sdbR.DBGUID = ZeroGUID
				sdbR.Description = "GetConfiguration dataset"
				sdbR.Flags = 0
				sdbR.SchemaVersion = m_clsMELRADEXComConfig.DBSchemaVersion
				NewConfig.SourceDatabases.AddSourceDatabasesRow(sdbR)

				'Copy the source services and their routable agents
				For Each srcSvc As DBAgentConfig.ServiceConfigsRow In CloneConfig.ServiceConfigs.Rows
					' A service is copied only when the caller asked for source services and the
					' row itself has the Source flag set.
					If (CInt(MELRADEXGetConfigurationOptions) And CommandRequest.GetConfigurationOptions.SourceService) <> 0 _
					AndAlso (srcSvc.Flags And ServerFlags.Source) <> 0 Then

						' Names are compared in upper case, so "hostA" and "HOSTA" give only one
						' copied row.
						Dim srcName As String = srcSvc.ComputerName.ToUpperInvariant

						'Before adding each row, see if we already have it -- if so, skip this row
						If Not (From s As DBAgentConfig.ServiceConfigsRow In NewConfig.ServiceConfigs
								Where s.ComputerName.ToUpperInvariant = srcName
								Select True).FirstOrDefault Then

							'Add the source server to the new dataset
							Dim csR As DBAgentConfig.ServiceConfigsRow = NewConfig.ServiceConfigs.NewServiceConfigsRow
							' CopyDataRow brings over every column. The next lines then replace
							' the identity, clear the ApprovalValid bit and give the row a new
							' key, so the copy never shares an id with the original.
							MELRADEXAdoNet.CopyDataRow(CloneConfig.ServiceConfigs, srcSvc, csR)
							csR.DBGUID = ZeroGUID
							csR.Flags = csR.Flags And Not ServerFlags.ApprovalValid
							csR.ServiceConfigId = Guid.NewGuid
							NewConfig.ServiceConfigs.AddServiceConfigsRow(csR)

							'Also copy all routable agent configurations for the source service
							For Each aR As DBAgentConfig.AgentConfigsRow In srcSvc.GetAgentConfigsRows
								' Only agents with the Routable bit are copied. Each copy points
								' at the new service's id and gains RoutingConfiged.
								If (aR.Flags And AgentConfigFlags.Routable) <> 0 Then
									Dim acR As DBAgentConfig.AgentConfigsRow = NewConfig.AgentConfigs.NewAgentConfigsRow
									MELRADEXAdoNet.CopyDataRow(CloneConfig.AgentConfigs, aR, acR)
									acR.AgentConfigId = Guid.NewGuid
									acR.ServiceConfigId = csR.ServiceConfigId
									acR.Flags = acR.Flags Or AgentConfigFlags.RoutingConfiged
									NewConfig.AgentConfigs.AddAgentConfigsRow(acR)
								End If
							Next
						End If
					End If
				Next

				'Always copy the requested destination service
				Dim SourceMachine As String = RequestingMachine.ToUpperInvariant
				' NewConfig is searched first, because the requester may already have been added
				' as a source service in the loop above.
				Dim destSrvR As DBAgentConfig.ServiceConfigsRow =
					(From s As DBAgentConfig.ServiceConfigsRow In NewConfig.ServiceConfigs
					 Where
					 s.ComputerName.ToUpperInvariant = SourceMachine
					 Select s).FirstOrDefault
				If destSrvR Is Nothing Then
					destSrvR = NewConfig.ServiceConfigs.NewServiceConfigsRow
					Dim cfgSvr As DBAgentConfig.ServiceConfigsRow = (From srv As DBAgentConfig.ServiceConfigsRow In CloneConfig.ServiceConfigs
																	 Where
																	 ' When several source rows share this name, ordering
																	 ' by DBGUID makes the choice of the first one
																	 ' repeatable.
																	 srv.ComputerName.ToUpperInvariant = SourceMachine _
																	 AndAlso (srv.Flags And ServerFlags.Source) _
																	 = ServerFlags.Source
																	 Order By srv.DBGUID
																	 Select srv).FirstOrDefault
					If cfgSvr IsNot Nothing Then
						MELRADEXAdoNet.CopyDataRow(CloneConfig.ServiceConfigs, cfgSvr, destSrvR)
						destSrvR.DBGUID = ZeroGUID
						destSrvR.Flags = destSrvR.Flags And Not ServerFlags.ApprovalValid
						destSrvR.ServiceConfigId = Guid.NewGuid
					Else
						'We should never do this, but just in case -- i.e., defaults
						destSrvR.AgentOptions = 0
						' These defaults are used when no source service of that name exists.
						' ComputerName keeps the requester's spelling, not the upper-cased form.
						destSrvR.AlterDate = DateTime.UtcNow
						destSrvR.AlterUser = "System"
						destSrvR.CertFindType = 7
						destSrvR.CertMatchValue = ""
						destSrvR.ComputerName = RequestingMachine
						destSrvR.DBGUID = ZeroGUID
						destSrvR.Flags = 0
						destSrvR.MaxDiskBusy = 0
						destSrvR.MaxFileCopies = 0
						destSrvR.SendIPAddress = ""
						destSrvR.ServerId = 0
						destSrvR.ServiceConfigId = Guid.NewGuid
						destSrvR.SID = ""
						destSrvR.SystemLimitBytesPerMS = 0
						destSrvR.SystemLimitPercentOfNet = 1
						destSrvR.TracePath = ""
						destSrvR.VersionMajor = 0
						destSrvR.VersionMinor = 0
					End If
					' The destination row is added in both branches, so the reduced dataset always
					' has at least one service row.
					NewConfig.ServiceConfigs.AddServiceConfigsRow(destSrvR)
				End If

				' The inner joins drop any connection whose source service, destination service or
				' route agent row is missing. Only connections that leave the local machine for a
				' source-flagged destination through a routable, non-inbound agent are kept.
				' ToList takes a snapshot before NewConfig is changed.
				For Each cRChk As DBAgentConfig.AgentConnectionsRow In
					(From c As DBAgentConfig.AgentConnectionsRow In CloneConfig.AgentConnections
					 Join s As DBAgentConfig.ServiceConfigsRow In CloneConfig.ServiceConfigs
					 On c.SourceServiceConfigId Equals
					 s.ServiceConfigId
					 Join d As DBAgentConfig.ServiceConfigsRow In CloneConfig.ServiceConfigs
					 On c.DestServiceConfigId Equals
					 d.ServiceConfigId
					 Join a As DBAgentConfig.AgentConfigsRow In CloneConfig.AgentConfigs
					 On c.RouteAgentConfigId Equals
					 a.AgentConfigId
					 Where
					 s.ComputerName.ToUpperInvariant = DorleTra.MachineName.LocalMachine.ComputerNameUpper AndAlso
					 (d.Flags And ServerFlags.Source) <> 0 AndAlso
					 a.BindingType <> BindingTypes.Inbound AndAlso
					 (a.Flags And AgentConfigFlags.Routable) <> 0
					 Select c).ToList

					Dim newCR As DBAgentConfig.AgentConnectionsRow = NewConfig.AgentConnections.NewAgentConnectionsRow
					MELRADEXAdoNet.CopyDataRow(CloneConfig.AgentConnections, cRChk, newCR)
					With newCR
						.ConnectionId = Guid.NewGuid
						.SendIPAddress = ""
						' The copied connection is re-homed: its source becomes the requester's
						' service row, and the local send address is cleared.
						.SourceServiceConfigId = destSrvR.ServiceConfigId
					End With

					' Get the routing agent config and its service
					Dim routeAgent = (From a As DBAgentConfig.AgentConfigsRow In CloneConfig.AgentConfigs
									  Join s As DBAgentConfig.ServiceConfigsRow In CloneConfig.ServiceConfigs
									  On a.ServiceConfigId Equals
									  s.ServiceConfigId
									  Where
									  a.AgentConfigId = cRChk.RouteAgentConfigId
									  Select a, s).FirstOrDefault

					'New server copy
					Dim srvR As DBAgentConfig.ServiceConfigsRow = (From s As DBAgentConfig.ServiceConfigsRow In NewConfig.ServiceConfigs
																   Where
																   s.ComputerName.ToUpperInvariant = routeAgent.s.ComputerName.ToUpperInvariant
																   Select s).FirstOrDefault
					' When the route service is not yet present, both it and the route agent are
					' copied, and the connection points to the new agent.
					If srvR Is Nothing Then
						srvR = NewConfig.ServiceConfigs.NewServiceConfigsRow
						MELRADEXAdoNet.CopyDataRow(CloneConfig.ServiceConfigs, routeAgent.s, srvR)
						srvR.DBGUID = ZeroGUID
						srvR.Flags = srvR.Flags And Not ServerFlags.ApprovalValid
						srvR.ServiceConfigId = Guid.NewGuid
						NewConfig.ServiceConfigs.AddServiceConfigsRow(srvR)
						'Copy the transmit agent into the new server
						Dim srcR As DBAgentConfig.AgentConfigsRow = NewConfig.AgentConfigs.NewAgentConfigsRow
						MELRADEXAdoNet.CopyDataRow(CloneConfig.AgentConfigs, routeAgent.a, srcR)
						With srcR
							.AgentConfigId = Guid.NewGuid
							.ServiceConfigId = srvR.ServiceConfigId
							.Flags = .Flags Or AgentConfigFlags.RoutingConfiged
							newCR.RouteAgentConfigId = .AgentConfigId
						End With

						'Add the new agent to the new dataset
						NewConfig.AgentConfigs.AddAgentConfigsRow(srcR)
					Else
						'New server exists
						Dim portNum As Integer = routeAgent.a.PortNumber
						' A port of 0 stands for the default TCP port, and an encryption type of 0
						' for the default type. For example, port 0 becomes DefaultTCPPort before
						' matching.
						If portNum = 0 Then
							portNum = m_clsMELRADEXComConfig.DefaultTCPPort
						End If
						Dim encType As Integer = 0
						encType = routeAgent.a.EncryptionType
						If encType = 0 Then
							encType = CInt(MELRADEXComConfigLib.ConnectionConfig.DefaultEncryptionType)
						End If
						'Is there a matching transmit agent
						Dim agR As DBAgentConfig.AgentConfigsRow = (From a As DBAgentConfig.AgentConfigsRow In NewConfig.AgentConfigs
																	Where
																	' An existing agent is reused only when it sits on
																	' the same service, is not Inbound, has the Outbound
																	' bit set, and has the same resolved port and
																	' encryption type.
																	a.ServiceConfigId = srvR.ServiceConfigId _
																	AndAlso
																	(a.BindingType <> BindingTypes.Inbound) _
																	AndAlso
																	(a.BindingType And BindingTypes.Outbound) _
																	= BindingTypes.Outbound _
																	AndAlso
																	a.PortNumber = portNum _
																	AndAlso
																	a.EncryptionType = encType
																	Select a).FirstOrDefault
						' When no agent matches, one is copied from the route agent, so that
						' different port and encryption pairs on one server get separate agents.
						If agR Is Nothing Then
							'Nothing currently matching - add a row
							agR = NewConfig.AgentConfigs.NewAgentConfigsRow
							MELRADEXAdoNet.CopyDataRow(CloneConfig.AgentConfigs, routeAgent.a, agR)
							agR.AgentConfigId = Guid.NewGuid
							agR.ServiceConfigId = srvR.ServiceConfigId
							agR.Flags = agR.Flags Or AgentConfigFlags.RoutingConfiged
							NewConfig.AgentConfigs.AddAgentConfigsRow(agR)
						End If
						' The connection takes either the reused agent or the new one.
						newCR.RouteAgentConfigId = agR.AgentConfigId
					End If

					newCR.RouteServiceConfigId = srvR.ServiceConfigId

					'The routing service is the actual destination
					If cRChk.RouteServiceConfigId = cRChk.DestServiceConfigId Then
						' When the original connection was routed straight to its destination,
						' both ids point to the same copied service.
						newCR.DestServiceConfigId = newCR.RouteServiceConfigId
					Else
						'Find the destination copy
						Dim destSvr As DBAgentConfig.ServiceConfigsRow =
							(From s As DBAgentConfig.ServiceConfigsRow In CloneConfig.ServiceConfigs
							 Where
							 s.ServiceConfigId = cRChk.DestServiceConfigId
							 Select s).FirstOrDefault
						Dim svr As DBAgentConfig.ServiceConfigsRow =
							(From s As DBAgentConfig.ServiceConfigsRow In NewConfig.ServiceConfigs
							 Where
							 ' The destination copy is matched by exact ComputerName, with no
							 ' upper-casing.
							 s.ComputerName = destSvr.ComputerName
							 Select s).FirstOrDefault
						If svr Is Nothing Then
							svr = NewConfig.ServiceConfigs.NewServiceConfigsRow
							'Build a new destination copy
							'Copy existing data, assign a new GUID
							MELRADEXAdoNet.CopyDataRow(CloneConfig.ServiceConfigs, destSvr, svr)
							svr.DBGUID = ZeroGUID
							svr.Flags = svr.Flags And Not ServerFlags.ApprovalValid
							svr.ServiceConfigId = Guid.NewGuid

							NewConfig.ServiceConfigs.AddServiceConfigsRow(svr)
						End If
						' The connection's destination is set to the existing or newly added copy.
						newCR.DestServiceConfigId = svr.ServiceConfigId
					End If

					'Add this entry unless an identical connection already exists
					If Not (From c As DBAgentConfig.AgentConnectionsRow In NewConfig.AgentConnections
							Where
							' A connection is a duplicate when it has the same route service,
							' destination and route agent. A duplicate newCR is never added and
							' stays a detached row.
							c.RouteServiceConfigId = newCR.RouteServiceConfigId AndAlso
							c.DestServiceConfigId = newCR.DestServiceConfigId _
							AndAlso c.RouteAgentConfigId = newCR.RouteAgentConfigId
							Select True).FirstOrDefault Then
						NewConfig.AgentConnections.AddAgentConnectionsRow(newCR)
					End If
				Next

				' Committing the rows leaves them all Unchanged before the dataset is serialized.
				NewConfig.AcceptChanges()
			End If

			If cMELRADEX.cMELRADEXLog.LogIsActive Then
				If cMELRADEX.DebugMode OrElse (cMELRADEX.cMELRADEXLog.DetailLevel And 128) <> 0 Then
					cMELRADEX.cMELRADEXLog.InsertMsg("GetConfiguration: " & Environment.NewLine &
										   MELRADEXAdoNet.DisplayDatasetRows(NewConfig, True), True, True)
				End If
			End If

			' Only the AllConfig path can arrive here with no service rows. In that case the
			' result stays Nothing.
			If NewConfig.ServiceConfigs.Rows.Count > 0 Then
				'Convert all known dates to UTC
				MELRADEXAdoNet.ForceAllUTCTimes(NewConfig)
				Using SW As StringWriter = New StringWriter()
					' IgnoreSchema writes only the data, so the reader must supply the
					' DBAgentConfig schema itself.
					NewConfig.WriteXml(SW, XmlWriteMode.IgnoreSchema)
					XMLSvcConfig = SW.GetStringBuilder.ToString()
				End Using

			End If

			' The returned XML is logged whenever logging is active, whatever the detail level.
			If cMELRADEX.cMELRADEXLog.LogIsActive Then
				cMELRADEX.cMELRADEXLog.InsertMsg("Returning dataset: " & Environment.NewLine &
									   XMLSvcConfig, True, True)
			End If
		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex, "", "")
			' The original exception is logged first. The client then gets a FaultException that
			' carries only its formatted message.
			Throw New FaultException(MELRADEXException.MELRADEX_ExceptionMessage(ex))
		Finally
			' Pops to the level returned by the push. If the push itself threw, MELRADEX_Ndx is
			' still 0.
			cMELRADEX.MELRADEX_RoutinePop(MELRADEX_Ndx)
		End Try

		Return XMLSvcConfig

	End Function
End Class
