Option Explicit On
Option Strict On
Imports System.IO
Imports System.Reflection
Imports System.Threading

Namespace ExceptionHandling
    ''' <summary>
    ''' 32-bit FNV-1a: each UTF-16 code unit is XORed in whole, then multiplied by the FNV prime.
    ''' Null and empty input both return the offset basis &amp;H811C9DC5.
    ''' </summary>
    Friend NotInheritable Class FnvHash
        Friend Shared Function ComputeHash(text As String) As UInt32
            Dim hash As UInt32 = &H811C9DC5UI
            Dim prime As UInt32 = 16777619UI
            Dim index As Integer
            If text IsNot Nothing Then
                For index = 0 To text.Length - 1
                    hash = (CUInt(AscW(text(index))) Xor hash) * prime
                Next
            End If
            Return hash
        End Function
    End Class
End Namespace
Namespace ExceptionHandling
    ''' <summary>
    ''' Handles loading of embedded assemblies.
    ''' </summary>
    Friend NotInheritable Class AssemblyResolver
        ''' <summary>
        ''' Static lock shared among all threads.
        ''' </summary>
        Private Shared ReadOnly _lock As Object = New Object()

        ''' <summary>
        ''' Set to 1 when loading this.
        ''' </summary>
        Private Shared _loadingFlags As Integer

        ''' <summary>
        ''' Assembly cache dictionary.
        ''' </summary>
        Private Shared ReadOnly _assemblies As New Dictionary(Of String, Boolean)

        ''' <summary>
        ''' Managed assembly resource name dictionary (key=full assembly name, value=resource name).
        ''' </summary>
        Private Shared ReadOnly ManagedAssemblies As New Dictionary(Of String, String)

        ''' <summary>
        ''' Managed assembly symbol resource dictionary (key=full assembly name, value=resource name).
        ''' </summary>
        Private Shared ReadOnly ManagedAssemblySymbols As New Dictionary(Of String, String)

        ''' <summary>
        ''' Runs once before the first use of the class. Keys must be the lowercase,
        ''' culture-prefixed names built by GetFullAssemblyName, because the dictionary compares
        ''' ordinally and case-sensitively. A duplicate key makes Add throw, which fails the type
        ''' initializer and every later access to the class.
        ''' </summary>
        Shared Sub New()
            ' *** BEGIN: Embedded assemblies.
            ManagedAssemblies.Add(Localization.StringTable.GetText379(), Localization.StringTable.GetText380())
            ManagedAssemblies.Add(Localization.StringTable.GetText381(), Localization.StringTable.GetText382())
            ManagedAssemblies.Add(Localization.StringTable.GetText383(), Localization.StringTable.GetText384())
            ManagedAssemblies.Add(Localization.StringTable.GetText385(), Localization.StringTable.GetText386())
            ManagedAssemblies.Add(Localization.StringTable.GetText387(), Localization.StringTable.GetText388())
            ManagedAssemblies.Add(Localization.StringTable.GetText389(), Localization.StringTable.GetText390())
            ManagedAssemblies.Add(Localization.StringTable.GetText391(), Localization.StringTable.GetText392())
            ManagedAssemblies.Add(Localization.StringTable.GetText393(), Localization.StringTable.GetText394())
            ManagedAssemblies.Add(Localization.StringTable.GetText395(), Localization.StringTable.GetText396())
            ManagedAssemblies.Add(Localization.StringTable.GetText397(), Localization.StringTable.GetText398())
            ManagedAssemblies.Add(Localization.StringTable.GetText399(), Localization.StringTable.GetText400())
            ManagedAssemblies.Add(Localization.StringTable.GetText401(), Localization.StringTable.GetText402())
            ManagedAssemblies.Add(Localization.StringTable.GetText403(), Localization.StringTable.GetText404())
            ManagedAssemblies.Add(Localization.StringTable.GetText405(), Localization.StringTable.GetText406())
            ManagedAssemblies.Add(Localization.StringTable.GetText407(), Localization.StringTable.GetText408())
            ManagedAssemblies.Add(Localization.StringTable.GetText409(), Localization.StringTable.GetText410())
            ManagedAssemblies.Add(Localization.StringTable.GetText411(), Localization.StringTable.GetText412())
            ManagedAssemblies.Add(Localization.StringTable.GetText413(), Localization.StringTable.GetText414())
            ManagedAssemblies.Add(Localization.StringTable.GetText415(), Localization.StringTable.GetText416())
            ManagedAssemblies.Add(Localization.StringTable.GetText417(), Localization.StringTable.GetText418())
            ManagedAssemblies.Add(Localization.StringTable.GetText419(), Localization.StringTable.GetText420())
            ManagedAssemblies.Add(Localization.StringTable.GetText421(), Localization.StringTable.GetText422())
            ManagedAssemblies.Add(Localization.StringTable.GetText423(), Localization.StringTable.GetText424())
            ManagedAssemblies.Add(Localization.StringTable.GetText425(), Localization.StringTable.GetText426())
            ManagedAssemblies.Add(Localization.StringTable.GetText427(), Localization.StringTable.GetText428())
            ManagedAssemblies.Add(Localization.StringTable.GetText429(), Localization.StringTable.GetText430())
            ManagedAssemblies.Add(Localization.StringTable.GetText431(), Localization.StringTable.GetText432())
            ManagedAssemblies.Add(Localization.StringTable.GetText433(), Localization.StringTable.GetText434())
            ManagedAssemblies.Add(Localization.StringTable.GetText435(), Localization.StringTable.GetText436())
            ManagedAssemblies.Add(Localization.StringTable.GetText437(), Localization.StringTable.GetText438())
            ManagedAssemblies.Add(Localization.StringTable.GetText439(), Localization.StringTable.GetText440())
            ManagedAssemblies.Add(Localization.StringTable.GetText441(), Localization.StringTable.GetText442())
            ManagedAssemblies.Add(Localization.StringTable.GetText443(), Localization.StringTable.GetText444())
            ManagedAssemblies.Add(Localization.StringTable.GetText445(), Localization.StringTable.GetText446())
            ' *** END: Embedded assemblies.

        End Sub

        Public Shared Sub Register(deflated As Boolean)
            ' Only the first call has any effect, even if it passed False. Later calls, including
            ' ones with deflated True, return without attaching a handler, so the handler is never
            ' attached twice.
            If Interlocked.Exchange(_loadingFlags, 1) = 1 Then
                Exit Sub
            End If
            If deflated Then
                Dim handler As ResolveEventHandler = ResolveHandlerHolder.ResolveHandler
                If handler Is Nothing Then
                    handler = New ResolveEventHandler(AddressOf ResolveAssembly)
                    ResolveHandlerHolder.ResolveHandler = handler
                End If
                ' AssemblyResolve is raised only after normal probing fails, so assemblies the
                ' runtime finds itself take precedence over embedded copies.
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, handler
            End If
        End Sub

        ''' <summary>
        ''' Matches on simple name and culture only, ignoring case, version and public key token, so
        ''' any loaded version satisfies the request. Returns Nothing when no loaded assembly
        ''' matches.
        ''' </summary>
        Private Shared Function GetLoadedAssembly(assemblyName As AssemblyName) As Assembly
            Dim app As AppDomain = AppDomain.CurrentDomain
            Dim assemblies() As Assembly = app.GetAssemblies()
            Dim i As Integer
            For i = 0 To assemblies.Length - 1
                Dim name As AssemblyName = assemblies(i).GetName()

                If String.Equals(name.Name, assemblyName.Name, StringComparison.InvariantCultureIgnoreCase) _
                    AndAlso String.Equals(CultureNameOrEmpty(name.CultureInfo), CultureNameOrEmpty(assemblyName.CultureInfo), StringComparison.InvariantCultureIgnoreCase) Then
                    Return assemblies(i)
                End If
            Next i

            Return Nothing
        End Function


        ''' <summary>
        ''' Concatenates the culture name with the assembly name.
        ''' This is used to generate a lookup key for the embedded assembly resource.
        ''' </summary>
        ''' <param name="assemblyName">The name of the assembly.</param>
        ''' <returns>The assembly's full name.</returns>
        Private Shared Function GetFullAssemblyName(assemblyName As AssemblyName) As String
            ' Example: "Sample.Lib" with a neutral culture gives "sample.lib"; with culture "de"
            ' it gives "de.sample.lib".
            Dim name As String = assemblyName.Name.ToLowerInvariant()

            If assemblyName.CultureInfo IsNot Nothing _
               AndAlso Not String.IsNullOrEmpty(assemblyName.CultureInfo.Name) Then
                name = (CultureNameOrEmpty(assemblyName.CultureInfo) & "." & name).ToLowerInvariant()
            End If

            Return name
        End Function


        Private Shared Sub CopyStream(input As Stream, output As Stream)

            ' 80 KB is 81,920 bytes, below the 85,000-byte threshold for the large object heap.
            Dim buffer(80 * 1024 - 1) As Byte
            Dim read As Integer

            Do
                read = input.Read(buffer, 0, buffer.Length)
                ' Read returns 0 only at end of stream; shorter reads are written with their
                ' actual count.
                If (read <> 0) Then output.Write(buffer, 0, read) Else Exit Do

            Loop

        End Sub


        ''' <summary>
        ''' Retrieves a resource stream.
        ''' </summary>
        ''' <param name="resourceName">The full name of the embedded managed assembly resource.</param>
        ''' <returns>A stream containing data from the specified resource.</returns>
        Private Shared Function GetResourceStream(resourceName As String) As Stream
            Dim executingAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' EndsWith(String) uses a case-sensitive, current-culture comparison; other names are
            ' returned without decompression.
            If resourceName.EndsWith(".deflated") Then


                Using manifestResourceStream As Stream = executingAssembly.GetManifestResourceStream(resourceName)

                    Using deflatedStream As New System.IO.Compression.DeflateStream(manifestResourceStream,
                           System.IO.Compression.CompressionMode.Decompress)


                        ' The data is copied into memory because both wrapping streams are
                        ' disposed on return, and DeflateStream cannot report Length, which
                        ' StreamToBytes needs.
                        Dim inflatedStream As New System.IO.MemoryStream()

                        CopyStream(deflatedStream, inflatedStream)

                        ' Rewinds so the caller reads from the first byte rather than from the
                        ' end.
                        inflatedStream.Position = 0

                        Return inflatedStream

                    End Using
                End Using
            Else
                ' Yields Nothing when no resource of that name is embedded.
                Return executingAssembly.GetManifestResourceStream(resourceName)
            End If
        End Function

        ''' <summary>
        ''' Gets an embedded managed assembly resource.
        ''' </summary>
        ''' <param name="assemblies">The managed assemblies dictionary.</param>
        ''' <param name="fullName">The full name of the embedded managed assembly resource.</param>
        ''' <returns>The stream of the embedded managed assembly or nothing if the specified resource does not exist.</returns>
        Private Shared Function GetAssemblyResourceStream(assemblies As Dictionary(Of String, String), fullName As String) As Stream
            Dim resourceName As String = Nothing

            If assemblies.TryGetValue(fullName, resourceName) Then
                Return GetResourceStream(resourceName)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads from a stream.
        ''' </summary>
        ''' <param name="stream">The stream to read.</param>
        ''' <returns>The bytes read from the stream.</returns>
        Private Shared Function StreamToBytes(stream As Stream) As Byte()
            ' The stream must support Length and hold under 2 GB for CInt. An empty stream gives
            ' an empty array, since the upper bound is -1.
            Dim bytes(CInt(stream.Length) - 1) As Byte
            stream.Read(bytes, 0, bytes.Length)
            Return bytes
        End Function


        ''' <summary>
        ''' Loads an embedded assembly.
        ''' </summary>
        ''' <param name="assemblies">The embedded assemblies dictionary.</param>
        ''' <param name="symbolResources">The embedded assembly symbol resources dictionary.</param>
        ''' <param name="assemblyName">The name of the assembly to load.</param>
        ''' <returns>The loaded assembly or nothing if the assembly was not found.</returns>
        Private Shared Function LoadAssembly(assemblies As Dictionary(Of String, String), symbolResources As Dictionary(Of String, String), assemblyName As AssemblyName) As Assembly
            ' The full name of the assembly.
            Dim fullName As String = GetFullAssemblyName(assemblyName)

            ' Holds the assembly image after any decompression done in GetResourceStream.
            Dim assemblyBytes() As Byte

            ' Get the resource stream containing the deflated assembly.
            Using assemblyStream As Stream = GetAssemblyResourceStream(assemblies, fullName)

                ' Check it exists.
                If assemblyStream Is Nothing Then
                    ' Nothing here means no embedded entry; ResolveAssembly then records the name
                    ' as tried.
                    Return Nothing
                End If

                ' Read the deflated assembly from the resource stream.
                assemblyBytes = StreamToBytes(assemblyStream)
            End Using

            ' Get the resource stream containing the symbol store.
            Using assemblySymbolStream As Stream = GetAssemblyResourceStream(symbolResources, fullName)
                ' Is there a symbol store?
                If assemblySymbolStream IsNot Nothing Then
                    ' Yes, so read it.
                    Dim assemblySymbolBytes() As Byte = StreamToBytes(assemblySymbolStream)

                    ' Load the managed assembly.
                    Return System.Reflection.Assembly.Load(assemblyBytes, assemblySymbolBytes)
                End If
            End Using

            ' Return the loaded assembly.
            Return System.Reflection.Assembly.Load(assemblyBytes)

        End Function


        ''' <summary>
        ''' Order: skip names that already failed, reuse an already loaded match, load from embedded
        ''' resources, then make a final Load for retargetable names only.
        ''' </summary>
        Public Shared Function ResolveAssembly(sender As Object, e As ResolveEventArgs) As Assembly
            Dim loadedAssembly As Assembly
            Dim assemblyName As String = e.Name
            Dim assemblyAsName As New AssemblyName(assemblyName)


            ' The lock guards the dictionary and the load, so a second thread resolving the same
            ' name waits and then finds the assembly the first one loaded.
            SyncLock _lock
                ' Check for recursion.
                If _assemblies.ContainsKey(assemblyName) Then

                    ' If already in the dictionary then we've failed to load it previously.
                    Return Nothing

                End If

                ' Check for an already loaded assembly.
                ' (the AssemblyResolve event only fires when an appropriate assembly cannot be found,
                '  however if more than one assembly with the same name and culture but differing versions
                '  is loaded, it is possible that the load request is bound to an already loaded assembly)
                loadedAssembly = GetLoadedAssembly(assemblyAsName)
                If loadedAssembly IsNot Nothing Then
                    Return loadedAssembly
                End If


                ' Attempt to load the assembly.
                loadedAssembly = LoadAssembly(
                    ManagedAssemblies,
                    ManagedAssemblySymbols, assemblyAsName)
            End SyncLock

            ' Successful?
            If loadedAssembly Is Nothing Then

                ' No, so add/update the dictionary with an entry to signify the assembly has been tried to load (to prevent recursion).
                SyncLock _lock
                    ' The mark is set before the fallback Load below, which can raise
                    ' AssemblyResolve again for the same name; the nested call then returns
                    ' Nothing instead of recursing. The indexer, unlike Add, tolerates a second
                    ' thread marking the same name.
                    _assemblies(assemblyName) = True
                End SyncLock

                ' Last ditch attempt to load an assembly.
                If (assemblyAsName.Flags And AssemblyNameFlags.Retargetable) <> 0 Then
                    ' Retargetable references can be redirected by the runtime to another
                    ' publisher's assembly, so only they get this plain Load.
                    loadedAssembly = System.Reflection.Assembly.Load(assemblyAsName)
                End If
            End If

            Return loadedAssembly
        End Function


        ''' <summary>
        ''' Returns the name of the culture using CultureInfo.Name if the specified culture information is valid;
        ''' otherwise, returns an empty string.
        ''' </summary>
        ''' <param name="cultureInfo">The culture.</param>
        Private Shared Function CultureNameOrEmpty(cultureInfo As System.Globalization.CultureInfo) As String
            ' Null and the invariant culture both map to an empty name, so they compare equal in
            ' GetLoadedAssembly.
            If cultureInfo Is Nothing Then Return String.Empty
            Return cultureInfo.Name
        End Function

        ''' <summary>
        ''' Holds the assembly resolve event handler.
        ''' </summary>
        Private NotInheritable Class ResolveHandlerHolder

            ''' <summary>
            ''' The callback to invoke when an assembly cannot be resolved.
            ''' </summary>
            Public Shared ResolveHandler As ResolveEventHandler

        End Class

    End Class
End Namespace
