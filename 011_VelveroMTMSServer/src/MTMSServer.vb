' Hosts the engine that builds server, application and pipeline components from a signed XML
' settings file, starts and stops them in priority order, and routes commands among them.
' SettingsPriv creates each component by reflection and wires its events to the handlers here.
' Those handlers send a command to the pre-pipeline first, then by ID to this engine's own Command
' (ID 0), a matching application, a matching server or the main pipeline. Settings must run before
' ServerStart, because it creates the log, scheduler and other built-in applications that start
' and stop use directly. Two stat bags count routing and command traffic, and Stats2String and the
' statistics pipe report them alongside each component's own statistics. Errors are logged and
' turned into False or a failure status instead of being thrown.
Option Explicit On

Imports Velvero.MTMSInterface
Imports Velvero.ZalveRo

Public Class MTMSServer
	Implements IMTMSEngine

	Public Event ServerStarted() Implements IMTMSEngine.ServerStarted
	Public Event ServerStopped() Implements IMTMSEngine.ServerStopped

#Region " LOG "
	''' <summary>
	''' Formats the current Err state and the failing function name into one error entry; this
	''' overload tags it with connection 0. The empty Catch stops logging from raising again inside
	''' the Catch blocks that call it.
	''' </summary>
	Private Sub LogAppError(ByVal sFunction As String)
		Try
			LogError("APPLICATION ERROR" & vbCrLf & _
				"Number       " & Err.Number & vbCrLf & _
				"Description  " & Err.Description & vbCrLf & _
				"Source       " & Err.Source & vbCrLf & _
				"Function     MTMSServerEng.MTMSServer." & sFunction & vbCrLf & _
				"Erl          " & Err.Erl & vbCrLf & _
				"LastDLLError " & Err.LastDllError & vbCrLf, 0)
		Catch
		End Try
	End Sub
	''' <summary>
	''' Appends the caller's message to the Err details and sends the text through the LogError
	''' overload that carries no connection ID.
	''' </summary>
	Private Sub LogAppError(ByVal sFunction As String, ByVal sMessage As String)
		Try
			LogError("APPLICATION ERROR" & vbCrLf & _
				"Number       " & Err.Number & vbCrLf & _
				"Description  " & Err.Description & vbCrLf & _
				"Source       " & Err.Source & vbCrLf & _
				"Function     MTMSServerEng.MTMSServer." & sFunction & vbCrLf & _
				"Erl          " & Err.Erl & vbCrLf & _
				"LastDLLError " & Err.LastDllError & vbCrLf & _
				"Message      " & sMessage & vbCrLf)
		Catch
		End Try
	End Sub
	''' <summary>
	''' Same report, tagged with the connection whose handling failed so the entry can be matched to
	''' that connection in the log.
	''' </summary>
	Private Sub LogAppError(ByVal sFunction As String, ByVal lConnectionID As Int64)
		Try
			LogError("APPLICATION ERROR" & vbCrLf & _
				"Number       " & Err.Number & vbCrLf & _
				"Description  " & Err.Description & vbCrLf & _
				"Source       " & Err.Source & vbCrLf & _
				"Function     MTMSServerEng.MTMSServer." & sFunction & vbCrLf & _
				"Erl          " & Err.Erl & vbCrLf & _
				"LastDLLError " & Err.LastDllError & vbCrLf, lConnectionID)
		Catch
		End Try
	End Sub
	Private Sub LogAppError(ByVal sFunction As String, ByVal sMessage As String, ByVal lConnectionID As Int64)
		Try
			LogError("APPLICATION ERROR" & vbCrLf & _
				"Number       " & Err.Number & vbCrLf & _
				"Description  " & Err.Description & vbCrLf & _
				"Source       " & Err.Source & vbCrLf & _
				"Function     MTMSServerEng.MTMSServer." & sFunction & vbCrLf & _
				"Erl          " & Err.Erl & vbCrLf & _
				"LastDLLError " & Err.LastDllError & vbCrLf & _
				"Message      " & sMessage & vbCrLf, lConnectionID)
		Catch
		End Try
	End Sub
	''' <summary>
	''' Error text goes to the application log once one exists and always to the Windows event log
	''' under the "MTMSServer" source as an Error entry, so errors raised before Settings has
	''' created the log are still recorded.
	''' </summary>
	Private Sub LogError(ByVal sMessage As String)
		Try
			If Not oLog Is Nothing Then oLog.Write(sMessage, "MTMSServer")
			Dim oEventLog As New System.Diagnostics.EventLog
			System.Diagnostics.EventLog.WriteEntry("MTMSServer", sMessage, EventLogEntryType.Error)
		Catch
		End Try
	End Sub
	Private Sub LogError(ByVal sMessage As String, ByVal lConnectionID As Int64)
		Try
			If Not oLog Is Nothing Then oLog.Write(sMessage, "MTMSServer", lConnectionID)
			Dim oEventLog As New System.Diagnostics.EventLog
			System.Diagnostics.EventLog.WriteEntry("MTMSServer", sMessage, EventLogEntryType.Error)
		Catch
		End Try
	End Sub
	''' <summary>
	''' Informational text goes to the application log once it exists; before that it falls back to
	''' the Windows event log, so messages written early in startup are kept.
	''' </summary>
	Private Sub LogWrite(ByVal sMessage As String)
		Try
			If oLog Is Nothing Then
				Dim oEventLog As New System.Diagnostics.EventLog
				System.Diagnostics.EventLog.WriteEntry("MTMSServer", sMessage)
			Else
				oLog.Write(sMessage, "MTMSServer")
			End If
		Catch
		End Try
	End Sub
	Private Sub LogWrite(ByVal sMessage As String, ByVal lConnectionID As Int64)
		Try
			If oLog Is Nothing Then
				Dim oEventLog As New System.Diagnostics.EventLog
				System.Diagnostics.EventLog.WriteEntry("MTMSServer", sMessage)
			Else
				oLog.Write(sMessage, "MTMSServer", lConnectionID)
			End If
		Catch
		End Try
	End Sub
	''' <summary>
	''' Writes under the "AppMTMS" category used for the engine's own command handling; these
	''' entries are dropped while no log exists.
	''' </summary>
	Private Sub LogWriteApp(ByVal sMessage As String)
		Try
			If oLog Is Nothing Then Exit Sub
			oLog.Write(sMessage, "AppMTMS")
		Catch
		End Try
	End Sub
	Private Sub LogWriteApp(ByVal sMessage As String, ByVal lConnectionID As Int64)
		Try
			If oLog Is Nothing Then Exit Sub
			oLog.Write(sMessage, "AppMTMS", lConnectionID)
		Catch
		End Try
	End Sub
#End Region

