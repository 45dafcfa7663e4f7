Imports API_Interface.FunctionalityLayer
Imports System.IO
Imports System.Threading
Imports Serilog

''' <summary>
''' All state lives in module fields, so it is shared by every caller in the process and persists
''' between calls until ResetCurrentSylezaConnection or ConfirmSylezaJobConnection clears it.
''' </summary>
Public Module StartSylezaAPI

	Private ReadOnly L As ILogger = Log.ForContext(GetType(StartSylezaAPI))

	Friend Enum StartUpStatus
		Undefined = 0
		WithinSyleza = 1
		OutsideSyleza = 2
	End Enum

	Friend Property _ApiStartUpStatus As StartUpStatus
	Private Property _ApiJobObject As JobFunctionality
	Private Property _ProjectName As String = String.Empty
	Private _LastOpenStatus As Integer

	' state flag where information that jobfunc reported before didn't match with active reality is stored globally to the run so whoever interacts with it is aware
	Private _RestartSylezaConnectionRequired As Boolean
	' if something fishy happens with running it's enough to leave breadcrumbs behind for the last run so fix work is possible which doesn't need to survive macro reload
	Private _LastDetectedQ3Pid As Integer
	Private _LastOpenErrorMessageInternal As String = String.Empty

	''' <summary>
	''' Method used to start Syleza connection. Must be called exactly once before your script does anything with Syleza (open job, construction etc.)
	''' </summary>
	''' <param name="newJob">TRUE = start new job instance / FALSE = connect to existing job instance</param>
	''' <param name="args">Launch arguments - mostly used to make sure path is passed correctly through Springs for distributed setups on Hydra</param>
	''' <returns>TRUE only if start + job open was success</returns>
	''' <remarks>Can run only once per macro execution.</remarks>
	Public Function SylezaStart(ByVal newJob As Boolean, ByVal args As String()) As Boolean

		' args(0) is the job folder. The element after cPath is the application folder used to
		' find the running q3 process, and the element after cNewJob is the language, "sv" when
		' absent. Every failure returns False with the reason in GetSylezaLastOpenError.
		Dim startupTimer As Stopwatch = Stopwatch.StartNew()

		' Capture thread/apartment state and arguments for diagnostics when COM/Q3 issues arise under macro host.
		Dim argsList As List(Of String) = If(args IsNot Nothing, args.ToList(), New List(Of String)())
		Dim argsJoined As String = If(argsList.Count > 0, String.Join("|", argsList), String.Empty)
		Dim language As String = "sv"
		Dim pathFromArgs As String = String.Empty
		Dim idx As Integer = argsList.IndexOf(AlreTor.cPath)

		' A marker that is the last argument leaves pathFromArgs empty rather than reading past
		' the end.
		If idx >= 0 AndAlso idx + 1 < argsList.Count Then
			pathFromArgs = argsList(idx + 1)
		End If

		If _ApiStartUpStatus = StartUpStatus.Undefined Then
			_LastOpenErrorMessageInternal = String.Empty
			_LastOpenStatus = StartUpStatus.Undefined
			If _ApiJobLocation Is Nothing Then _ApiJobLocation = String.Empty

			If args IsNot Nothing AndAlso args.Length > 0 Then
				_ApiJobLocation = args(0)
			End If
		End If

		L.Information("ApiStartUp(newJob={newJob}, location={location}, pathFromArgs={pathFromArgs}, pathExists={pathExists}, argsCount={argsCount}, argsList={argsJoined}, thread={ThreadId}, apartment={Apartment}, workdir={WorkDir}, x64={Is64Bit})", newJob, _ApiJobLocation, pathFromArgs, If(pathFromArgs <> String.Empty, Directory.Exists(pathFromArgs), False), argsList.Count, argsJoined, Thread.CurrentThread.ManagedThreadId, Thread.CurrentThread.GetApartmentState().ToString(), Environment.CurrentDirectory, Environment.Is64BitProcess)

		If argsList.Contains(AlreTor.cNewJob) Then
			idx = argsList.IndexOf(AlreTor.cNewJob)
			If idx >= 0 AndAlso idx + 1 < argsList.Count Then
				language = argsList(idx + 1)
			End If
		End If

		' The enum is tested as a Boolean, so any status other than Undefined blocks a second
		' start until the connection is reset.
		If _ApiStartUpStatus Then

			_LastOpenErrorMessageInternal = $"Init BelneRex API functions {_ApiStartUpStatus}"
			L.Warning("Syleza API startup blocked (status={status}, location={location})", _ApiStartUpStatus, _ApiJobLocation)
			Return False

		Else

			If _ApiJobLocation.Length < 1 Then

				_LastOpenErrorMessageInternal = $"Missing location argument to start BelneRex.dll"
				L.Warning("Syleza API startup blocked - location not provided")
				Return False

			Else

				' A missing folder is created only for a new job; reattaching requires the folder
				' to exist already.
				If Not Directory.Exists(_ApiJobLocation) Then

					If Not newJob Then
						_LastOpenErrorMessageInternal = $"Currently active location {_ApiJobLocation} is not valid path and new job option is not active"
						L.Warning("Syleza API startup blocked - location {Location} not available and newJob=false", _ApiJobLocation)
						Return False
					Else
						Try
							L.Information("Creating directory for new job at {location}", _ApiJobLocation)
							Directory.CreateDirectory(_ApiJobLocation)
						Catch ex As Exception
							_LastOpenErrorMessageInternal = $"Initialize BelneRex (DebugPrint) functions {ex.GetType().Name} {ex.Message}"
							L.Error(ex, "Cannot create directory {location}", _ApiJobLocation)
							Return False
						End Try
					End If

				End If

				If Not Directory.Exists(_ApiJobLocation) Then

					_LastOpenErrorMessageInternal = $"Currently active location {_ApiJobLocation} is not valid path"
					L.Warning("Syleza API startup blocked - location {Location} does not exist", _ApiJobLocation)
					Return False

				Else

					' Evaluate start-up existing processes in Syleza
					Dim sizeOfExistingQ3ProcessList = 0
					' Runs only after a reconnect was flagged. Exactly one running q3 process
					' showing this job must be found, and its pid is passed to OpenJob. The flag
					' stays set here; ConfirmSylezaJobConnection clears it.
					If _RestartSylezaConnectionRequired Then
						' this code has to run always when Q3/JF start is supposed to be handled as new launch to see if it should be new launch or restart

						Dim retrieveErrorMessage As String = String.Empty

						If Not CheckForRunningJobManagerProcessAndCanAttachTo(pathFromArgs, _ApiJobLocation, sizeOfExistingQ3ProcessList, retrieveErrorMessage) Then
							_LastOpenErrorMessageInternal = retrieveErrorMessage
							L.Warning("Syleza start analysis aborted (location={location}, pathFromArgs={pathFromArgs}, topWindowCount={count}) - {reason}", _ApiJobLocation, pathFromArgs, _LastDetectedQ3Pid, retrieveErrorMessage)
							Return False
						Else
							L.Information("STA analysis selected window (location={location}, window={windowId}, window.Text = {windowText})", _ApiJobLocation, sizeOfExistingQ3ProcessList, _LastDetectedQ3Pid)
						End If


					End If

					Try
						Dim currentEnvironmentDirectory = Environment.CurrentDirectory
						L.Debug("Setting working directory to {location} (previous={previous})", currentEnvironmentDirectory, _ApiJobLocation)
						' The process working directory stays changed for the rest of the run and
						' is not restored afterwards.
						System.IO.Directory.SetCurrentDirectory(_ApiJobLocation)
						L.Debug("Starting Syleza job functionality (location={location}, language={language})", _ApiJobLocation, language)
						_ApiJobObject = New JobFunctionality(_ApiJobLocation, language, 0)
						L.Debug("Calling JobOpening (location={location}, newJob={newJob}, args={args})", _ApiJobLocation, newJob, argsJoined)

						_LastOpenStatus = _ApiJobObject.OpenJob(_ApiJobLocation, newJob, args, sizeOfExistingQ3ProcessList)
						L.Information("JobOpening returned {openStatus} (apiInitialized={apiInit}) in {ms} ms", _LastOpenStatus, _ApiJobObject IsNot Nothing, startupTimer.ElapsedMilliseconds)

					Catch ex As Exception
						_LastOpenErrorMessageInternal = $"Initialize BelneRex (DebugPrint) functions {ex.GetType().Name} {ex.Message}"
						_ApiJobObject = Nothing
						_ApiStartUpStatus = StartUpStatus.Undefined
						_ProjectName = String.Empty
						L.Error(ex, "Exception while starting Syleza job (location={location}, pathFromArgs={pathFromArgs}, workdir={workdir}, x64={is64}) in {ms} ms", _ApiJobLocation, pathFromArgs, Environment.CurrentDirectory, Environment.Is64BitProcess, startupTimer.ElapsedMilliseconds)
						Return False
					End Try

					Dim openedStatus As Integer = _LastOpenStatus

					' The live check can itself clear _ApiJobObject and may flag a reconnect. It
					' then returns 0, which takes the failure branch below.
					If openedStatus > 0 Then
						' perform a runtime test to see if running and requested job isn't obviously broken

						_LastOpenStatus = GetSylezaJobOpenStatus()
					End If

					If _LastOpenStatus > 0 Then
						_ProjectName = Path.GetFileName(_ApiJobLocation)

						' Statuses 2 and 3 only add a log line; any positive status, including a
						' pid above 3, counts as success.
						If _LastOpenStatus = 2 Then
							L.Information("Syleza job opened (location={location}, project={project})", _ApiJobLocation, _ProjectName)
						End If

						If _LastOpenStatus = 3 Then
							L.Information("Syleza job connected (location={location}, project={project})", _ApiJobLocation, _ProjectName)
						End If
					Else
						' Keeps a more specific message already set by the live check.
						If String.IsNullOrWhiteSpace(_LastOpenErrorMessageInternal) Then
							_LastOpenErrorMessageInternal = $"Unexpected status when trying to open job {openedStatus} with {_ApiJobLocation}"
						End If

						_ApiJobObject = Nothing
						_ApiStartUpStatus = StartUpStatus.Undefined
						_ProjectName = String.Empty
						L.Warning("Syleza job open returned {openStatus} (status={status}, location={location}, error={error}) in {ms} ms", openedStatus, _LastOpenStatus, _ApiJobLocation, _LastOpenErrorMessageInternal, startupTimer.ElapsedMilliseconds)
						Return False
					End If

					' Set only here, after the live check. Every earlier failure leaves Undefined,
					' so SylezaStart can be called again.
					_ApiStartUpStatus = StartUpStatus.OutsideSyleza
					L.Information("Syleza startup completed (project={project}, status={status}) in {ms} ms", _ProjectName, _LastOpenStatus, startupTimer.ElapsedMilliseconds)
					Return True

				End If

			End If

		End If

	End Function


	''' <summary>
	''' Method used to start Syleza connection. Can be called whenever to see whether it is started or not compared to Macro flow
	''' </summary>
	''' <returns>JobFunctionality object which is later used to wrap all API methods to interact with Syleza instance</returns>
	Public Function GetSylezaJob() As JobFunctionality
		Return _ApiJobObject
	End Function

	''' <summary>
	''' Project name of the connection which is also used to connect within api so it should be used as a reference to perform connection in case of recovery needs 
	''' </summary>
	''' <returns>String with project/job name which is also last segment of the path to the given job</returns>
	Public Function GetSylezaProjectName() As String
		Return _ProjectName
	End Function

	' reset ALL information which is not retained after macro ends and which has to be acquired for whatever reason again 
	Private Sub ResetCurrentSylezaConnection()

		_ApiStartUpStatus = StartUpStatus.Undefined
		_ApiJobObject = Nothing
		_ProjectName = String.Empty
		_LastOpenStatus = 0

	End Sub

	' perform test for existing process which could already be connected to Syleza so it should be reattached instead
	Private Function CheckForRunningJobManagerProcessAndCanAttachTo(pathFromArgs As String, startupJobLocation As String, ByRef pidRunning As Integer, ByRef retrieveErrorMessage As String) As Boolean

		pidRunning = StartUpStatus.Undefined
		retrieveErrorMessage = String.Empty

		Dim q3Path As String = pathFromArgs
		If q3Path Is Nothing Then q3Path = String.Empty
		q3Path = q3Path.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
		' "C:\App\bin" and "C:\App" both resolve to "C:\App\bin\" plus cQ3Exe. The "bin" test
		' ignores case, so "C:\App\Bin" is treated the same way.
		Dim q3ExePath As String = If(String.Equals(Path.GetFileName(q3Path), "bin", StringComparison.OrdinalIgnoreCase), Path.Combine(q3Path, cQ3Exe), Path.Combine(q3Path, "bin", cQ3Exe))


		Dim arg1 As String = startupJobLocation
		If arg1 Is Nothing Then arg1 = String.Empty
		arg1 = arg1.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
		Dim startupSylezaJobFolderName As String = Path.GetFileName(arg1)
		' Window titles are compared with forward slashes, so the search term is normalised the
		' same way.
		Dim startupJobAsSearchTerm As String = Path.GetFullPath(arg1).Replace("\", "/")

		Dim possibleIdsForProcess As New List(Of Integer)

		For Each p As Process In Process.GetProcessesByName(cQ3)
			Try
				If p.HasExited Then Continue For

				' MainModule throws for processes that cannot be inspected, such as those of
				' another bitness. Those processes are skipped and logged at Debug.
				Dim q3ProcessPath As String = p.MainModule.FileName
				Dim q3Title As String = p.MainWindowTitle.Replace("\", "/")

				' The path comparison ignores case; the title comparison is case-sensitive. The
				' title test is a substring match, so a job at "C:/Jobs/A" also matches an instance
				' showing "C:/Jobs/AB", which yields several candidates.
				If String.Equals(Path.GetFullPath(q3ProcessPath), Path.GetFullPath(q3ExePath), StringComparison.OrdinalIgnoreCase) Then
					' check path on disk

					If q3Title.IndexOf(startupJobAsSearchTerm) >= 0 Then
						' check if project is loaded inside instance (q3Title starts with location of project)

						possibleIdsForProcess.Add(p.Id)
					End If
				End If

			Catch ex0 As Exception
				L.Debug(ex0, "Db3 inspect process failed for process {id}", p.Id)
			Finally
				p.Dispose()
			End Try
		Next

		' Exactly one candidate is required; none or several abort startup instead of guessing.
		If possibleIdsForProcess.Count = 1 Then
			pidRunning = possibleIdsForProcess(0)
			Return True
		Else
			If possibleIdsForProcess.Count = 0 Then
				retrieveErrorMessage = $"Missing running instance of q3.exe linked to {startupSylezaJobFolderName} in {Path.GetDirectoryName(q3ExePath)}"
			Else
				retrieveErrorMessage = $"Multiple running instance candidates for {startupSylezaJobFolderName}"
			End If
			Return False
		End If

	End Function


	''' <summary>
	''' Necessary function wrapper for api stop method - takes care of deactivating declaration that job connection is still active and active object 
	''' </summary>
	''' <param name="CurrentAPIJobObject">Most recently known reference to job connection inside Syleza</param>
	Public Sub AbandonSylezaJob(ByRef CurrentAPIJobObject As JobFunctionality)

		' ByRef clears the caller's variable as well as the module reference.
		CurrentAPIJobObject = Nothing
		ResetCurrentSylezaConnection()

	End Sub


	''' <summary>
	''' When reconciliation of states between existing jobfunc connection so tests fail it's possible to mark it for reconnection so it can be performed later
	''' </summary>
	''' <param name="CurrentAPIJobObject">Most recently known reference to job connection inside Syleza</param>
	''' <param name="Reason">String description of issue which resulted in need to reconnect (presented to user at point where macro gets blocked)</param>
	''' <remarks>This command has to be run in jobfunc instance space (call encapsulation via GetSylezaJob().Invoke etc.)</remarks>
	Public Sub RequireSylezaReconnection(ByRef CurrentAPIJobObject As JobFunctionality, Reason As String)

		' The flag persists until ConfirmSylezaJobConnection, and the next SylezaStart then demands
		' a single running q3 process for the job.
		_RestartSylezaConnectionRequired = True
		_LastOpenErrorMessageInternal = If(String.IsNullOrWhiteSpace(Reason), "Unknown reason for connection re-setup", Reason.Trim())

		L.Warning("Requiring Syleza reconnection (lastQ3Pid={lastQ3Pid}, reason={reason})", _LastDetectedQ3Pid, _LastOpenErrorMessageInternal)

		AbandonSylezaJob(CurrentAPIJobObject)

	End Sub

	''' <summary>
	''' Macro or starting method should do this routinely to evaluate whether startup sequence should be completely restarted
	''' </summary>
	''' <returns>If Syleza connection should be terminated and reconnection sequence should be run to get new functionality instance and to get back working connection</returns>
	Public Function IsSylezaReconnectionRequired() As Boolean
		Return _RestartSylezaConnectionRequired
	End Function

	''' <summary>
	''' Command used by Macro to remove FLAG which triggered full reconnect which is required for action to resume properly. Start up should only be subsequently required if new junk piles up during working of macro outside of necessary flow
	''' </summary>
	''' <remarks>If you want to reattach connection after server failure change new job flag to false and invoke SylezaStart again</remarks>
	Public Sub ConfirmSylezaJobConnection()

		_RestartSylezaConnectionRequired = False
		_LastDetectedQ3Pid = StartUpStatus.Undefined
		_LastOpenErrorMessageInternal = String.Empty

	End Sub

	' See if we can even try to get job
	Public Function GetSylezaJobOpenStatus() As Integer

		' Returns 0 when there is no job object or the connection is lost. A status above 3 is a
		' pid verified as a live cQ3 process; 1 to 3 are returned unchecked.
		If _ApiJobObject Is Nothing Then
			Return StartUpStatus.Undefined
		End If

		Dim detectedStatus As Int32 = 0
		Dim detectedPid As Integer = 0

		Try

			detectedStatus = _ApiJobObject.GetJobOpenStatus()

			If detectedStatus <= 0 Then

				' if current run matching some stuff fails and we were connected or at least we came to a prior point from where reconnecting makes sense thatn we will leave 
				If _LastOpenStatus > 3 OrElse _LastDetectedQ3Pid > 3 Then
					' A reconnect is flagged only when a pid was seen before; on a first start the
					' state is just reset.
					_RestartSylezaConnectionRequired = True
					_LastOpenErrorMessageInternal = "Lost connection to Syleza for unknown reasons (complete restart is needed)"
				Else
					' if this is complete start of the macro (perhaps second launch) and prior connection doesn't exist then don't handle any error and let it flow to original error launch
					_LastOpenErrorMessageInternal = "Check for indication of Syleza status comes at wrong moment - code has to be flowed further and original statuses have to be obtained"
				End If

				' not right time to start acquiring other info so process can just be aborted which leaves code for next step
				ResetCurrentSylezaConnection()

				Return StartUpStatus.Undefined
			End If

			If detectedStatus > 3 Then
				detectedPid = detectedStatus
				_LastDetectedQ3Pid = detectedPid ' handle storage of pid separately so it can be used to check if reconnect can be made after it was no longer found
				' GetProcessById throws ArgumentException when no process has this id, so an
				' exited q3 is handled by the filtered Catch below, the same as a wrong process
				' name.
				Dim q3Process = Process.GetProcessById(detectedPid)
				Try
					' A reused pid now held by another program also counts as lost. The name
					' compare is case-sensitive.
					If q3Process.HasExited OrElse Not String.Equals(q3Process.ProcessName, cQ3) Then
						Throw New ArgumentException($"Found q3.exe with PID {detectedPid}. Seems all hope of establishing reconnection is lost.")
					End If
				Finally
					If q3Process IsNot Nothing Then q3Process.Dispose()
				End Try

				L.Debug("Syleza job functionality live (status={status}, pid={pid})", detectedStatus, detectedPid)
			Else
				L.Debug("Found within macro job connection - no tests to carry out (status={status})", detectedStatus)
			End If


			' perform work necessary to complete this call which is to register work done by API and declare success in technical realm
			_LastOpenErrorMessageInternal = String.Empty
			_LastOpenStatus = detectedStatus

		Catch ex As ArgumentException When detectedPid > 3
			_RestartSylezaConnectionRequired = True
			_LastDetectedQ3Pid = detectedPid
			_LastOpenErrorMessageInternal = $"Connection was lost to existing q3.exe with PID {detectedPid} (launched with {Path.GetFileName(_ApiJobLocation)})"
			L.Warning("Syleza job status check failed (status={status}, pid={pid}, error={error})", detectedStatus, detectedPid, ex.Message)
			' don't allow abused object to float around because it will surely bring errors and at least server has to exist now on that pc so people should be notified
			ResetCurrentSylezaConnection()
		Catch ex As Exception
			_LastOpenErrorMessageInternal = $"Initialize BelneRex (DebugPrint) functions {ex.GetType().Name} {ex.Message}"
			' in case that q3 existed either when basic starter fails and performs test (first one or second one is disabled so there's possibility to get stuck inside
			If detectedStatus > 3 OrElse _LastOpenStatus > 3 OrElse _LastDetectedQ3Pid > 3 Then
				_RestartSylezaConnectionRequired = True
				_LastOpenErrorMessageInternal += ". Complete restart is needed due to present missing Q3 instance."
			End If
			L.Error(ex, "Unexpected failure while checking Syleza job status")
			' don't allow abused object to float around because it will surely bring errors and at least server has to exist now on that pc so people should be notified
			ResetCurrentSylezaConnection()
		End Try

		' After either Catch, the reset has set _LastOpenStatus to 0, so failures return 0.
		Return _LastOpenStatus
	End Function

	Public Function GetSylezaLastOpenError() As String
		Return _LastOpenErrorMessageInternal
	End Function


	''' <summary>
	''' Necessary function wrapper for api stop method - takes care of deactivating API instance declaration and closing Syleza + db3 interaction resources of given job connection
	''' </summary>
	''' <param name="CurrentAPIJobObject">Most recently known reference to job connection inside Syleza</param>
	Public Sub CloseSylezaJob(ByRef CurrentAPIJobObject As JobFunctionality)

		' The caller's reference wins over the module's when both are set.
		Dim activeCallObject As JobFunctionality = If(CurrentAPIJobObject, _ApiJobObject)

		' More than 10 job properties is taken as a job loaded with real data. With a job object
		' present, 10 or fewer skips the close and flags a restart.
		Dim jobPropertyCount = If(activeCallObject?.JobProperties IsNot Nothing, activeCallObject.JobProperties.Count, 0)

		' Runs before invokeClose is computed, because the check can set the restart flag, which
		' then blocks the close.
		Dim detectedQ3Pid As Integer = If(
			(activeCallObject IsNot Nothing AndAlso _ApiJobObject IsNot Nothing AndAlso jobPropertyCount > 10),
			GetSylezaJobOpenStatus(),
			StartUpStatus.Undefined)

		Dim invokeClose As Boolean =
			activeCallObject IsNot Nothing AndAlso
			_ApiJobObject IsNot Nothing AndAlso
			detectedQ3Pid > StartUpStatus.Undefined AndAlso
			jobPropertyCount > 10 AndAlso
			Not _RestartSylezaConnectionRequired

		If (activeCallObject IsNot Nothing AndAlso jobPropertyCount <= 10) Then

			' don't allow abused object to float around because it will surely fail so it should be shown what has to be done to run things properly
			_RestartSylezaConnectionRequired = True
			_LastOpenErrorMessageInternal = "Improper job which may be connected but missing dataset correctly - application cannot be stopped easily"

		End If

		' try to close job only if it's loaded inside of q3 properly and if any obvious number of properties shows that the thing was carried on to real project
		If invokeClose Then

			Try
				L.Information("Closing Syleza job (activeCall={hasActiveCall}, ourReference={hasOwn})", CurrentAPIJobObject IsNot Nothing, _ApiJobObject IsNot Nothing)
				activeCallObject.CloseJob()
				_LastOpenErrorMessageInternal = String.Empty
			Catch ex As Exception
				_LastOpenErrorMessageInternal = $"Initialize BelneRex (DebugPrint) functions {ex.GetType().Name} {ex.Message}"
				_RestartSylezaConnectionRequired = True ' in case of failure app should be stopped again to get out of whatever problematic stage app was able to get into
				L.Error(ex, "Exception while closing Syleza job")
			End Try

		Else

			If activeCallObject IsNot Nothing Then
				L.Information("Skipping exact close of Syleza job due to open issues (Q3Status={q3Status}, propertyCount={propertyCount}) - flagged for restart (restartRequired={restartRequired})", detectedQ3Pid, jobPropertyCount, _RestartSylezaConnectionRequired)
			End If

		End If

		' Runs on every path, including a failed close, so both references are always cleared.
		AbandonSylezaJob(CurrentAPIJobObject)

	End Sub


	''' <summary>
	''' Easy check which can be done whenever to see if Syleza connection process reports start 
	''' </summary>
	''' <returns>TRUE if startup sequence was closed elsewhere</returns>
	Public Function IsSylezaStarted() As Boolean

		' Both WithinSyleza and OutsideSyleza count as started.
		If _ApiStartUpStatus = StartUpStatus.Undefined Then
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' Meta section containing work arounds to setup Syleza connection from macro space which is controlled by Hydra and Springs
	''' </summary>
	''' <remarks></remarks>
	Private _ApiJobLocation As String = String.Empty

	''' <summary>
	''' Method used to pass folder location to the code so later startup routine can be triggered successfully.  
	''' </summary>
	''' <param name="location">Path like C:\Work\AB123</param>
	''' <remarks>Not necessary but helps a lot when API interaction inside Springs start deviating</remarks>
	Public Sub SetSylezaJobLocation(ByVal location As String)
		_ApiJobLocation = location
	End Sub

End Module
