Imports System.Reflection
Imports System.IO
Imports MemberTopology
Imports Resources2

Namespace BelneRex
''' <summary>
''' AssemblyResolver
'''   Manage loading assemblies from specific syleza run path
'''   
''' Handles:
'''   Assembly load resolution
'''   Update environment variables
''' 
''' </summary>
Public NotInheritable Class AssemblyResolver

    ''' <summary>
    ''' Only shared members exist, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared _sylezaRunPath As String

    Private Shared _assemblyResolverHooked As Boolean

    ''' <summary>
    ''' Strips outer whitespace, then surrounding double quotes, then trailing separators, in that
    ''' order. Example: "D:\Run\" with spaces around it becomes D:\Run. Null, empty or whitespace
    ''' input returns ResourceStrings.c().
    ''' </summary>
    Public Shared Function NormalizeSylezaRunPath(ByVal sylezaPath As String) As String
        If String.IsNullOrWhiteSpace(sylezaPath) Then
            Return ResourceStrings.c()
        End If

        Return sylezaPath.Trim().Trim(""""c).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' True only when the folder exists and its last name matches ResourceStrings.[OF]() ignoring
    ''' case. Trailing separators are removed first, so GetFileName returns the folder name rather
    ''' than an empty string.
    ''' </summary>
    Public Shared Function IsSylezaRunFolder(ByVal sylezaPath As String) As Boolean
        Dim normalizedPath As String = NormalizeSylezaRunPath(sylezaPath)
        If normalizedPath = ResourceStrings.c() OrElse Not Directory.Exists(normalizedPath) Then
            Return False
        End If

        Return String.Equals(Path.GetFileName(normalizedPath), ResourceStrings.[OF](), StringComparison.OrdinalIgnoreCase)
    End Function
    Public Shared Sub Hook(sylezaPath As String)

        sylezaPath = NormalizeSylezaRunPath(sylezaPath)

        ' Log the normalized syleza run path
        AppGlobals.LoggerFor(ResourceStrings.zS()).Debug(ResourceStrings.zs(), sylezaPath)
        ' Validate the Syleza run path is not empty and exists
        If String.IsNullOrEmpty(sylezaPath) OrElse Not Directory.Exists(sylezaPath) Then
            ' Log a warning message if the path is invalid or does not exist
            AppGlobals.LoggerFor(ResourceStrings.zS()).Warning(ResourceStrings.zT(), sylezaPath)
            ' An invalid path leaves everything untouched: no variables are set, no handler is
            ' added, and any earlier _sylezaRunPath stays in effect.
            Return
        End If

        ' Set the Syleza run path
        _sylezaRunPath = sylezaPath
        ' Set the environment variables
        SetEnvironmentVariables(_sylezaRunPath)

        ' Log information about the process
        AppGlobals.LoggerFor(ResourceStrings.zS()).Information _
            (ResourceStrings.zt(),
            Environment.Is64BitProcess,
            Environment.Is64BitOperatingSystem,
            Environment.Version.ToString(),
            AppDomain.CurrentDomain.BaseDirectory)

        ' Set the root environment variable to the Syleza run path
        Environment.SetEnvironmentVariable(ResourceStrings.zU(), _sylezaRunPath)
        AppGlobals.LoggerFor(ResourceStrings.zS()).Debug(ResourceStrings.zu(), _sylezaRunPath)

        ' Look for the run folder beside the Syleza run path
        Dim sylezaToModelRunPath As String = Directory.GetParent(_sylezaRunPath)?.FullName
        ' GetParent returns Nothing for a drive root, so the run path itself is used then. The
        ' sibling folder is preferred; the one inside the run path is tried only when the sibling
        ' is missing.
        Dim cxxRunPath = Path.Combine(If(sylezaToModelRunPath, _sylezaRunPath), ResourceStrings.zV())


        ' If not found, try inside the Syleza run path
        If Not Directory.Exists(cxxRunPath) Then
            cxxRunPath = Path.Combine(_sylezaRunPath, ResourceStrings.zV())
        End If

        ' Set the environment variable if found
        If Directory.Exists(cxxRunPath) Then
            ' Set for this process, and inherited by child processes started after this point.
            Environment.SetEnvironmentVariable(ResourceStrings.zv(), cxxRunPath)
            AppGlobals.LoggerFor(ResourceStrings.zS()).Debug(ResourceStrings.zW(), cxxRunPath)
        Else
            AppGlobals.LoggerFor(ResourceStrings.zS()).Warning(ResourceStrings.zw(), cxxRunPath)
        End If

        ' Hook the assembly resolve event if it has not already been hooked
        If Not _assemblyResolverHooked Then
            ' AssemblyResolve fires only after normal probing fails. The handler reads
            ' _sylezaRunPath at each request, so a later Hook with another path redirects it
            ' without adding a second handler.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
            _assemblyResolverHooked = True
            AppGlobals.LoggerFor(ResourceStrings.zS()).Information(ResourceStrings.zX())
        Else
            AppGlobals.LoggerFor(ResourceStrings.zS()).Debug(ResourceStrings.zx())
        End If


        Dim prototypeBusinessLayerPath As String
        ' Define a list of assembly file names to check
        Dim assemblyFileNames As String() = {
                ResourceStrings.Oh(),
                ResourceStrings.zY(),
                ResourceStrings.zy(),
                ResourceStrings.OI()
            }

        ' Check for each assembly file in the list
        For Each assemblyFileName In assemblyFileNames
            ' Diagnostic only: size, time, versions and architecture are logged, and a missing
            ' file is just a warning.
            Dim assemblyPath As String = Path.Combine(_sylezaRunPath, assemblyFileName)

            If File.Exists(assemblyPath) Then
                ' Get detailed file information
                Dim fileInfo = New FileInfo(assemblyPath)
                Dim assemblyVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assemblyPath)

                ' Get assembly name for processor architecture
                Dim processorArchitecture = "Unknown"
                Try
                    ' GetAssemblyName throws for files that are not managed assemblies; the
                    ' architecture then stays "Unknown".
                    processorArchitecture = System.Reflection.AssemblyName.GetAssemblyName(assemblyPath).ProcessorArchitecture.ToString()
                Catch
                    ' Ignore if we can't get the processor architecture
                End Try

                AppGlobals.LoggerFor(ResourceStrings.zS()).Debug _
                    (ResourceStrings.zz(),
                        assemblyPath, fileInfo.Length, fileInfo.LastWriteTimeUtc,
                        assemblyVersionInfo.FileVersion, assemblyVersionInfo.ProductVersion,
                        processorArchitecture)
            Else
                AppGlobals.LoggerFor(ResourceStrings.zS()).Warning _
                    (ResourceStrings.aAA(), assemblyPath)
            End If
        Next


        prototypeBusinessLayerPath = Path.Combine(_sylezaRunPath, ResourceStrings.zy())
        If File.Exists(prototypeBusinessLayerPath) Then
            Try
                AppGlobals.LoggerFor(ResourceStrings.zS()).Information(ResourceStrings.aAa(), prototypeBusinessLayerPath)
                ' Loaded after the handler is added, so dependencies the runtime cannot find
                ' itself are looked up in the run folder. Every failure below is logged and
                ' swallowed, so Hook does not throw from this load.
                Dim prototypeBusinessLayerAssembly = Assembly.LoadFrom(prototypeBusinessLayerPath)
                'log the Assembly full name and location after successful load 
                AppGlobals.LoggerFor(ResourceStrings.zS()).Information(ResourceStrings.aAB(), prototypeBusinessLayerAssembly.FullName, prototypeBusinessLayerAssembly.Location)
            Catch ex As BadImageFormatException
                ' This exception commonly means the process bitness does not match the file, hence
                ' the logged Is64BitProcess.
                AppGlobals.LoggerFor(ResourceStrings.zS()).Error(ex, ResourceStrings.aAb(), Environment.Is64BitProcess, prototypeBusinessLayerPath)

            Catch ex As System.IO.FileLoadException
                Dim fusionLog As String = ResourceStrings.c()
                ' Reading FusionLog can itself throw, so it is guarded and falls back to
                ' ResourceStrings.c().
                Try
                    fusionLog = CType(ex, System.IO.FileLoadException).FusionLog
                Catch
                    ' Ignore if we can't get the fusion log
                End Try
                AppGlobals.LoggerFor(ResourceStrings.zS()).Error(ex, ResourceStrings.aAC(), prototypeBusinessLayerPath, fusionLog)
            Catch ex As FileNotFoundException
                AppGlobals.LoggerFor(ResourceStrings.zS()).Error(ex, ResourceStrings.aAc(), prototypeBusinessLayerPath)

            Catch ex As Exception
                AppGlobals.LoggerFor(ResourceStrings.zS()).Error(ex, ResourceStrings.aAD(), prototypeBusinessLayerPath)

            End Try

        Else
            AppGlobals.LoggerFor(ResourceStrings.zS()).Warning(ResourceStrings.aAd(), prototypeBusinessLayerPath)
        End If
    End Sub

    ''' <summary>
    ''' Puts the syleza run path in front of the process environment
    ''' search list unless it is already present.
    ''' </summary>
    ''' <param name="sylezaRunPath"></param>
    Private Shared Sub SetEnvironmentVariables(ByVal sylezaRunPath As String)
        ' Normalizes again so a raw path passed here behaves as one from Hook; invalid paths
        ' change nothing.
        Dim normalizedSylezaRunPath As String = NormalizeSylezaRunPath(sylezaRunPath)
        If normalizedSylezaRunPath = ResourceStrings.c() OrElse Not Directory.Exists(normalizedSylezaRunPath) Then
            Return
        End If

        Dim currentPathValue As String = If(Environment.GetEnvironmentVariable(ResourceStrings.aAE(), EnvironmentVariableTarget.Process), ResourceStrings.c())
        Dim alreadyPresent As Boolean = False

        ' Entries are normalized before comparing, so an existing entry "D:\Run\" in quotes
        ' matches D:\Run, and case is ignored.
        For Each entry In currentPathValue.Split(";"c)
            If String.Equals(NormalizeSylezaRunPath(entry), normalizedSylezaRunPath, StringComparison.OrdinalIgnoreCase) Then
                alreadyPresent = True
                Exit For
            End If
        Next

        If alreadyPresent Then
            AppGlobals.LoggerFor(ResourceStrings.aAe()).Debug(ResourceStrings.aAF(), normalizedSylezaRunPath)
        Else
            Dim updatedPathValue As String

            If currentPathValue = ResourceStrings.c() Then
                updatedPathValue = normalizedSylezaRunPath
            Else
                ' Prepended, so this folder is searched before the entries already listed.
                updatedPathValue = normalizedSylezaRunPath & ResourceStrings.oL() & currentPathValue
            End If

            ' The Process target changes only this process and its children, never the user or
            ' machine setting.
            Environment.SetEnvironmentVariable(ResourceStrings.aAE(), updatedPathValue, EnvironmentVariableTarget.Process)
            AppGlobals.LoggerFor(ResourceStrings.aAe()).Information(ResourceStrings.aAf(), normalizedSylezaRunPath)
        End If
    End Sub

    ''' <summary>
    ''' Resolve events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <returns>The resolved assembly, or Nothing.</returns>
    Private Shared Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly


        ' Requests whose name contains this marker are declined at once, before any logging or
        ' file check.
        If args.Name.Contains(ResourceStrings.aAG()) Then Return Nothing


        ' Ensure the _sylezaRunPath is valid before proceeding
        If String.IsNullOrWhiteSpace(_sylezaRunPath) Then
            AppGlobals.LoggerFor(ResourceStrings.aAg()).Warning _
                (ResourceStrings.aAH(), args.Name)


            Return Nothing
        End If

        ' Log the assembly resolution attempt
        AppGlobals.LoggerFor(ResourceStrings.aAg()).Debug(ResourceStrings.aAh(),
            args.Name,
            If(args.RequestingAssembly IsNot Nothing, args.RequestingAssembly.FullName, ResourceStrings.aAI())
        )

        ' Parse the assembly name
        Dim assemblySimpleName As String = New AssemblyName(args.Name).Name & ResourceStrings.aAi()

        ' Construct the path to the assembly in _sylezaRunPath
        Dim assemblyPath As String = Path.Combine(_sylezaRunPath, assemblySimpleName)

        ' Log the assembly path
        AppGlobals.LoggerFor(ResourceStrings.aAg()).Debug(ResourceStrings.aAJ(), assemblyPath)

        ' Check if the file exists
        If File.Exists(assemblyPath) Then
            Try
                ' Load the assembly from the specified path
                Dim loadedAssembly As Assembly = Assembly.LoadFrom(assemblyPath)

                ' Log the successful loading of the assembly
                AppGlobals.LoggerFor(ResourceStrings.aAg()).Debug(ResourceStrings.aAj(), loadedAssembly.FullName, assemblyPath)

                ' On any failure the handler logs and falls through to return Nothing, so the
                ' runtime raises its usual load failure rather than an exception from this
                ' handler.
                Return loadedAssembly
            Catch ex As BadImageFormatException
                'log the Processor architecture of the current process

                AppGlobals.LoggerFor(ResourceStrings.aAg()).Error(ex, ResourceStrings.aAK(), assemblyPath, Environment.Is64BitProcess)
            Catch ex As System.IO.FileLoadException
                Dim fusionLog As String = ResourceStrings.c()
                Try
                    fusionLog = CType(ex, System.IO.FileLoadException).FusionLog
                Catch
                    ' Ignore if we can't get the fusion log
                End Try
                AppGlobals.LoggerFor(ResourceStrings.aAg()).Error(ex, ResourceStrings.aAk(), assemblyPath, fusionLog)

            Catch ex As Exception
                ' Handle any other exceptions that may occur during assembly loading
                AppGlobals.LoggerFor(ResourceStrings.aAg()).Error(ex, ResourceStrings.aAL(), assemblySimpleName, _sylezaRunPath)
            End Try
        Else
            ' Log if the assembly file is not found
            AppGlobals.LoggerFor(ResourceStrings.aAg()).Debug(ResourceStrings.aAl(), assemblyPath)
        End If

        ' Return Nothing if the assembly was not resolved
        Return Nothing
    End Function

End Class
End Namespace