#Region " EVENTS "
#Region " EVENTS IServer "
	Private WithEvents oServerEventSink As IServer

	''' <summary>
	''' CommandApplication event is fired by MTMSServerEng->Server (IServer.Start)
	''' </summary>
	''' <remarks>
	''' CommandApplication is Application Engine
	''' In case of MTMSServer Engine Made, you have to call this from Server Engine.
	''' Engines which derived from Server Engine base class does this automatically.
	'''
	''' MTMSServerEng tries to forward command Server->CommandConnection
	''' </remarks>
	Private Overloads Sub oServerEventSink_CommandApplication( _
	  ByVal iApplicationID As Integer, _
	  ByVal lSenderConnectionID As Int64, _
	  ByRef oCommand As IMTMSCommand, _
	  ByRef oResponse As IMTMSResponse) _
	  Handles oServerEventSink.CommandApplication
		' Handles a command a server sends to an application ID. The order is fixed: the
		' pre-pipeline may answer first, then ID 0 goes to this engine's Command, otherwise
		' applications are searched, then servers, then the main pipeline, and finally
		' ApplicationNotFound is returned. Any exception becomes FAILED.
		Try
			' A Nothing command is answered FAILED at once, because every later step reads Command
			' and Data from it.
			If oCommand Is Nothing Then
				LogError("oServerEventSink_CommandApplication: Empty Command", lSenderConnectionID)
				oResponse = MTMSResponse.Status_FAILED
				Exit Sub
			End If

			Dim oApp As IApplication
			Dim oServer As IServer
			Dim oItem As IPipeItem
			Dim iStatus As Integer

			' One item carries ApplicationID, ConnectionID, Command and Data, so both pipeline
			' stages see the full routing context.
			oItem = New Pipeline.PipeItem("MTMSCommand")
			oItem.ValueAdd("ApplicationID", iApplicationID)
			oItem.ValueAdd("ConnectionID", lSenderConnectionID)
			oItem.ValueAdd("Command", oCommand.Command)
			oItem.ValueAdd("Data", oCommand.Data)

			oStatsMTMS.ApplicationToPrePipeline += 1L
			' oItem is replaced by what the pre-pipeline returns, so the main pipeline later
			' receives that returned item and not the one built above.
			oItem = PipePreCommandApplication.Transfer(oItem)
			' A pipeline stage counts as having answered only when the returned item has a
			' positive status and also carries a Status value. That value becomes the MTMSStatus
			' and Data the payload; otherwise routing continues.
			If oItem.Status > 0 AndAlso oItem.ValueRead("Status", iStatus) Then
				oStatsMTMS.ApplicationToPrePipelineOK += 1L
				oResponse = New MTMSResponse(CType(iStatus, MTMSStatus), oItem.ValueBytes("Data"))
				Return
			End If

			oStatsMTMS.ServerToApplication += 1L
			' ID 0 is reserved for this engine's own command set, which never goes through
			' application, server or pipeline lookup.
			If iApplicationID = 0 Then
				' MTMSServer
				oResponse = Command(lSenderConnectionID, oCommand)
			Else
				' Look from applications
				For Each oApp In arrApplications
					' The first application with a matching ID wins. Applications are searched
					' before servers, so an ID shared by both reaches the application.
					If oApp.ApplicationID = iApplicationID Then
						oResponse = oApp.Command(lSenderConnectionID, oCommand)
						Return
					End If
				Next

				' Look from servers
				For Each oServer In arrServers
					If oServer.ApplicationID = iApplicationID Then
						' True is passed for commands that expect a response; the no-response
						' handlers pass False.
						oResponse = oServer.Command(lSenderConnectionID, iApplicationID, oCommand, True)
						Return
					End If
				Next

				' Look from pipeline
				oStatsMTMS.ApplicationToPipeline += 1L
				oItem = PipeCommandApplication.Transfer(oItem)
				If oItem.Status > 0 AndAlso oItem.ValueRead("Status", iStatus) Then
					oStatsMTMS.ApplicationToPipelineOK += 1L
					oResponse = New MTMSResponse(CType(iStatus, MTMSStatus), oItem.ValueBytes("Data"))
					Return
				End If

				' The unrouted command is logged with its data as hex so it can be inspected
				' later, then counted and answered ApplicationNotFound.
				LogWrite("ServerToApplicationUnknown " & _
				  "APP=" & iApplicationID & "," & _
				  "CON=" & lSenderConnectionID & "," & _
				  "CMD=" & oCommand.Command & "," & _
				  "DATA=" & GeneralConvert.Bytes2Hex(oCommand.Data))
				oStatsMTMS.ServerToApplicationUnknown += 1L
				oResponse = MTMSResponse.Status_ApplicationNotFound
			End If
		Catch
			LogAppError("oServerEventSink_CommandApplication", lSenderConnectionID)
			oResponse = MTMSResponse.Status_FAILED
		End Try
	End Sub

	Private Overloads Sub oServerEventSink_ConnectionOpen( _
	  ByRef sConnectionName As String, _
	  ByRef lConnectionID As Int64) _
	  Handles oServerEventSink.ConnectionOpen
		Try
			Dim oApp As IApplication

			' Interlocked.Increment on the shared counter gives a distinct ID even when servers
			' open connections on several threads at once; the first connection gets 1. The ID
			' reaches the server through the ByRef parameter.
			lConnectionID = System.Threading.Interlocked.Increment(oStatsMTMS.NextConncetionID)

			' Every application is told about the new connection. The loop has one Try, so an
			' exception from one application stops notification of those after it.
			For Each oApp In arrApplications
				oApp.NotifyConnectionOpen(sConnectionName, lConnectionID)
			Next
		Catch
			LogAppError("oServerEventSink_ConnectionOpen", lConnectionID)
		End Try
	End Sub

	Private Overloads Sub oServerEventSink_ConnectionClose( _
	  ByVal sConnectionName As String, _
	  ByVal lConnectionID As Int64) _
	  Handles oServerEventSink.ConnectionClose
		Try
			Dim oApp As IApplication
			' Close notifications follow the same pattern as ConnectionOpen, with the ID the
			' server was given when the connection opened.
			For Each oApp In arrApplications
				oApp.NotifyConnectionClose(sConnectionName, lConnectionID)
			Next
		Catch
			LogAppError("oServerEventSink_ConnectionClose", lConnectionID)
		End Try
	End Sub

	''' <summary>
	''' CommandConnection event is fired by MTMSServerEng->Server (IServer.Start)
	''' </summary>
	''' <remarks>
	''' This event is fired by MTMSServerEng->Server (IServer.Start)
	''' CommandConnection is Server Engine
	'''
	''' MTMSServerEng tries to forward command Server->CommandConnection
	''' </remarks>
	Private Overloads Sub oServerEventSink_CommandConnection( _
	  ByVal lTargetConnectionID As Int64, _
	  ByVal iApplicationID As Integer, _
	  ByRef oCommand As IMTMSCommand, _
	  ByRef oResponse As IMTMSResponse) _
	  Handles oServerEventSink.CommandConnection
		' Finds the server that owns the target connection by asking each server in turn. A
		' Nothing return means that server did not take the command; the first non-Nothing
		' response is returned as it is, whatever its status.
		Try
			If oCommand Is Nothing Then
				LogError("oServerEventSink_CommandConnection: Empty Command", lTargetConnectionID)
				oResponse = MTMSResponse.Status_FAILED
				Exit Sub
			End If

			Dim oServer As IServer
			oStatsMTMS.ServerToConnection += 1L
			' Cleared first because oResponse is ByRef and may bring a value in from the raiser,
			' which would otherwise look like an answer.
			oResponse = Nothing
			For Each oServer In arrServers
				oResponse = oServer.Command(lTargetConnectionID, iApplicationID, oCommand, True)
				If Not oResponse Is Nothing Then Exit Sub
			Next
			LogWrite("ServerToConnectionUnknown " & _
			  "CON=" & lTargetConnectionID & "," & _
			  "APP=" & iApplicationID & "," & _
			  "CMD=" & oCommand.Command & "," & _
			  "DATA=" & GeneralConvert.Bytes2Hex(oCommand.Data))
			oStatsMTMS.ServerToConnectionUnknown += 1L
			' No server took the command, so it is counted as ServerToConnectionUnknown and
			' answered FAILED.
			oResponse = MTMSResponse.Status_FAILED
		Catch
			LogAppError("oServerEventSink_CommandConnection", lTargetConnectionID)
			oResponse = MTMSResponse.Status_FAILED
		End Try
	End Sub

	Private Overloads Sub oServerEventSink_CommandConnectionNoResponse( _
	  ByVal lTargetConnectionID As Int64, _
	  ByVal iApplicationID As Integer, _
	  ByRef oCommand As IMTMSCommand) _
	  Handles oServerEventSink.CommandConnectionNoResponse
		' Runs the same search as CommandConnection but passes False, so no answer is awaited. A
		' non-Nothing return still marks the connection as found and ends the search.
		Try
			If oCommand Is Nothing Then
				LogError("oServerEventSink_CommandConnectionNoResponse: Empty Command", lTargetConnectionID)
				Exit Sub
			End If

			Dim oServer As IServer
			oStatsMTMS.ServerToConnection += 1L
			For Each oServer In arrServers
				If Not oServer.Command(lTargetConnectionID, iApplicationID, oCommand, False) Is Nothing Then
					Exit Sub
				End If
			Next
			LogWrite("ServerToConnectionUnknown " & _
			  "CON=" & lTargetConnectionID & "," & _
			  "APP=" & iApplicationID & "," & _
			  "CMD=" & oCommand.Command & "," & _
			  "DATA=" & GeneralConvert.Bytes2Hex(oCommand.Data))
			oStatsMTMS.ServerToConnectionUnknown += 1L
		Catch
			LogAppError("oServerEventSink_CommandConnectionNoResponse", lTargetConnectionID)
		End Try
	End Sub
#End Region

#Region " EVENTS IApplication "
	Private WithEvents oApplicationEventSink As IApplication

	''' <summary>
	''' CommandConnection event is invoked by MTMSServerEng->Application (IApplication.Start)
	''' </summary>
	''' <remarks>
	''' CommandCommand is Application Engine
	'''
	''' If the Application engine cannot handle the command by its self, it calls this mathod
	''' The meaning of MTMSServerEng is to try to redirect command to Server Engines connections (IServer.Start).
	''' It validates the command and sets the proper ConnectionID into command before forwarding it to Server
	''' whcich will send it further to CommandConnection event (Pipeline).
	''' </remarks>
	Private Overloads Sub oApplicationEventSink_CommandConnection( _
	  ByVal lConnectionID As Int64, _
	  ByVal iTargetApplicationID As Integer, _
	  ByRef oCommand As IMTMSCommand, _
	  ByRef oResponse As IMTMSResponse) _
	  Handles oApplicationEventSink.CommandConnection
		' Application-originated version of the connection search. The logic matches the
		' server-originated handler, but it counts under the ApplicationToConnection counters, so
		' traffic from applications and from servers can be told apart in the statistics.
		Try
			If oCommand Is Nothing Then
				LogError("oApplicationEventSink_CommandConnection: Empty Command", lConnectionID)
				oResponse = MTMSResponse.Status_FAILED
				Exit Sub
			End If

			Dim oServer As IServer
			oStatsMTMS.ApplicationToConnection += 1L
			oResponse = Nothing
			For Each oServer In arrServers
				oResponse = oServer.Command(lConnectionID, iTargetApplicationID, oCommand, True)
				If Not oResponse Is Nothing Then Exit Sub
			Next
			LogWrite("ApplicationToConnectionUnknown " & _
			  "CON=" & lConnectionID & "," & _
			  "APP=" & iTargetApplicationID & "," & _
			  "CMD=" & oCommand.Command & "," & _
			  "DATA=" & GeneralConvert.Bytes2Hex(oCommand.Data))
			oStatsMTMS.ApplicationToConnectionUnknown += 1L
			oResponse = MTMSResponse.Status_FAILED
		Catch
			LogAppError("oApplicationEventSink_CommandConnection", lConnectionID)
			oResponse = MTMSResponse.Status_FAILED
		End Try
	End Sub

	Private Overloads Sub oApplicationEventSink_CommandConnectionNoResponse( _
	  ByVal lConnectionID As Int64, _
	  ByVal iTargetApplicationID As Integer, _
	  ByRef oCommand As IMTMSCommand) _
	  Handles oApplicationEventSink.CommandConnectionNoResponse
		' Fire-and-forget variant: False is passed to each server, and a non-Nothing return only
		' ends the search.
		Try
			If oCommand Is Nothing Then
				LogError("oApplicationEventSink_CommandConnectionNoResponse: Empty Command", lConnectionID)
				Exit Sub
			End If

			Dim oServer As IServer
			oStatsMTMS.ApplicationToConnection += 1L
			For Each oServer In arrServers
				If Not oServer.Command(lConnectionID, iTargetApplicationID, oCommand, False) Is Nothing Then
					Exit Sub
				End If
			Next
			LogWrite("ApplicationToConnectionUnknown " & _
			  "CON=" & lConnectionID & "," & _
			  "APP=" & iTargetApplicationID & "," & _
			  "CMD=" & oCommand.Command & "," & _
			  "DATA=" & GeneralConvert.Bytes2Hex(oCommand.Data))
			oStatsMTMS.ApplicationToConnectionUnknown += 1L
		Catch
			LogAppError("oApplicationEventSink_CommandConnectionNoResponse", lConnectionID)
		End Try
	End Sub

	''' <summary>
	''' CommandRedirect event is fired by MTMSServerEng->ApplicationEngine
	''' </summary>
	''' <remarks>
	''' Application has requested the command to be redirected somewhere else
	''' CommandRedirect meaning is that Application Engines calls some other Application Engine
	''' </remarks>
	Private Overloads Sub oApplicationEventSink_CommandRedirect( _
	  ByVal iApplicationID As Integer, _
	  ByVal iSenderApplicationID As Integer, _
	  ByVal lConnectionID As Int64, _
	  ByRef oCommand As IMTMSCommand, _
	  ByRef oResponse As IMTMSResponse) _
	  Handles oApplicationEventSink.CommandRedirect
		' Redirects a command from one application to another, using the same stages and order as
		' oServerEventSink_CommandApplication but counting under ApplicationToApplication.
		' InputPipe_Transfer also enters here for pipeline items that carry no connection.
		Try
			If oCommand Is Nothing Then
				LogError("oApplicationEventSink_CommandRedirect: Empty Command", lConnectionID)
				oResponse = MTMSResponse.Status_FAILED
				Exit Sub
			End If

			Dim oApp As IApplication
			Dim oServer As IServer
			Dim oItem As IPipeItem
			Dim iStatus As Integer

			oItem = New Pipeline.PipeItem("MTMSCommand")
			oItem.ValueAdd("ApplicationID", iApplicationID)
			oItem.ValueAdd("ConnectionID", lConnectionID)
			oItem.ValueAdd("Command", oCommand.Command)
			oItem.ValueAdd("Data", oCommand.Data)

			oStatsMTMS.ApplicationToPrePipeline += 1L
			' The pre-pipeline sees redirects too and can answer before any application is looked
			' up.
			oItem = PipePreCommandApplication.Transfer(oItem)
			If oItem.Status > 0 AndAlso oItem.ValueRead("Status", iStatus) Then
				oStatsMTMS.ApplicationToPrePipelineOK += 1L
				oResponse = New MTMSResponse(CType(iStatus, MTMSStatus), oItem.ValueBytes("Data"))
				Return
			End If

			oStatsMTMS.ApplicationToApplication += 1L
			If iApplicationID = 0 Then
				' MTMSServer
				oResponse = Command(lConnectionID, oCommand)
			Else
				' Look from ApplicationEngines
				For Each oApp In arrApplications
					If oApp.ApplicationID = iApplicationID Then
						oResponse = oApp.Command(lConnectionID, oCommand)
						Return
					End If
				Next

				' Look from Servers
				' Servers implement CommandRedirect so we should not end up here.
				For Each oServer In arrServers
					If oServer.ApplicationID = iApplicationID Then
						oResponse = oServer.Command(lConnectionID, iApplicationID, oCommand, True)
						Return
					End If
				Next

				' Look from pipeline
				oStatsMTMS.ApplicationToPipeline += 1L
				oItem = PipeCommandApplication.Transfer(oItem)
				If oItem.Status > 0 AndAlso oItem.ValueRead("Status", iStatus) Then
					oStatsMTMS.ApplicationToPipelineOK += 1L
					oResponse = New MTMSResponse(CType(iStatus, MTMSStatus), oItem.ValueBytes("Data"))
					Return
				End If

				LogWrite("ApplicationToApplicationUnknown " & _
				  "APP=" & iApplicationID & "," & _
				  "CON=" & lConnectionID & "," & _
				  "CMD=" & oCommand.Command & "," & _
				  "DATA=" & GeneralConvert.Bytes2Hex(oCommand.Data))
				oStatsMTMS.ApplicationToApplicationUnknown += 1L

				' ApplicationNotFound rather than FAILED lets the caller tell an unknown target
				' apart from a failure while the command was being handled.
				oResponse = MTMSResponse.Status_ApplicationNotFound
			End If
		Catch
			LogAppError("oApplicationEventSink_CommandRedirect", lConnectionID)
			oResponse = MTMSResponse.Status_FAILED
		End Try
	End Sub
#End Region
#End Region

#Region " EVENT HANDLERS "
	Private WithEvents oDomainEventSink As AppDomain
#End Region

#Region " IMPLEMENT CLASS "
#Region " STATISTICS PIPE "
	''' <summary>
	''' Outputs towards the loaded pipeline; SettingsPriv sets their Target to the pipeline's
	''' CommandApplication and PreCommandApplication inputs.
	''' </summary>
	Private ReadOnly PipeCommandApplication As New Pipeline.GenericPipeOutput("CommandApplication")
	Private ReadOnly PipePreCommandApplication As New Pipeline.GenericPipeOutput("PreCommandApplication")
	''' <summary>
	''' SettingsPriv attaches this input to the pipeline's CommandApplication output, so items the
	''' pipeline emits are run by this engine through InputPipe_Read and InputPipe_Transfer.
	''' </summary>
	Private ReadOnly PipeCommandToApplication As New Pipeline.GenericPipeInput( _
	  "CommandApplication", _
	  AddressOf InputPipe_Read, _
	  AddressOf InputPipe_Transfer)
	''' <summary>
	''' SettingsPriv attaches this input to the pipeline's Statistics output; reads and transfers on
	''' it are answered by the StatisticsPipe methods.
	''' </summary>
	Private ReadOnly PipeStatistics As New Pipeline.GenericPipeInput( _
	  "CommandApplication", _
	  AddressOf StatisticsPipe_Read, _
	  AddressOf StatisticsPipe_Transfer)

	''' <summary>
	''' A read builds a fresh "Statistics" item and fills it through StatisticsPipe_Transfer. It
	''' returns Nothing when the fill did not end with a positive status.
	''' </summary>
	Private Function StatisticsPipe_Read(ByVal sItemName As String) As IPipeItem
		Dim oItem As IPipeItem
		oItem = StatisticsPipe_Transfer(New Pipeline.PipeItem("Statistics"))
		If oItem.Status <= 0 Then Return Nothing
		Return oItem
	End Function

	Private Function StatisticsPipe_Transfer(ByVal oItem As IPipeItem) As IPipeItem
		Try
			Dim oApp As IApplication
			Dim oServer As IServer

			' Keys follow "MTMSServer.<kind>.<ShortName>". For example, a server whose ShortName
			' is "Tcp" adds "MTMSServer.Server.Tcp". Only components that implement IStatProvider
			' contribute.
			oItem.ValueAdd("MTMSServer.Engine", oStatsMTMS)
			For Each oApp In arrApplications
				If TypeOf oApp Is IStatProvider Then
					oItem.ValueAdd("MTMSServer.Application." & oApp.Settings.Read("ShortName"), CType(oApp, IStatProvider).Stats)
				End If
			Next
			For Each oServer In arrServers
				If TypeOf oServer Is IStatProvider Then
					oItem.ValueAdd("MTMSServer.Server." & oServer.Settings.Read("ShortName"), CType(oServer, IStatProvider).Stats)
				End If
			Next

			' Each response names PipeLongName as the responder.
			Return oItem.Response(PipeLongName, PipeStatus.OK)

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return oItem.Response(PipeLongName, PipeStatus.UnExpectedError, Err.Description)
		End Try
	End Function
#End Region

#Region " INPUT PIPE "
	''' <summary>
	''' MTMSServer is always last. Response is always nothing
	''' </summary>
	Private Function InputPipe_Read(ByVal sItemName As String) As IPipeItem
		' Returns a template item that lists the fields a pipeline caller fills before
		' transferring it back.
		Try
			Return New Pipeline.PipeItem( _
			  "MTMSCommand", _
			  New String() {"ApplicationID", "Command", "Data"})

		Catch
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' MTMSServer is always last. Response is always nothing
	''' </summary>
	Private Function InputPipe_Transfer(ByVal oItem As IPipeItem) As IPipeItem
		' Command and ApplicationID are required, and Data may be absent. A missing or
		' non-positive ConnectionID sends the command to an application by ID as a redirect with
		' connection 0. Otherwise it goes to that connection through the servers: ConnectionID 42
		' with ApplicationID 3 makes the servers search for connection 42.
		Try
			If oItem.Name Is "MTMSCommand" Then
				Dim iApplicationID As Integer
				Dim iCommand As Integer
				Dim lConnectionID As Int64
				Dim oCommand As MTMSCommand
				Dim oResponse As IMTMSResponse

				If Not oItem.ValueRead("Command", iCommand) Then
					Return oItem.Response(PipeLongName, PipeStatus.NoItemValue, "Command")
				End If

				If Not oItem.ValueRead("ApplicationID", iApplicationID) Then
					Return oItem.Response(PipeLongName, PipeStatus.NoItemValue, "ApplicationID")
				End If

				oCommand = New MTMSCommand(iCommand, oItem.ValueBytes("Data"))

				If Not oItem.ValueRead("ConnectionID", lConnectionID) OrElse lConnectionID <= 0 Then
					oApplicationEventSink_CommandRedirect(iApplicationID, 0, 0, oCommand, oResponse)
				Else
					oApplicationEventSink_CommandConnection(lConnectionID, iApplicationID, oCommand, oResponse)
				End If

				' Status and Data are copied into the item even when the status is nonzero, so the
				' pipeline caller can read them. Only status 0 ends with OK; any other value, like
				' a Nothing response, yields NoResponse.
				If oResponse Is Nothing Then Return oItem.Response(PipeLongName, PipeStatus.NoResponse)
				oItem.ValueInteger("Status") = oResponse.Status
				oItem.ValueBytes("Data") = oResponse.Data
				If oResponse.Status <> 0 Then Return oItem.Response(PipeLongName, PipeStatus.NoResponse)
				Return oItem.Response(PipeLongName, PipeStatus.OK)
			End If

			' An item with any other name is rejected as UnKnownItemName, with the name it
			' carried.
			Return oItem.Response(PipeLongName, PipeStatus.UnKnownItemName, "Unknown ItemName " & oItem.Name)

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return oItem.Response(PipeLongName, PipeStatus.UnExpectedError, Err.Description)
		End Try
	End Function
#End Region
#End Region

#Region " MEMBER DATA "
	''' <summary>
	''' Routing counters for the engine. NextConncetionID is also the source of connection IDs
	''' handed out in ConnectionOpen, where it is advanced with Interlocked.
	''' </summary>
	Private Class StatsMTMSPrivate
		Inherits StatBagBase
		Protected Friend NextConncetionID As Int64
		Protected Friend ServerToApplication As Int64
		Protected Friend ServerToApplicationUnknown As Int64
		Protected Friend ServerToConnection As Int64
		Protected Friend ServerToConnectionUnknown As Int64
		Protected Friend ApplicationToConnection As Int64
		Protected Friend ApplicationToConnectionUnknown As Int64
		Protected Friend ApplicationToApplication As Int64
		Protected Friend ApplicationToApplicationUnknown As Int64
		Protected Friend ApplicationToPipeline As Int64
		Protected Friend ApplicationToPipelineOK As Int64
		Protected Friend ApplicationToPrePipeline As Int64
		Protected Friend ApplicationToPrePipelineOK As Int64
		Protected Friend AppUnknownCommand As Int64
	End Class
	Private ReadOnly oStatsMTMS As New StatsMTMSPrivate

	''' <summary>
	''' One counter per engine command handler plus unknown codes; Stats2String reports them as
	''' "MTMSServer Application (0)".
	''' </summary>
	Private Class StatsPrivate
		Inherits StatBagBase
		Protected Friend Command As Int64
		Protected Friend ReadStatsText As Int64
		Protected Friend CloseConnection As Int64
		Protected Friend ReadMTMSID As Int64
		Protected Friend MTMSServerStop As Int64
		Protected Friend MTMSServerStart As Int64
		Protected Friend MTMSServerRestart As Int64
		Protected Friend QueryServerList As Int64
		Protected Friend QueryServerIDList As Int64
		Protected Friend QueryApplicationList As Int64
		Protected Friend QueryApplicationIDList As Int64
		Protected Friend ApplicationStopByName As Int64
		Protected Friend ApplicationStopByID As Int64
		Protected Friend ApplicationStartByName As Int64
		Protected Friend ApplicationStartByID As Int64
		Protected Friend ServerStartByID As Int64
		Protected Friend ServerStopByID As Int64
		Protected Friend UnknownCommand As Int64
	End Class
	Private ReadOnly oStats As New StatsPrivate

	' SERVER START
	Private iSetting_PriorityClass As System.Diagnostics.ProcessPriorityClass = System.Diagnostics.ProcessPriorityClass.High
	''' <summary>
	''' -1 leaves the process affinity unchanged; any other value is applied as the processor
	''' bitmask in SetAffinity.
	''' </summary>
	Private iSetting_ProcessAffinity As Integer = -1
	''' <summary>
	''' Stays 0 until a mtmsid setting node is read; Command1000 answers FAILED while it is not
	''' positive.
	''' </summary>
	Private iSetting_MTMSID As Integer
	''' <summary>
	''' Set when ServerStart completes and shown as StartTime in Stats2String.
	''' </summary>
	Private oSetting_StartTime As Date
	Private oSettings As Xml.XmlDocument

	' SERVER COMMON
	Private oLog As ApplicationLog
	Private oTerminal As ApplicationTerminal
	Private oMaintenance As ApplicationMaintenance
	Private oScheduler As ApplicationScheduler
	''' <summary>
	''' Loaded and built-in applications in the order they were added. This order decides routing
	''' precedence among equal IDs and the fallback start order.
	''' </summary>
	Private ReadOnly arrApplications As New SafeCollection
	''' <summary>
	''' The most recently loaded pipeline, or Nothing when the settings have no pipeline node; it is
	''' checked before each use.
	''' </summary>
	Private Pipeline As IPipeline
	Private ReadOnly arrServers As New SafeCollection
	''' <summary>
	''' Cleared by any node in SettingsPriv that fails. The remaining nodes still load, and this
	''' flag becomes SettingsPriv's result.
	''' </summary>
	Private SettingsXmlOK As Boolean

	' MTMSSERVER COMMUNICATION
	Private PipeLongName As String = "MTMSServer"

