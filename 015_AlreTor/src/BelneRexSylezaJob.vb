Imports API_Interface.SylezaObjects
Imports API_Interface.FunctionalityLayer
Imports Serilog

''' <summary>
''' This class represents a reference to a Syleza job and is used to interact with it.
''' It can run only once per macro execution and is not meant to be instantiated manually.
''' </summary>
<Obsolete("Use native API_Interface.FunctionalityLayer.JobFunctionality through StartSylezaAPI instead.")>
Public Class BelneRexSylezaJob
	Private Shared ReadOnly L As ILogger = Log.ForContext(Of BelneRexSylezaJob)()

	Private ReadOnly m_JobFunctionalityObject As JobFunctionality

	Public Property OpenStatus As Integer
	Public ReadOnly Property LastOpenErrorMessage As String = String.Empty

	Public Sub New(ByVal jobLocation As String, Optional language As String = "xx", Optional q3Pid As Integer = 0)
		m_JobFunctionalityObject = New JobFunctionality(jobLocation, language, q3Pid)
	End Sub

	Public Function GetJob() As JobFunctionality
		Return m_JobFunctionalityObject
	End Function

	''' <summary>
	''' Returns the open status. A value above 3 is taken as the linked process id and stored in
	''' Q3ProcessId; anything else stores 0. Any exception returns 0 and keeps its message in
	''' LastOpenErrorMessage.
	''' </summary>
	Public Function OpenJob(ByVal myJobName As String, ByVal newjob As Boolean, args As String(), Optional pidq3 As Integer = 0) As Integer
		' Cleared first so a message from an earlier call does not survive a later successful
		' open.
		_LastOpenErrorMessage = String.Empty

		Try
			'Hydra meta work aroudn encapsulates any webab folder into whatever script is passed to it, which affects path at which data is stored
			Dim myNewJobName = GetWebAbFolder(args)

			If myJobName.Length > 0 Then
				myJobName = myJobName.Replace("/"c, "\"c)
				L.Debug("Requested job folder path is {myJobName}", myJobName)
			End If

			' A pid above 3 from the caller is used directly as the status, so JobOpening is not
			' called when attaching to a running process.
			If pidq3 > 3 Then
				OpenStatus = pidq3
			Else
				OpenStatus = Syleza_API.JobFuncionalityLayer.JobOpening(myJobName, newjob, myNewJobName)
			End If

			If OpenStatus > 3 Then

				Dim folder As New IO.DirectoryInfo(myJobName & JobFunctionality.WebAbFolder)

				If folder.Exists Then
					JobFunctionality.RecursiveDelete(folder, False)
				Else
					folder.Create()
				End If

				m_JobFunctionalityObject.Q3ProcessId = OpenStatus

				If m_JobFunctionalityObject.Q3ProcessId > 3 Then
					' SetField throws MissingFieldException if the private field name no longer
					' exists, and the Catch below turns that into status 0.
					SetField(Of Syleza.Steel.Api.Ipc.Sender)(m_JobFunctionalityObject, "m_pSenderToSylezaJob", New Syleza.Steel.Api.Ipc.Sender)
				End If
			Else
				m_JobFunctionalityObject.Q3ProcessId = 0
			End If

			Return OpenStatus

		Catch ex As Exception
			_LastOpenErrorMessage = ex.Message
			OpenStatus = 0
			m_JobFunctionalityObject.Q3ProcessId = 0
			L.Error(ex, "Critical error when attempting to open job")
			Return OpenStatus
		End Try

	End Function

	''' <summary>
	''' Builds "base?path=storage&amp;parameters=a&amp;parameters=b" and publishes the storage part
	''' in the process variable ss_batchloc. For BELNEREX_MACRO_PATH "C:\M\bin" the result starts
	''' with "C:\M\bin\JobDef.xml?path=C:/M".
	''' </summary>
	Private Function GetWebAbFolder(args As String()) As String

		Dim myCurrentApplicationPath = IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)

		Dim myLocationPartOnStorage As String = String.Empty

		Dim myNewJobName As String = myCurrentApplicationPath & "\bin\Release\Fabrication"

		'Hydra meta work aroudn encapsulates any webab folder into whatever script is passed to it, which affects path at which data is stored
		Dim envPath = Environment.GetEnvironmentVariable("BELNEREX_MACRO_PATH")

		If Not String.IsNullOrEmpty(envPath) Then
			myNewJobName = IO.Path.Combine(envPath, "JobDef.xml")

			Dim lastRelevant = New IO.DirectoryInfo(envPath)

			If lastRelevant.Name.Equals("bin") Then
				myLocationPartOnStorage = lastRelevant.Parent.FullName.Replace("\", "/")
			Else
				myLocationPartOnStorage = envPath.Replace("\", "/")
			End If

			myNewJobName = myNewJobName & "?path=" + myLocationPartOnStorage

		ElseIf myCurrentApplicationPath.EndsWith("Release", True, Nothing) OrElse myCurrentApplicationPath.EndsWith("Debug", True, Nothing) Then

			' handle transmitting additional environment-wide info apart from just folder path
			Dim myFullLocationSplit As String() = myCurrentApplicationPath.Replace("\", "/").Split("/"c)
			If myFullLocationSplit.Length > 2 Then
				' Keeps the first three segments, so "C:/Work/Tool/bin/Release" gives
				' "C:/Work/Tool". This branch appends no "?path=" part.
				myLocationPartOnStorage = myFullLocationSplit(0) & "/" & myFullLocationSplit(1) & "/" & myFullLocationSplit(2)
				myLocationPartOnStorage = myLocationPartOnStorage.Replace("\", "/")
			End If

		Else

			If myCurrentApplicationPath.EndsWith("BelneRex", True, Nothing) Then

				myLocationPartOnStorage = myCurrentApplicationPath.Replace("\", "/")
				' Removes every case-sensitive "Bin" anywhere in the path, not only in a final
				' segment.
				myLocationPartOnStorage = myLocationPartOnStorage.Replace("Bin", "")
				myNewJobName = myNewJobName & "?path=" + myLocationPartOnStorage

				' handle transmitting additional environment-wide info apart from just folder path
				Dim japaths = myLocationPartOnStorage.LastIndexOf("/"c)
				' The last segment is cut after "?path=" was appended, so ss_batchloc gets the
				' parent while the returned name keeps the full path.
				If japaths > -1 Then
					myLocationPartOnStorage = myLocationPartOnStorage.Substring(0, japaths)
				End If

			End If

		End If

		' handle transmitting additional arguments 
		If args IsNot Nothing AndAlso args.Length > 0 Then

			Dim index As Integer = 0
			Dim myFirstCounter As Integer = 0

			' args must hold at least one element here. An args(0) equal to the job location is
			' not forwarded.
			If m_JobFunctionalityObject.JobLocation.CompareTo(args(0)) = 0 Then
				myFirstCounter += 1
			End If

			If myNewJobName.Length > 0 Then
				myNewJobName = myNewJobName & "&parameters="
			End If

			' With args {"C:\Job","a","b"} and job location "C:\Job", the tail becomes
			' "&parameters=a&parameters=b".
			For index = myFirstCounter To args.Length - 2
				myNewJobName = myNewJobName & args(index) & "&parameters="
			Next
			' After the loop, index is the argument following the last one appended, so the final
			' argument is added without a trailing separator.
			If index < args.Length Then
				myNewJobName = myNewJobName & args(index)
			End If

		End If

		Environment.SetEnvironmentVariable("ss_batchloc", myLocationPartOnStorage)

		Return myNewJobName
	End Function

#Region "Hack to set private field instead of API change (only reflection in api right now that will perhaps be fixed in the future)"
	Private Shared Sub SetField(Of T)(ByVal instance As Object, ByVal name As String, value As T)
		Dim instanceType As Type = instance.[GetType]()
		Dim fi = instanceType.GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
		If fi Is Nothing Then
			Throw New System.MissingFieldException(instanceType.FullName, name)
		End If
		fi.SetValue(instance, value)
	End Sub
#End Region

End Class