#End Region

#Region " SERVER ENGINE "
	''' <summary>
	''' Returns the component with the highest StartPriority setting. The comparison is strict, so
	''' among equal priorities the earliest wins: priorities 5, 10, 10 yield the first 10. A
	''' component with priority -1 or lower is never picked, and an item that is neither
	''' IApplication nor IServer gives Nothing; StartListMake treats either case as failure.
	''' </summary>
	Private Function StartListFindMax(ByVal oList As SafeCollection) As Object
		Try
			Dim i As Integer
			Dim oC As Object
			Dim oC2 As Object

			i = -1
			For Each oC In oList
				If TypeOf oC Is IApplication Then
					If CType(oC, IApplication).Settings.Read("StartPriority") > i Then
						i = CType(CType(oC, IApplication).Settings.Read("StartPriority"), Integer)
						oC2 = oC
					End If
				ElseIf TypeOf oC Is IServer Then
					If CType(oC, IServer).Settings.Read("StartPriority") > i Then
						i = CType(CType(oC, IServer).Settings.Read("StartPriority"), Integer)
						oC2 = oC
					End If
				Else
					Return Nothing
				End If
			Next

			Return oC2

		Catch
			LogAppError("StartListFindMax")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Returns the last element by walking the whole collection, or Nothing for an empty one.
	''' </summary>
	Private Function FindLast(ByVal oList As SafeCollection) As Object
		Dim oC, oC2 As Object
		For Each oC In oList
			oC2 = oC
		Next
		Return oC2
	End Function

	''' <summary>
	''' Builds oStopList as the reverse of oStartList by moving the last remaining item each time.
	''' Start order A, B, C gives stop order C, B, A, so components stop in the opposite order to
	''' the one they started in.
	''' </summary>
	Private Function MakeStopList() As Boolean
		Try
			oStopList = Nothing

			Dim oC, oC2 As Object
			Dim oSL, oSL2 As SafeCollection

			oSL = New SafeCollection
			oSL2 = New SafeCollection
			For Each oC In oStartList
				oSL.Add(oC)
			Next

			Do While oSL.Count > 0
				oC2 = FindLast(oSL)
				oSL.Remove(oC2)
				oSL2.Add(oC2)
			Loop

			oStopList = oSL2

			Return True

		Catch
			LogAppError("MakeStopList")
			Return False
		End Try
	End Function

	''' <summary>
	''' Orders every application and server by descending StartPriority into oStartList and derives
	''' oStopList from it. The log and scheduler are left out because ServerStart and ServerStop
	''' handle them before and after the others. On any failure both lists end up Nothing and the
	''' callers fall back to collection order.
	''' </summary>
	Private Function StartListMake() As Boolean
		Try
			oStartList = Nothing
			oStopList = Nothing

			Dim oApp As IApplication
			Dim oServer As IServer
			Dim oC As Object
			Dim oSL, oSL2 As SafeCollection

			oSL = New SafeCollection
			oSL2 = New SafeCollection
			For Each oApp In arrApplications
				' Exclusion is by reference, so extra logs created from "log.N" client nodes stay
				' in the list and are ordered like any other application.
				If Not oApp Is oScheduler AndAlso Not oApp Is oLog Then
					oSL.Add(oApp)
				End If
			Next
			For Each oServer In arrServers
				oSL.Add(oServer)
			Next

			Do While oSL.Count > 0
				oC = StartListFindMax(oSL)
				If oC Is Nothing Then
					Return False
				End If
				oSL2.Add(oC)
				oSL.Remove(oC)
			Loop

			oStartList = oSL2

			If Not MakeStopList() Then
				oStartList = Nothing
				Return False
			End If

			Return True

		Catch
			LogAppError("StartListMake")
			Return False
		End Try
	End Function

#Region " DEVICE CONTROL "

#Region " START "
	''' <summary>
	''' This is maintained separately due to Maintenance and Scheduler Applications
	''' </summary>
	Private oStartList As SafeCollection
	Private oStopList As SafeCollection

	''' <summary>
	''' Needs Settings to have run, because oLog and oScheduler are used directly; without them the
	''' call ends in the Catch and returns False. Broadcasts are published before any component
	''' starts, and the scheduler starts only after every scheduler client has been registered with
	''' it.
	''' </summary>
	Public Function ServerStart() As Boolean Implements IMTMSEngine.ServerStart
		Try
			Dim oApp As IApplication
			Dim oServer As IServer

			SetPriority()
			SetAffinity()
			' The log starts first so every later step can write to it.
			oLog.ServerStart()

			LogWrite("MTMS ID=" & iSetting_MTMSID)

			BroadcastApplications()
			oLog.Settings.Write("MTMSID", iSetting_MTMSID)
			oScheduler.Settings.Write("MTMSID", iSetting_MTMSID)

			' With a start list, components start in priority order and the pipeline receives only
			' the Start control item. Without one, applications and servers start in collection
			' order and the pipeline gets Starting, Start and Started.
			If StartListMake() Then
				LogWrite("Start MTMS server using StartList")
				Dim o As Object
				For Each o In oStartList
					If TypeOf o Is IApplication Then
						' Each component has its own Try, so a failing start is logged under its
						' name and the remaining components still start.
						Try
							oApp = CType(o, IApplication)
							oApp.Settings.Write("MTMSID", iSetting_MTMSID)
							oApp.ServerStart()
							If TypeOf oApp Is ISchedulerClient Then
								LogWrite("Add Scheduler Client " & oApp.Name)
								oScheduler.AddScheduleClient(CType(oApp, ISchedulerClient))
							End If
						Catch
							LogAppError("ServerStart", oApp.Name)
						End Try
					ElseIf TypeOf o Is IServer Then
						Try
							oServer = CType(o, IServer)
							oServer.Settings.Write("MTMSID", iSetting_MTMSID)
							oServer.ServerStart()
							If TypeOf oServer Is ISchedulerClient Then
								LogWrite("Add Scheduler Client " & oServer.Name)
								oScheduler.AddScheduleClient(CType(oServer, ISchedulerClient))
							End If
						Catch
							LogAppError("ServerStart", oServer.Name)
						End Try
					End If
				Next

				If Not Pipeline Is Nothing Then
					Dim ioi1 As IPipeItem

					' A control item is written back only when the pipeline offered one for that
					' name.
					ioi1 = Pipeline.Control.Read("Start")
					If Not ioi1 Is Nothing Then Pipeline.Control.Write(ioi1)
				End If

				oScheduler.ServerStart()

				oSetting_StartTime = Now
				RaiseEvent ServerStarted()
				Return True
			End If

			' Fallback path: every application, the scheduler included, gets the MTMSID, but the
			' scheduler itself is started only after all others at the end.
			For Each oApp In arrApplications
				Try
					oApp.Settings.Write("MTMSID", iSetting_MTMSID)
					If Not oApp Is oScheduler Then
						oApp.ServerStart()
						If TypeOf oApp Is ISchedulerClient Then
							LogWrite("Add Scheduler Client " & oApp.Name)
							oScheduler.AddScheduleClient(CType(oApp, ISchedulerClient))
						End If
					End If
				Catch
					LogAppError("ServerStart", oApp.Name)
				End Try
			Next

			For Each oServer In arrServers
				Try
					oServer.Settings.Write("MTMSID", iSetting_MTMSID)
					oServer.ServerStart()
					If TypeOf oServer Is ISchedulerClient Then
						LogWrite("Add Scheduler Client " & oServer.Name)
						oScheduler.AddScheduleClient(CType(oServer, ISchedulerClient))
					End If
				Catch
					LogAppError("ServerStart", oServer.Name)
				End Try
			Next

			If Not Pipeline Is Nothing Then
				Dim ioi1, ioi2, ioi3 As IPipeItem

				ioi1 = Pipeline.Control.Read("Starting")
				If Not ioi1 Is Nothing Then Pipeline.Control.Write(ioi1)

				ioi2 = Pipeline.Control.Read("Start")
				If Not ioi2 Is Nothing Then Pipeline.Control.Write(ioi2)

				ioi3 = Pipeline.Control.Read("Started")
				If Not ioi3 Is Nothing Then Pipeline.Control.Write(ioi3)
			End If

			oScheduler.ServerStart()

			oSetting_StartTime = Now
			RaiseEvent ServerStarted()
			Return True

		Catch
			LogAppError("ServerStart")
			Return False
		End Try
	End Function
#End Region

#Region " STOP "
	''' <summary>
	''' The pipeline is told Stopping, Stop and Stopped before any component stops. With a stop
	''' list, the scheduler stops first and the components then stop in reverse start order;
	''' otherwise servers stop before applications. The log always stops last, so the other stops
	''' can still be logged.
	''' </summary>
	Public Function ServerStop() As Boolean Implements IMTMSEngine.ServerStop
		Try
			If Not Pipeline Is Nothing Then
				Dim ioi1, ioi2, ioi3 As IPipeItem

				ioi1 = Pipeline.Control.Read("Stopping")
				If Not ioi1 Is Nothing Then Pipeline.Control.Write(ioi1)

				ioi2 = Pipeline.Control.Read("Stop")
				If Not ioi2 Is Nothing Then Pipeline.Control.Write(ioi2)

				ioi3 = Pipeline.Control.Read("Stopped")
				If Not ioi3 Is Nothing Then Pipeline.Control.Write(ioi3)
			End If

			Dim oApp As IApplication
			Dim oServer As IServer

			If Not oStopList Is Nothing Then
				LogWrite("Start MTMS server using StopList")
				oScheduler.ServerStop()
				Dim o As Object
				For Each o In oStopList
					If TypeOf o Is IApplication Then
						Try
							oApp = CType(o, IApplication)
							oApp.ServerStop()
						Catch
							LogAppError("ServerStop", oApp.Name)
						End Try
					ElseIf TypeOf o Is IServer Then
						Try
							oServer = CType(o, IServer)
							oServer.ServerStop()
						Catch
							LogAppError("ServerStop", oServer.Name)
						End Try
					End If
				Next
				oLog.ServerStop()
				RaiseEvent ServerStopped()
				Return True
			End If

			For Each oServer In arrServers
				Try
					oServer.ServerStop()
				Catch
					LogAppError("ServerStop", oServer.Name)
				End Try
			Next

			For Each oApp In arrApplications
				Try
					' The log is skipped here and stopped after the loop; the scheduler is stopped
					' here like any other application.
					If oApp Is oLog Then Continue For
					oApp.ServerStop()
				Catch
					LogAppError("ServerStop", oApp.Name)
				End Try
			Next

			oLog.ServerStop()

			RaiseEvent ServerStopped()
			Return True

		Catch
			LogAppError("ServerStop")
			Return False
		End Try
	End Function
#End Region

#Region " OTHER DEVICE CONTROL "
	''' <summary>
	''' Note! This function was originally added here by mistake. 
	''' </summary>
	Public Function ServerContinue() As Boolean Implements IMTMSEngine.ServerContinue

	End Function
	''' <summary>
	''' Note! This function was originally added here by mistake. 
	''' </summary>
	Public Function ServerPause() As Boolean Implements IMTMSEngine.ServerPause

	End Function
	''' <summary>
	''' The stop result is ignored; the return value reflects only the new start.
	''' </summary>
	Public Function ServerRestart() As Boolean Implements IMTMSEngine.ServerRestart
		ServerStop()
		Return ServerStart()
	End Function
#End Region

	''' <summary>
	''' Loads the settings document and builds every component from it. The log is created first so
	''' later failures can be logged, then the raw file text must pass XMLVerify.Verify before
	''' anything else is built. Each child of the MTMSServer root is handled in its own Try, so one
	''' bad node clears SettingsXmlOK while the rest still load.
	''' </summary>
	Private Function SettingsPriv(ByVal sXMLFilename As String) As Boolean
		Try
			SettingsXmlOK = True
			oSettings = New Xml.XmlDocument
			' With no XmlResolver, Load does not fetch external resources such as DTDs that the
			' file references.
			oSettings.XmlResolver = Nothing
			oSettings.Load(sXMLFilename)

			Dim oNode As Xml.XmlNode
			Dim oSubNode As Xml.XmlNode
			Dim oSubSubNode As Xml.XmlNode
			Dim arrPipeIO As New SafeCollection
			Dim oApp As IApplication
			Dim oServer As IServer

			oLog = CType(AddApplicationLocal(New ApplicationLog), ApplicationLog)
			Dim sOriginal As String
			' The signature is checked on the file text as read from disk, apart from the already
			' parsed document.
			If Not FileMisc.FileRead(sXMLFilename, sOriginal) Then
				Return False
			End If
			If Not XMLVerify.Verify(sOriginal) Then
				LogError("Settings.xml INVALID SIGNATURE")
				Return False
			End If
			' Built-in applications are created in a fixed order, and each one receives the log
			' through its settings.
			oScheduler = CType(AddApplicationLocal(New ApplicationScheduler), ApplicationScheduler)
			oScheduler.Settings.Write("Log", oLog)
			oMaintenance = CType(AddApplicationLocal(New ApplicationMaintenance), ApplicationMaintenance)
			oMaintenance.Settings.Write("Log", oLog)
			oTerminal = CType(AddApplicationLocal(New ApplicationTerminal), ApplicationTerminal)
			oTerminal.Settings.Write("Log", oLog)

			oNode = oSettings.SelectSingleNode("MTMSServer")
			' Child node names match case-insensitively; comments and unrecognized names are
			' ignored.
			For Each oSubNode In oNode.ChildNodes
				Try
					Select Case LCase(oSubNode.Name)
						Case "#comment"

						' A server node names the file and type to load; its children add clients
						' and default settings to that server.
						Case "server"
							oServer = AddServer( _
							  oSubNode.Attributes("Library").Value, _
							  oSubNode.Attributes("Assembly").Value)
							If oServer Is Nothing Then
								SettingsXmlOK = False
								Continue For
							End If
							oServer.Settings.Write("Log", oLog)
							' This writes whatever a mtmsid setting node earlier in the file has
							' set, or 0 if none has yet. ServerStart writes the final value again
							' before starting components.
							oServer.Settings.Write("MTMSID", iSetting_MTMSID)

							' Craete clients
							For Each oSubSubNode In oSubNode.ChildNodes
								Select Case LCase(oSubSubNode.Name)
									Case "#comment"

									Case "client"
										' Both client and nested server nodes are passed to the
										' server's AddClient as raw XML.
										oServer.AddClient(oSubSubNode)

									Case "server"
										oServer.AddClient(oSubSubNode)

									Case "setting"
										' Application level default settings 
										oServer.Settings.Write( _
										  oSubSubNode.Attributes("Setting").Value, _
										  oSubSubNode.Attributes("Value").Value)

									Case "settings"
										oServer.Settings.ReadXML(oSubSubNode)

								End Select
							Next

						' An application node is handled like a server node, but nested
						' application nodes go to AddClient.
						Case "application"
							oApp = AddApplication( _
							  oSubNode.Attributes("Library").Value, _
							  oSubNode.Attributes("Assembly").Value)
							If oApp Is Nothing Then
								SettingsXmlOK = False
								Continue For
							End If
							oApp.Settings.Write("Log", oLog)
							oApp.Settings.Write("MTMSID", iSetting_MTMSID)

							' Craete clients
							For Each oSubSubNode In oSubNode.ChildNodes
								Select Case LCase(oSubSubNode.Name)
									Case "#comment"

									Case "client"
										oApp.AddClient(oSubSubNode)

									Case "application"
										oApp.AddClient(oSubSubNode)

									Case "setting"
										' Application level default settings 
										oApp.Settings.Write( _
										  oSubSubNode.Attributes("Setting").Value, _
										  oSubSubNode.Attributes("Value").Value)

									Case "settings"
										oApp.Settings.ReadXML(oSubSubNode)

								End Select
							Next

						' Only the last pipeline node stays in the Pipeline field, but each node's
						' pipe is wired and loaded here.
						Case "pipeline"
							Dim oPipe As IPipeline
							Dim oPipeOutput As IPipeOutput
							oPipe = AddPipeline( _
							  oSubNode.Attributes("Library").Value, _
							  oSubNode.Attributes("Assembly").Value)
							If oPipe Is Nothing Then
								SettingsXmlOK = False
								Continue For
							End If

							' Log system log 
							oPipeOutput = oPipe.Output("Log")
							' The pipeline's Log output is pointed at the engine log so pipeline
							' messages reach the same log.
							If Not oPipeOutput Is Nothing Then oPipeOutput.Target = oLog

							' Load PipelineDefinition
							If Not oSubNode.Attributes("PipelineDefinition") Is Nothing Then
								Dim sPath As String
								sPath = oSubNode.Attributes("PipelineDefinition").Value
								' A path with no backslash is taken relative to the application
								' base directory, so "pipe.xml" becomes BaseDirectory &
								' "pipe.xml". A missing file is requested through MTMSConnection
								' before loading.
								If InStr(sPath, "\") <= 0 Then
									sPath = AppDomain.CurrentDomain.BaseDirectory & sPath
								End If
								If Not System.IO.File.Exists(sPath) Then
									MTMSConnection.LoadMissingPipelineXML(iSetting_MTMSID, sPath)
								End If

								' Set MTMSSerer ID
								Dim oISettings As New Pipeline.PipeItem("Settings")
								oISettings.Value("MTMSID") = iSetting_MTMSID
								oPipe.Control.Write(oISettings)

								Dim oIOI As IPipeItem
								oIOI = oPipe.Control.Read("Load")
								oIOI.Value("FileName") = sPath
								' A failed load skips the rest of this node, including the pipe
								' wiring below.
								If Not oPipe.Control.Write(oIOI) Then
									LogWrite("Failed to load PIPELINE")
									SettingsXmlOK = False
									Continue For
								End If
								LogWrite("Load PIPELINE OK")
							End If

							' MTMSServer Command
							PipeCommandApplication.Target = oPipe.Input("CommandApplication")
							PipePreCommandApplication.Target = oPipe.Input("PreCommandApplication")

							' Command from Servers to MTMSServer
							oPipeOutput = oPipe.Output("CommandApplication")
							If Not oPipeOutput Is Nothing Then
								oPipeOutput.Target = PipeCommandToApplication
							End If

							' Command write to Statistics
							oPipeOutput = oPipe.Output("Statistics")
							If Not oPipeOutput Is Nothing Then
								oPipeOutput.Target = PipeStatistics
							End If

							' Craete clients
							For Each oSubSubNode In oSubNode.ChildNodes
								Select Case LCase(oSubSubNode.Name)
									Case "#comment"

									Case "connect"
										' MTMSServer can create a connection which is than handled
										' MTMSAPPConfigs send this command to connect the module.
										Dim oIOT As Object
										oIOT = Nothing
										' A connect node asks the pipeline control for the pipe
										' named by PipeIO. The pipe is kept only when
										' TargetSetting and TargetAppID are also present, and it
										' is delivered after all nodes are read, so the target may
										' appear later in the file.
										If Not oSubSubNode.Attributes("PipeIO") Is Nothing Then
											Dim itm As IPipeItem
											itm = New Pipeline.PipeItem("Pipe")
											itm.Value("Name") = oSubSubNode.Attributes("PipeIO").Value
											itm = oPipe.Control.Transfer(itm)
											If itm.Status <= 0 Then
												LogWrite("PipeIO " & oSubSubNode.Attributes("PipeIO").Value & " not found")
											Else
												oIOT = itm.Value("Pipe")
											End If
										End If
										If Not oIOT Is Nothing AndAlso _
										  Not oSubSubNode.Attributes("TargetSetting") Is Nothing AndAlso _
										  Not oSubSubNode.Attributes("TargetAppID") Is Nothing Then
											arrPipeIO.Add(New PipeIOItem( _
											  oIOT, _
											  oSubSubNode.Attributes("TargetSetting").Value, _
											  CType(oSubSubNode.Attributes("TargetAppID").Value, Integer)))
										End If
								End Select
							Next

						Case "client"
							Dim oClient As Object
							Dim sAssembly As String
							oClient = Nothing
							' Client nodes configure built-ins by assembly name. "log.N" creates
							' an extra log with ApplicationID N, so "log.7" gives ID 7; a
							' non-numeric suffix throws and marks the settings failed.
							sAssembly = LCase(oSubNode.Attributes("Assembly").Value)
							Select Case sAssembly
								Case "log"
									oClient = oLog

								Case "terminal"
									oClient = oTerminal

								Case "maintenance"
									oClient = oMaintenance

								Case "scheduler"
									oClient = oScheduler

								Case Else
									If Left(sAssembly, 4) = "log." Then
										oClient = AddApplicationLocal(New ApplicationLog)
										CType(oClient, IApplication).ApplicationID = CInt(Mid(sAssembly, 5))
									End If
							End Select

							' An unrecognized assembly name marks the settings failed and skips
							' the node's children.
							If oClient Is Nothing Then
								SettingsXmlOK = False
								Continue For
							End If

							CType(oClient, IApplication).Settings.Write("MTMSID", iSetting_MTMSID)
							For Each oSubSubNode In oSubNode.ChildNodes
								Select Case LCase(oSubSubNode.Name)
									Case "#comment"

									Case "setting"
										' Client level default settings 
										CType(oClient, IApplication).Settings.Write( _
										  oSubSubNode.Attributes("Setting").Value, _
										  oSubSubNode.Attributes("Value").Value)

									Case "settings"
										CType(oClient, IApplication).Settings.ReadXML(oSubSubNode)

								End Select
							Next

						' A top-level setting node sets engine-wide values, which apply from this
						' node onward in the file.
						Case "setting"
							Dim sSetting As String
							Dim sValue As String
							Dim oSAttrib As Xml.XmlAttribute

							' The Setting and Value attributes are found by case-insensitive name,
							' in any order.
							For Each oSAttrib In oSubNode.Attributes
								Select Case LCase(oSAttrib.Name)
									Case "setting"
										sSetting = oSAttrib.Value
									Case "value"
										sValue = oSAttrib.Value
								End Select
							Next
							Select Case LCase(sSetting)
								Case "priorityclass"
									' An unrecognized priority value keeps the current class, High
									' by default.
									Select Case LCase(sValue)
										Case "realtime"
											iSetting_PriorityClass = Diagnostics.ProcessPriorityClass.RealTime
										Case "high"
											iSetting_PriorityClass = Diagnostics.ProcessPriorityClass.High
										Case "abovenormal"
											iSetting_PriorityClass = Diagnostics.ProcessPriorityClass.AboveNormal
										Case "normal"
											iSetting_PriorityClass = Diagnostics.ProcessPriorityClass.Normal
										Case "belownormal"
											iSetting_PriorityClass = Diagnostics.ProcessPriorityClass.BelowNormal
										Case "idle"
											iSetting_PriorityClass = Diagnostics.ProcessPriorityClass.Idle
									End Select

								Case "mtmsid"
									' A non-numeric value throws, and the node-level Catch marks
									' the settings failed.
									iSetting_MTMSID = CType(sValue, Integer)

								Case "processaffinity"
									iSetting_ProcessAffinity = CType(sValue, Integer)

								Case "updateserver"
									' CutString takes the part before ":" as the IP and leaves the
									' rest in sValue, which is then parsed as the port. For
									' example, "host:8080" gives IP "host" and port 8080.
									MTMSConnection.UpdateServerIP = GeneralConvert.CutString(sValue, ":")
									MTMSConnection.UpdateServerPort = CType(sValue, Int32)

							End Select
					End Select

				Catch
					SettingsXmlOK = False
					LogAppError("Settings", oSubNode.Name)
				End Try
			Next

			Dim ioi As PipeIOItem
			Dim oA As IApplication
			Dim oS As IServer
			' Each collected pipe is written as setting TargetSetting into every application and
			' server whose ID equals TargetAppID, so more than one component can receive it.
			For Each ioi In arrPipeIO
				For Each oA In arrApplications
					If oA.ApplicationID = ioi.TargetAppID Then
						LogWrite( _
						  "Send PipeIO " & ioi.TargetSetting & " to Application " & ioi.TargetAppID)

						oA.Settings.Write(ioi.TargetSetting, ioi.PipeIO)
					End If
				Next
				For Each oS In arrServers
					If oS.ApplicationID = ioi.TargetAppID Then
						LogWrite( _
						  "Send PipeIO " & ioi.TargetSetting & " to Server " & ioi.TargetAppID)
						oS.Settings.Write(ioi.TargetSetting, ioi.PipeIO)
					End If
				Next
			Next

			Return SettingsXmlOK

		Catch
			SettingsXmlOK = False
			LogAppError("SettingsPriv")
			Return False
		End Try
	End Function

	''' <summary>
	''' Loads sXMLFilename and keeps RollBack.xml in the same folder as the last accepted settings:
	''' "C:\Cfg\Settings.xml" gives "C:\Cfg\RollBack.xml", and a name with no backslash gives a bare
	''' "RollBack.xml". On failure every component is dropped and the rollback file is loaded
	''' instead.
	''' </summary>
	Public Function Settings(ByVal sXMLFilename As String) As Boolean Implements IMTMSEngine.Settings
		Try
			Dim sBackup As String
			Dim bResult As Boolean

			sBackup = Left(sXMLFilename, InStrRev(sXMLFilename, "\")) & "RollBack.xml"
			If Not SettingsPriv(sXMLFilename) Then

				If sBackup = "" OrElse Dir(sBackup) = "" Then
					LogWrite("RollBack is not possible")
					Return False
				End If

				oLog.ServerStart()

				oLog.ServerStop()
				' Both collections are emptied so the rollback load builds a fresh set of
				' components, including new built-ins.
				For Each oApp As IApplication In arrApplications
					arrApplications.Remove(oApp)
				Next
				For Each oServer As IServer In arrServers
					arrServers.Remove(oServer)
				Next
				LogWrite("Use Rollback settings " & sBackup)
				' ForceUpdate False goes to the old maintenance application before the reload and
				' to the one the reload created after it.
				oMaintenance.Settings.Write("ForceUpdate", False)

				bResult = SettingsPriv(sBackup)
				oMaintenance.Settings.Write("ForceUpdate", False)
				Return bResult
			End If

			' On success the previous rollback file is deleted first.
			If Dir(sBackup) <> "" Then
				LogWrite("Remove RollBack setting " & sBackup)
				Kill(sBackup)
			End If
			' With ForceUpdate True the old rollback is still deleted above, but no new one is
			' saved.
			If Not CType(oMaintenance.Settings.Read("ForceUpdate"), Boolean) Then
				LogWrite("Save RollBack setting " & sXMLFilename & "->" & sBackup)
				FileCopy(sXMLFilename, sBackup)
			End If

			Return True

		Catch
			Return False
		End Try
	End Function
#End Region

#Region " STATS "
	''' <summary>
	''' Builds a plain-text report: a header, then the engine routing stats, the engine command
	''' stats, each server, each application and the pipeline. sName filters sections
	''' case-insensitively by component Name or ShortName, and "MTMSSERVER" and "APPMTMS" select the
	''' two engine sections. Nothing or an empty string keeps every section.
	''' </summary>
	Public Function Stats2String(Optional ByVal sName As String = Nothing) As String Implements IMTMSEngine.Stats2String
		Dim sbGeneral As New Text.StringBuilder

		Try
			If Not sName Is Nothing AndAlso sName = "" Then sName = Nothing

			sbGeneral.Append("==============================" & vbCrLf)
			sbGeneral.Append("STATISTICS " & Now & vbCrLf)
			sbGeneral.Append("MTMSID    = " & iSetting_MTMSID & vbCrLf)
			sbGeneral.Append("StartTime = " & oSetting_StartTime & vbCrLf)
			sbGeneral.Append("==============================" & vbCrLf)

			Dim oA As IApplication
			Dim oAO As IStatProvider
			Dim oS As IServer
			Dim oSO As IStatProvider
			Dim s As String

			If sName Is Nothing OrElse UCase(sName) = "MTMSSERVER" Then
				sbGeneral.Append("MTMSServer" & vbCrLf)
				sbGeneral.Append(oStatsMTMS.StatString())
				sbGeneral.Append("------------------------------" & vbCrLf)
			End If
			If sName Is Nothing OrElse UCase(sName) = "APPMTMS" Then
				sbGeneral.Append("MTMSServer Application (0)" & vbCrLf)
				sbGeneral.Append(oStats.StatString())
				sbGeneral.Append("------------------------------" & vbCrLf)
			End If

			For Each oS In arrServers
				' Each component has its own Try, so a failure loses only that component's
				' section.
				Try
					If Not sName Is Nothing AndAlso UCase(sName) <> UCase(oS.Name) Then
						If UCase(sName) <> UCase(oS.Settings.Read("ShortName")) Then
							Continue For
						End If
					End If
					sbGeneral.Append(oS.Name & " (" & oS.ApplicationID & ")" & vbCrLf)
					If TypeOf oS Is IStatProvider Then
						oSO = CType(oS, IStatProvider)
						sbGeneral.Append(oSO.Stats.StatString())
					End If
					' Running, Stats and, when Firewall is True, Firewall.Stats are optional text
					' settings that are appended only when non-empty.
					s = CType(oS.Settings.Read("Running"), String)
					If Not s Is Nothing AndAlso s <> "" Then
						sbGeneral.Append("Running=" & s & vbCrLf)
					End If
					s = CType(oS.Settings.Read("Stats"), String)
					If Not s Is Nothing AndAlso s <> "" Then
						sbGeneral.Append(vbCrLf & s)
					End If
					If oS.Settings.Read("Firewall") = True Then
						s = CType(oS.Settings.Read("Firewall.Stats"), String)
						If Not s Is Nothing AndAlso s <> "" Then
							sbGeneral.Append(vbCrLf & s)
						End If
					End If
					sbGeneral.Append("------------------------------" & vbCrLf)
				Catch
					LogAppError("Stats2String", oS.Name)
				End Try
			Next
			For Each oA In arrApplications
				Try
					If Not sName Is Nothing AndAlso UCase(sName) <> UCase(oA.Name) Then
						If UCase(sName) <> UCase(oA.Settings.Read("ShortName")) Then
							Continue For
						End If
					End If
					sbGeneral.Append(oA.Name & " (" & oA.ApplicationID & ")" & vbCrLf)
					If TypeOf oA Is IStatProvider Then
						oAO = CType(oA, IStatProvider)
						sbGeneral.Append(oAO.Stats.StatString())
					End If
					s = CType(oA.Settings.Read("Running"), String)
					If Not s Is Nothing AndAlso s <> "" Then
						sbGeneral.Append("Running=" & s & vbCrLf)
					End If
					s = CType(oA.Settings.Read("Stats"), String)
					If Not s Is Nothing AndAlso s <> "" Then
						sbGeneral.Append(vbCrLf & s)
					End If
					If oA.Settings.Read("Firewall") = True Then
						s = CType(oA.Settings.Read("Firewall.Stats"), String)
						If Not s Is Nothing AndAlso s <> "" Then
							sbGeneral.Append(vbCrLf & s)
						End If
					End If
					sbGeneral.Append("------------------------------" & vbCrLf)
				Catch
					LogAppError("Stats2String", oA.Name)
				End Try
			Next

			' The pipeline section is added whenever a pipeline exists, whatever sName is.
			If Not Pipeline Is Nothing Then
				sbGeneral.Append(vbCrLf & "Pipeline:" & vbCrLf)

				Dim itmP1 As IPipeItem

				itmP1 = Pipeline.Control.Read("Statistics")

				Dim arrItmP1 As String() = itmP1.ValueList
				Dim s4 As String
				Dim i As Integer

				' Each pipeline value is an IStatBag printed with its name plus "." as prefix, so
				' "Queue" prints with prefix "Queue."; an empty name prints with no prefix.
				For i = 0 To arrItmP1.Length - 1
					s4 = arrItmP1(i)
					sbGeneral.Append( _
					  (CType(itmP1.Value(s4), IStatBag)).StatString( _
					  IIf(s4.Length > 0, s4 & ".", "")))
				Next
			End If

			Return sbGeneral.ToString

		Catch
			LogAppError("Stats2String")
			' On error the part of the report built so far is returned.
			Return sbGeneral.ToString
		End Try
	End Function

#End Region

#Region " ADD "
	''' <summary>
	''' Loads a server by reflection. A bare file name is resolved against the base directory and
	''' fetched through MTMSConnection when absent, then the named type is created through its
	''' parameterless instance constructor, public or not. The five server events are wired to this
	''' engine's handlers before the server joins arrServers. A type that does not implement IServer
	''' fails the cast, and the call returns Nothing.
	''' </summary>
	Private Function AddServer(ByVal sFilename As String, ByVal sObjectName As String) As IServer
		Try
			If InStr(sFilename, "\") <= 0 Then
				sFilename = AppDomain.CurrentDomain.BaseDirectory & sFilename
			End If
			If Not System.IO.File.Exists(sFilename) Then
				MTMSConnection.LoadMissingLibrary(iSetting_MTMSID, sFilename)
			End If
			Dim asm As System.Reflection.Assembly
			Dim o As Object
			Dim OT As System.Type
			Dim oBF As System.Reflection.BindingFlags

			asm = System.Reflection.Assembly.LoadFrom(sFilename)

			If asm Is Nothing Then
				LogError("Failed to load assembly " & sFilename)
				Return Nothing
			End If

			OT = asm.GetType(sObjectName)
			If OT Is Nothing Then
				LogError("Type " & sObjectName & " not found from assembly")
				Return Nothing
			End If

			oBF = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or _
			  Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

			o = OT.InvokeMember("", oBF Or Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Nothing)

			Dim oServer As IServer = CType(o, IServer)

			LogWrite("AddServer " & oServer.Name)

			AddHandler oServer.CommandApplication, _
			  AddressOf Me.oServerEventSink_CommandApplication
			AddHandler oServer.CommandConnection, _
			  AddressOf Me.oServerEventSink_CommandConnection
			AddHandler oServer.CommandConnectionNoResponse, _
			  AddressOf Me.oServerEventSink_CommandConnectionNoResponse
			AddHandler oServer.ConnectionOpen, _
			  AddressOf Me.oServerEventSink_ConnectionOpen
			AddHandler oServer.ConnectionClose, _
			  AddressOf Me.oServerEventSink_ConnectionClose

			arrServers.Add(oServer)

			Return oServer

		Catch
			LogAppError("AddServer(" & sFilename & "," & sObjectName & ")")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Loads an application the same way AddServer loads a server, wires the three application
	''' events and appends the application to arrApplications.
	''' </summary>
	Private Function AddApplication(ByVal sFilename As String, ByVal sObjectName As String) As IApplication
		Try
			If InStr(sFilename, "\") <= 0 Then
				sFilename = AppDomain.CurrentDomain.BaseDirectory & sFilename
			End If
			If Not System.IO.File.Exists(sFilename) Then
				MTMSConnection.LoadMissingLibrary(iSetting_MTMSID, sFilename)
			End If
			Dim asm As System.Reflection.Assembly
			Dim o As Object
			Dim OT As System.Type
			Dim oBF As System.Reflection.BindingFlags

			asm = System.Reflection.Assembly.LoadFrom(sFilename)

			If asm Is Nothing Then
				LogError("Failed to load assembly " & sFilename)
				Return Nothing
			End If

			OT = asm.GetType(sObjectName)
			If OT Is Nothing Then
				LogError("Type " & sObjectName & " not found from assembly")
				Return Nothing
			End If

			oBF = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or _
			  Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

			o = OT.InvokeMember("", oBF Or Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Nothing)

			Dim oApplication As IApplication = CType(o, IApplication)

			LogWrite("AddApplication " & oApplication.Name)

			AddHandler oApplication.CommandConnection, _
			  AddressOf Me.oApplicationEventSink_CommandConnection
			AddHandler oApplication.CommandConnectionNoResponse, _
			  AddressOf Me.oApplicationEventSink_CommandConnectionNoResponse
			AddHandler oApplication.CommandRedirect, _
			  AddressOf Me.oApplicationEventSink_CommandRedirect

			arrApplications.Add(oApplication)

			Return oApplication

		Catch
			LogAppError("AddApplication(" & sFilename & "," & sObjectName & ")")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Loads a pipeline the same way and names it. Replacing the Pipeline field makes the last
	''' pipeline node win; SettingsPriv does the wiring.
	''' </summary>
	Private Function AddPipeline(ByVal sFilename As String, ByVal sObjectName As String) As IPipeline
		Try
			If InStr(sFilename, "\") <= 0 Then
				sFilename = AppDomain.CurrentDomain.BaseDirectory & sFilename
			End If
			If Not System.IO.File.Exists(sFilename) Then
				MTMSConnection.LoadMissingLibrary(iSetting_MTMSID, sFilename)
			End If
			Dim asm As System.Reflection.Assembly
			Dim o As Object
			Dim OT As System.Type
			Dim oBF As System.Reflection.BindingFlags

			asm = System.Reflection.Assembly.LoadFrom(sFilename)

			If asm Is Nothing Then
				LogError("Failed to load assembly " & sFilename)
				Return Nothing
			End If

			OT = asm.GetType(sObjectName)
			If OT Is Nothing Then
				LogError("Type " & sObjectName & " not found from assembly")
				Return Nothing
			End If

			oBF = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or _
			  Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

			o = OT.InvokeMember("", oBF Or Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Nothing)

			Dim oPipeline As IPipeline = CType(o, IPipeline)

			oPipeline.Name = "MTMSServerEngine"
			oPipeline.LongName = "MTMSServer"

			LogWrite("AddPipeline " & oPipeline.Name)

			Pipeline = oPipeline

			Return oPipeline

		Catch
			LogAppError("AddPipeline(" & sFilename & "," & sObjectName & ")")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Registers an already created built-in application. The object is returned even if wiring
	''' failed, so callers always get their instance back.
	''' </summary>
	Private Function AddApplicationLocal(ByVal oApp As IApplication) As IApplication
		Try
			AddHandler oApp.CommandConnection, AddressOf oApplicationEventSink_CommandConnection
			AddHandler oApp.CommandConnectionNoResponse, AddressOf oApplicationEventSink_CommandConnectionNoResponse
			AddHandler oApp.CommandRedirect, AddressOf oApplicationEventSink_CommandRedirect

			arrApplications.Add(oApp)

			Return oApp

		Catch
			LogAppError("AddApplicationLocal (" & Err.Number & ")")
			Return oApp
		End Try
	End Function
#End Region

#Region " PRIVATE "
	Private Sub SetPriority()
		Try
			' Applies the configured class, High unless a priorityclass setting changed it.
			Diagnostics.Process.GetCurrentProcess.PriorityClass = iSetting_PriorityClass
		Catch
			LogAppError("SetPriority")
		End Try
	End Sub

	''' <summary>
	''' The value is a processor bitmask, so 3 allows the first two processors; a negative value
	''' leaves the affinity untouched.
	''' </summary>
	Private Sub SetAffinity()
		Try
			If iSetting_ProcessAffinity < 0 Then Exit Sub
			Dim oProcess As Process
			Dim hPtr As IntPtr
			oProcess = Process.GetCurrentProcess
			hPtr = New IntPtr(iSetting_ProcessAffinity)
			oProcess.ProcessorAffinity = hPtr
		Catch
			LogAppError("SetAffinity")
		End Try
	End Sub

	''' <summary>
	''' Publishes oApplication as a setting in other components. "Log.5" is a direct cast: the
	''' setting "Log" goes only to components with ApplicationID 5. A plain name goes to every
	''' application and server, oApplication included. A non-numeric suffix throws before the name
	''' is cut, so "Log.x" is broadcast to all under the full name.
	''' </summary>
	Private Function BroadcastApplication( _
	  ByVal sBroadcastName As String, _
	  ByRef oApplication As IApplication) As Boolean
		Dim oW As IApplication
		Dim oS As IServer
		Dim iApplicationID As Integer

		Try
			iApplicationID = -1
			Try
				If InStr(sBroadcastName, ".") > 0 Then
					iApplicationID = CType(Mid(sBroadcastName, InStr(sBroadcastName, ".") + 1), Integer)
					sBroadcastName = Left(sBroadcastName, InStr(sBroadcastName, ".") - 1)
				End If
			Catch

			End Try
			If iApplicationID < 0 Then
				LogWrite("Broadcast:" & sBroadcastName & "=" & oApplication.Name)
			Else
				LogWrite("Directcast:" & sBroadcastName & "." & iApplicationID & "=" & oApplication.Name)
			End If

			For Each oW In arrApplications
				If iApplicationID = -1 OrElse iApplicationID = oW.ApplicationID Then
					Try
						oW.Settings.Write(sBroadcastName, oApplication)
					Catch
						LogAppError("BroadcastApplication", oW.Name)
					End Try
				End If
			Next

			For Each oS In arrServers
				If iApplicationID = -1 OrElse iApplicationID = oS.ApplicationID Then
					Try
						oS.Settings.Write(sBroadcastName, oApplication)
					Catch
						LogAppError("BroadcastApplication", oS.Name)
					End Try
				End If
			Next

			Return True

		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Each application that exposes settings lists in its BroadCast setting the space-separated
	''' names under which it publishes itself. "Log Db.3" publishes it as "Log" to all and as "Db"
	''' to ID 3. The loop relies on CutString removing each token from s.
	''' </summary>
	Private Function BroadcastApplications() As Boolean
		Try
			Dim oApplication As IApplication
			Dim s, s2 As String

			For Each oApplication In arrApplications
				Try
					If Not TypeOf oApplication Is ISettingsProvider Then Continue For
					s = CType(CType(oApplication, ISettingsProvider).Settings.Read("BroadCast"), String)
					Do While Not s Is Nothing AndAlso s.Length > 0
						s2 = GeneralConvert.CutString(s, " ")
						If s2 <> "" Then
							BroadcastApplication(s2, oApplication)
						End If
					Loop
				Catch
					LogAppError("BroadcastApplications", oApplication.Name)
				End Try
			Next

			Return True

		Catch
			Return False
		End Try
	End Function

#Region " COMMAND "
	''' <summary>
	''' Runs the engine's own commands for application ID 0, dispatching on the numeric code shown
	''' in each region title. Unknown codes are counted and answered UnknownCommand, and a Nothing
	''' command ends in the Catch with FAILED.
	''' </summary>
	Public Function Command(ByVal lConnectionID As Int64, ByRef oCommand As IMTMSCommand) As IMTMSResponse
		Try
			oStats.Command += 1L

			Select Case oCommand.Command
#Region "  READ  00000001 Get Status information "
				Case 1
					Return Command1_ReadStatsText(oCommand.Data, lConnectionID)
#End Region

#Region "  WRITE 00000002 Close Connection (Data=ConnetionID) "
				Case 2
					Return Command2_CloseConnection(oCommand, lConnectionID)
#End Region

#Region "  READ  00001000 Get Auxiliary ID "
				Case 1000
					Return Command1000_ReadMTMSID()
#End Region

#Region "  WRITE 00001001 Stop MTMS Server "
				Case 1001
					Return Command1001_MTMSStop()
#End Region

#Region "  WRITE 00001002 Start MTMS Server "
				Case 1002
					Return Command1002_MTMSStart()
#End Region

#Region "  WRITE 00001003 Restart MTMS Server "
				Case 1003
					Return Command1003_MTMSRestart()
#End Region

#Region "  WRITE 00001004 Shutdown MTMS Server "
				Case 1004
					Return Command1004_MTMSShutdown()
#End Region

#Region "  READ  00010000 Get Servers Name List "
				Case 10000
					Return Command10000_QueryServerNameList()
#End Region

#Region "  READ  00010010 Get Servers ID List "
				Case 10010
					Return Command10010_QueryServerIDList()
#End Region

#Region "  READ  00010001 Get Applications Name List "
				Case 10001
					Return Command10001_QueryApplicationNameList()
#End Region

#Region "  READ  00010011 Get Applications ID List "
				Case 10011
					Return Command10011_QueryApplicationIDList()
#End Region

#Region "  WRITE 00010002 Stop Application by Name "
				Case 10002
					Return Command10002_StopApplicationByShortName(oCommand.Data)
#End Region

#Region "  WRITE 00010012 Stop Application by ID "
				Case 10012
					Return Command10012_StopApplicationByID(oCommand.Data)
#End Region

#Region "  WRITE 00010003 Start Application by Name "
				Case 10003
					Return Command10003_StartApplicationByShortName(oCommand.Data)
#End Region

#Region "  WRITE 00010013 Start Application by ID "
				Case 10013
					Return Command10013_StartApplicationByID(oCommand.Data)
#End Region

#Region "  WRITE 00010015 Stop Server by ID "
				Case 10015
					Return Command10015_StopServerByID(oCommand.Data)
#End Region

#Region "  WRITE 00010016 Start Server by ID "
				Case 10016
					Return Command10016_StartServerByID(oCommand.Data)
#End Region

#Region "  READ  00010020 Read Application settings by ID "
				Case 10020
					Return Command10020_ApplicationSettingsByID(oCommand.Data)
#End Region

#Region "  WRITE 00010021 Read Application statistics (StatBag) by ID "
				Case 10021
					Return Command10021_ApplicationStatsByID(oCommand.Data)
#End Region

#Region "  WRITE 00010022 Clear Application statistics by ID "
				Case 10022
					Return Command10022_ClearApplicationStatsByID(oCommand.Data)
#End Region

#Region "  READ  00020000 Read DateTime "
				Case 20000
					Return Command20000_ReadDatetime()
#End Region

#Region "  WRITE 00020001 Sleep "
				Case 20001
					Return Command20001_Delay(oCommand.Data)
#End Region

				Case Else
					oStats.UnknownCommand += 1L
					LogWriteApp("UnknownCommand " & oCommand.Command, lConnectionID)
					Return MTMSResponse.Status_UnknownCommand

			End Select

		Catch
			LogAppError("Command", lConnectionID)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function

#Region "  READ  00000001 Get Status information "
	''' <summary>
	''' The payload is decoded as text and used as the Stats2String filter; a payload that decodes
	''' to an empty string gives the full report.
	''' </summary>
	Private Function Command1_ReadStatsText(ByVal oData() As Byte, ByVal lConnectionID As Int64) As IMTMSResponse
		Try
			oStats.ReadStatsText += 1L

			LogWriteApp("ReadStatsText", lConnectionID)
			Return New MTMSResponse( _
			  MTMSStatus.OK, _
			  Stats2String(GeneralConvert.Bytes2String(oData)))
		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00000002 Close Connection (Data=ConnetionID) "
	''' <summary>
	''' The payload must be exactly 4 bytes. The same command is offered to every server with
	''' connection 0 and that server's own ID, and the first OK answer is returned. Non-OK answers
	''' are passed over, so FAILED comes back when no server confirms.
	''' </summary>
	Private Function Command2_CloseConnection(ByVal oCommand As IMTMSCommand, ByVal lConnectionID As Int64) As IMTMSResponse
		Try
			Dim oA As IServer
			Dim [oR] As IMTMSResponse

			oStats.CloseConnection += 1L

			' Validate command
			If oCommand.Data Is Nothing OrElse oCommand.Data.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If
			Dim i As Integer
			i = GeneralConvert.Bytes2Int(oCommand.Data)

			LogWriteApp("CloseConnection " & i, lConnectionID)

			' Try to find Server which handles the conncetion
			For Each oA In arrServers
				[oR] = oA.Command(0, oA.ApplicationID, oCommand, True)
				If Not [oR] Is Nothing AndAlso [oR].Status = MTMSStatus.OK Then
					Return [oR]
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00001000 Get Auxiliary ID "
	Private Function Command1000_ReadMTMSID() As IMTMSResponse
		Try
			oStats.ReadMTMSID += 1L

			' The ID is returned as bytes only when it is positive, meaning a mtmsid setting has
			' been applied.
			If iSetting_MTMSID > 0 Then
				Return New MTMSResponse( _
				  MTMSStatus.OK, _
				  GeneralConvert.Int2Bytes(iSetting_MTMSID))
			Else
				Return MTMSResponse.Status_FAILED
			End If

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00001001 Stop MTMS Server "
	Private Function Command1001_MTMSStop() As IMTMSResponse
		Try
			oStats.MTMSServerStop += 1L

			LogWrite("MTMS Server Stop")

			' Runs the full engine stop, the same path used at shutdown; the status reflects its
			' result.
			If ServerStop() Then
				Return MTMSResponse.Status_OK
			Else
				Return MTMSResponse.Status_FAILED
			End If

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00001002 Start MTMS Server "
	Private Function Command1002_MTMSStart() As IMTMSResponse
		Try
			oStats.MTMSServerStart += 1L

			LogWrite("MTMS Server Start")

			' Runs the full ServerStart; calling it on an engine that is already running starts
			' the components again.
			If ServerStart() Then
				Return MTMSResponse.Status_OK
			Else
				Return MTMSResponse.Status_FAILED
			End If

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00001003 Restart MTMS Server "
	Private Function Command1003_MTMSRestart() As IMTMSResponse
		Try
			oStats.MTMSServerRestart += 1L

			LogWrite("MTMS Server Restart")

			' ServerRestart's result reflects only the start half.
			If ServerRestart() Then
				Return MTMSResponse.Status_OK
			Else
				Return MTMSResponse.Status_FAILED
			End If

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00001004 Shutdown MTMS Server "
	Private Function Command1004_MTMSShutdown() As IMTMSResponse
		Try
			LogWrite("MTMS Server Shutdown")

			' Stop the server and control the process
			' Active Monitor restarts the server (process)
			ServerStop()

			' Kill ends this process right after the stop, so the return below may never run and
			' the caller may get no response.
			System.Diagnostics.Process.GetCurrentProcess.Kill()

			Return MTMSResponse.Status_OK

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00010000 Get Servers Name List "
	''' <summary>
	''' One line per server: the ShortName formatted through TeeLoppuMerkki with " " and 20, then
	''' the full Name and a line break.
	''' </summary>
	Private Function Command10000_QueryServerNameList() As IMTMSResponse
		Try
			Dim sReturn As String
			Dim oServer As IServer

			oStats.QueryServerList += 1L

			sReturn = Nothing
			For Each oServer In arrServers
				sReturn &= GeneralConvert.TeeLoppuMerkki(CType(oServer.Settings.Read("ShortName"), String), " ", 20)
				sReturn &= oServer.Name & vbCrLf
			Next

			' With no servers the response data is built from Nothing.
			Return New MTMSResponse(MTMSStatus.OK, sReturn)

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00010010 Get Servers ID List "
	Private Function Command10010_QueryServerIDList() As IMTMSResponse
		Try
			Dim oByte As ByteArray
			Dim oServer As IServer

			oStats.QueryServerIDList += 1L
			oByte = New ByteArray
			For Each oServer In arrServers
				' IDs are appended in arrServers order.
				oByte.Append(oServer.ApplicationID)
			Next

			Return New MTMSResponse(MTMSStatus.OK, oByte.ArrayGet)

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00010001 Get Applications Name List "
	Private Function Command10001_QueryApplicationNameList() As IMTMSResponse
		Try
			Dim sReturn As String
			Dim oApplication As IApplication

			oStats.QueryApplicationList += 1L

			sReturn = Nothing
			For Each oApplication In arrApplications
				sReturn &= GeneralConvert.TeeLoppuMerkki(CType(oApplication.Settings.Read("ShortName"), String), " ", 20)
				sReturn &= oApplication.Name & vbCrLf
			Next

			Return New MTMSResponse(MTMSStatus.OK, sReturn)

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00010011 Get Applications ID List "
	Private Function Command10011_QueryApplicationIDList() As IMTMSResponse
		Try
			Dim oByte As ByteArray
			Dim oApplication As IApplication

			oStats.QueryApplicationIDList += 1L
			oByte = New ByteArray
			For Each oApplication In arrApplications
				oByte.Append(oApplication.ApplicationID)
			Next

			Return New MTMSResponse(MTMSStatus.OK, oByte.ArrayGet)

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010002 Stop Application by Name "
	''' <summary>
	''' Matches Name or ShortName case-insensitively, and only the first match is stopped. FAILED
	''' covers both a stop that failed and no match.
	''' </summary>
	Private Function Command10002_StopApplicationByShortName(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim oApplication As IApplication
			Dim sShortName As String

			oStats.ApplicationStopByName += 1L

			sShortName = LCase(GeneralConvert.Bytes2String(oData))
			If sShortName Is Nothing OrElse sShortName.Length = 0 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			For Each oApplication In arrApplications
				If sShortName <> LCase(oApplication.Name) AndAlso _
				  sShortName <> LCase(oApplication.Settings.Read("ShortName")) Then
					Continue For
				End If
				If oApplication.ServerStop() = True Then
					Return MTMSResponse.Status_OK
				Else
					Return MTMSResponse.Status_FAILED
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010012 Stop Application by ID "
	Private Function Command10012_StopApplicationByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim oApplication As IApplication
			Dim iApplicationID As Integer

			oStats.ApplicationStopByID += 1L

			' The ID must be exactly 4 bytes; only the first application with that ID is stopped.
			If oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iApplicationID = GeneralConvert.Bytes2Int(oData)

			For Each oApplication In arrApplications
				If iApplicationID = oApplication.ApplicationID Then
					If oApplication.ServerStop() = True Then
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010003 Start Application by Name "
	Private Function Command10003_StartApplicationByShortName(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim sShortName As String
			Dim oApplication As IApplication

			oStats.ApplicationStartByName += 1L

			' Matching follows the stop-by-name command; only the first matching application is
			' started.
			sShortName = LCase(GeneralConvert.Bytes2String(oData))
			If sShortName Is Nothing OrElse sShortName.Length = 0 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			For Each oApplication In arrApplications
				If sShortName <> LCase(oApplication.Name) AndAlso _
				  sShortName <> LCase(oApplication.Settings.Read("ShortName")) Then
					Continue For
				End If
				If oApplication.ServerStart() = True Then
					Return MTMSResponse.Status_OK
				Else
					Return MTMSResponse.Status_FAILED
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010013 Start Application by ID "
	Private Function Command10013_StartApplicationByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iApplicationID As Integer
			Dim oApplication As IApplication

			oStats.ApplicationStartByID += 1L

			' The 4-byte ID selects the first matching application, whose own ServerStart result
			' decides the status.
			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iApplicationID = GeneralConvert.Bytes2Int(oData)

			For Each oApplication In arrApplications
				If iApplicationID = oApplication.ApplicationID Then
					If oApplication.ServerStart() = True Then
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010015 Stop Server by ID "
	Private Function Command10015_StopServerByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iServerID As Integer
			Dim oServer As IServer

			oStats.ServerStopByID += 1L

			' Only servers are searched here; an application with the same ID is not affected.
			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iServerID = GeneralConvert.Bytes2Int(oData)

			For Each oServer In arrServers
				If iServerID = oServer.ApplicationID Then
					If oServer.ServerStop() = True Then
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010016 Start Server by ID "
	Private Function Command10016_StartServerByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iServerID As Integer
			Dim oServer As IServer

			oStats.ServerStartByID += 1L

			' Starts the first server with that ID; no ID is given out twice by this method, it
			' only looks one up.
			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iServerID = GeneralConvert.Bytes2Int(oData)

			For Each oServer In arrServers
				If iServerID = oServer.ApplicationID Then
					If oServer.ServerStart() Then
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_FAILED
					End If
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00010020 Read Application settings by ID "
	Private Function Command10020_ApplicationSettingsByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iApplicationID As Integer
			Dim oApplication As IApplication
			Dim arrSettingList As String()
			Dim oByte As ByteArray
			Dim sSetting As String

			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iApplicationID = GeneralConvert.Bytes2Int(oData)

			For Each oApplication In arrApplications
				If iApplicationID = oApplication.ApplicationID Then
					oByte = New ByteArray
					' Each setting goes out as its name followed by its value converted to String,
					' both added with AppendVar. An application with no settings list answers OK
					' with no data.
					arrSettingList = CType(oApplication, ISettingsProvider).Settings.List
					If arrSettingList Is Nothing Then
						Return MTMSResponse.Status_OK
					End If
					For Each sSetting In arrSettingList
						oByte.AppendVar(sSetting)
						oByte.AppendVar(CType(CType(oApplication, ISettingsProvider).Settings.Read(sSetting), String))
					Next
					Return New MTMSResponse(MTMSStatus.OK, oByte.ArrayGet)
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010021 Read Application statistics (StatBag) by ID "
	Private Function Command10021_ApplicationStatsByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iApplicationID As Integer
			Dim oStatBag As IStatBag
			Dim oApplication As IApplication
			Dim arrStatList As String()
			Dim oByte As ByteArray
			Dim sStat As String

			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iApplicationID = GeneralConvert.Bytes2Int(oData)

			For Each oApplication In arrApplications
				If iApplicationID = oApplication.ApplicationID Then
					' Names are added with AppendVar and values with Append. NotOK means the
					' application keeps no stats, and FAILED means the ID is unknown.
					If TypeOf oApplication Is IStatProvider Then
						oStatBag = CType(oApplication, IStatProvider).Stats
						oByte = New ByteArray
						arrStatList = oStatBag.List
						If arrStatList Is Nothing Then
							Return MTMSResponse.Status_OK
						End If
						For Each sStat In arrStatList
							oByte.AppendVar(sStat)
							oByte.Append(oStatBag.Read(sStat))
						Next
						Return New MTMSResponse(MTMSStatus.OK, oByte.ArrayGet)
					Else
						Return MTMSResponse.Status_NotOK
					End If
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00010022 Clear Application statistics by ID "
	Private Function Command10022_ClearApplicationStatsByID(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iApplicationID As Integer
			Dim oApplication As IApplication

			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			iApplicationID = GeneralConvert.Bytes2Int(oData)

			For Each oApplication In arrApplications
				If iApplicationID = oApplication.ApplicationID Then
					' Clears the application's stat bag, with the same NotOK and FAILED split as
					' the read command.
					If TypeOf oApplication Is IStatProvider Then
						CType(oApplication, IStatProvider).Stats.Clear()
						Return MTMSResponse.Status_OK
					Else
						Return MTMSResponse.Status_NotOK
					End If
				End If
			Next

			Return MTMSResponse.Status_FAILED

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  READ  00020000 Read DateTime "
	Private Function Command20000_ReadDatetime() As IMTMSResponse
		Try
			' The 18-digit time string is parsed as hex, so each pair of decimal digits becomes
			' one byte: "45" becomes &H45, giving 9 bytes in all.
			Return New MTMSResponse( _
			  MTMSStatus.OK, _
			  GeneralConvert.Hex2Bytes(Format(Now, "yyyyMMddHHmmssffff")))

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region

#Region "  WRITE 00020001 Sleep "
	''' <summary>
	''' The payload must be 4 bytes holding a positive number of milliseconds. The calling thread,
	''' and with it the sender waiting for the response, is blocked for that long.
	''' </summary>
	Private Function Command20001_Delay(ByVal oData() As Byte) As IMTMSResponse
		Try
			Dim iMilliSeconds As Integer

			' Validate command
			If oData Is Nothing OrElse oData.Length <> 4 Then
				Return MTMSResponse.Status_InvalidParameter
			End If
			iMilliSeconds = GeneralConvert.Bytes2Int(oData)
			If iMilliSeconds <= 0 Then
				Return MTMSResponse.Status_InvalidParameter
			End If

			LogWriteApp("Sleep " & iMilliSeconds & "ms")

			System.Threading.Thread.Sleep(iMilliSeconds)

			Return MTMSResponse.Status_OK

		Catch
			LogAppError(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Return MTMSResponse.Status_FAILED
		End Try
	End Function
#End Region
#End Region

#End Region

#Region " Constructor "
	''' <summary>
	''' Subscribes before any component assembly is loaded, so loads triggered by AddServer,
	''' AddApplication and AddPipeline are logged.
	''' </summary>
	Public Sub New()
		MyBase.New()
		AddHandler AppDomain.CurrentDomain.AssemblyLoad, AddressOf oDomainEventSink_AssemblyLoad
	End Sub
#End Region

#Region " AssemblyLoad "
	Private Sub oDomainEventSink_AssemblyLoad(ByVal sender As Object, ByVal args As System.AssemblyLoadEventArgs) Handles oDomainEventSink.AssemblyLoad
		Try
			Dim asm As System.Reflection.Assembly
			asm = args.LoadedAssembly
			' Loads before oLog exists are skipped, which keeps LogWrite from writing each one to
			' the Windows event log.
			If Not oLog Is Nothing Then
				LogWrite("Assembly loaded " & asm.FullName & " " & asm.Location)
			End If
		Catch
		End Try
	End Sub
#End Region

	''' <summary>
	''' Holds the pipe found for a connect node until SettingsPriv has read every node and can
	''' deliver it as setting TargetSetting to the components whose ID is TargetAppID.
	''' </summary>
	Private Class PipeIOItem
		Protected Friend PipeIO As Object
		Protected Friend TargetSetting As String
		Protected Friend TargetAppID As Integer

		Protected Friend Sub New(ByVal sPipeIO As Object, ByVal sTargetSetting As String, ByVal iTargetAppID As Integer)
			PipeIO = sPipeIO
			TargetSetting = sTargetSetting
			TargetAppID = iTargetAppID
		End Sub
	End Class

#End Region
End Class
