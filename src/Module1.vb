' Takes one remote-control key from the command line and passes it to the running XXEngine3
' process. It does this through marker files in the working directory, by rewriting playback data
' files, and by dropping the engine's priority to Idle or killing it. For volume keys, Main takes
' a snapshot of the stored level, lets RemoteControl and the notch handlers change the shared
' module fields, and then writes the net change back to XXVX.dat, XXVV.dat and the XXDat*.dat
' files. KillEngine3 is where the engine gets signalled; its string parameter picks which marker
' file is written. Main waits first while another instance of this helper has a request pending.
Imports System.Threading

Module Module1
    ''' <summary>
    ''' Win32 thread access rights for OpenThread; the suspend and resume loops below pass
    ''' SUSPEND_RESUME.
    ''' </summary>
    <Flags()> _
    Enum ThreadAccess As Integer
        TERMINATE = (&H1)
        SUSPEND_RESUME = (&H2)
        GET_CONTEXT = (&H8)
        SET_CONTEXT = (&H10)
        SET_INFORMATION = (&H20)
        QUERY_INFORMATION = (&H40)
        SET_THREAD_TOKEN = (&H80)
        IMPERSONATE = (&H100)
        DIRECT_IMPERSONATION = (&H200)
    End Enum

    ''' <summary>
    ''' Win32 call that ends the process behind a handle with the given exit code; ProcessIsRunning
    ''' uses it for its Kill and KillSelf modes.
    ''' </summary>
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByVal uExitCode As UInt32) As Integer

    ''' <summary>
    ''' Returns IntPtr.Zero when the thread can't be opened, so callers check for zero before using
    ''' the handle.
    ''' </summary>
    Private Declare Function OpenThread Lib "kernel32.dll" (ByVal dwDesiredAccess As ThreadAccess, ByVal bInheritHandle As Boolean, ByVal dwThreadId As UInt32) As IntPtr

    ''' <summary>
    ''' SuspendThread and ResumeThread raise and lower a per-thread suspend count; a thread runs
    ''' again only when its count is back to zero.
    ''' </summary>
    Private Declare Function SuspendThread Lib "kernel32.dll" (ByVal hThread As IntPtr) As UInt32

    Private Declare Function ResumeThread Lib "kernel32.dll" (ByVal hThread As IntPtr) As UInt32

    ''' <summary>
    ''' Each non-zero handle from OpenThread is closed right after use so no thread handles build
    ''' up.
    ''' </summary>
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hHandle As IntPtr) As Boolean


    ''' <summary>
    ''' Runs of carriage returns used to pad message box text; NL4 is appended to the volume error
    ''' boxes.
    ''' </summary>
    Public Const NL2 As String = vbCr & vbCr & vbCr
    Public Const NL4 As String = vbCr & vbCr & vbCr & vbCr
    Public Const NL6 As String = vbCr & vbCr & vbCr & vbCr & vbCr & vbCr
    Public Const NL8 As String = vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr & vbCr
    ''' <summary>
    ''' Fixed runs of 40 and 120 spaces for padding text.
    ''' </summary>
    Public Const SP40 As String = "                                        "
    Public Const SP120 As String = "                                                                                                                        "

    ''' <summary>
    ''' Untyped, so it holds the upper-cased first argument as an Object; every comparison against
    ''' it is a string comparison, and KillEngine3's StopGraphics branch reads it too.
    ''' </summary>
    Public RemoteCommand
    ''' <summary>
    ''' Shared by every process scan; each call to Process.GetProcessesByName overwrites it.
    ''' </summary>
    Public Processes As Process()
    ''' <summary>
    ''' Untyped and True by default; while True, KillEngine3's StartThrough path returns right after
    ''' signalling instead of waiting for XXDat0001.dau to disappear.
    ''' </summary>
    Public NoShow = True
    ''' <summary>
    ''' True while a StartThrough signal is in flight. KillEngine3 returns early for any other
    ''' parameter while this is set, so it must be False again before StartGraphics or similar calls
    ''' can act.
    ''' </summary>
    Public StartThrough As Boolean = False
    ''' <summary>
    ''' When True, KillEngine3's StartThrough path also writes VLevelValue and VLevelNotches into
    ''' XXStartThroughV.dat.
    ''' </summary>
    Public StartThroughDirect As Boolean = False
    ''' <summary>
    ''' 999 means no notches counted yet; the notch handlers reset it to 0 before adding or
    ''' subtracting steps.
    ''' </summary>
    Public VLevelNotches As Integer = 999
    ''' <summary>
    ''' Level in dB, moved by 1.5 dB per notch; the mapping routines below use the same 1.5 dB
    ''' spacing for levels 16 to 60.
    ''' </summary>
    Public VLevelDB As Decimal = 0
    ''' <summary>
    ''' Stays 999 until a notch handler sets it to the level from VLevelDifferenceWithStart plus the
    ''' notch count.
    ''' </summary>
    Public VLevelDirect As Integer = 999

    ''' <summary>
    ''' Largest signed 16-bit value; VLevelDifferenceWithStart refuses an up step when the stored
    ''' value divided by the volume factor would go past it.
    ''' </summary>
    Public MaxVolume16bits = 32767
    ''' <summary>
    ''' Current volume level; the up handler stops when it equals 48 and the down handler when it
    ''' equals 0.
    ''' </summary>
    Public VLevelValue As Integer = 0
    ''' <summary>
    ''' Cleared on the path that hands the key to XXHighEnd.exe.
    ''' </summary>
    Public VolUpDownFast As Boolean = True

    Public Sub Main()

        ' Index 0 of GetCommandLineArgs is the program itself, so the key is at index 1; it is
        ' upper-cased so later comparisons ignore case.
        Dim s = Environment.GetCommandLineArgs()
        RemoteCommand = s(1).ToUpper


        ' When VolumeForNoWallpaper.tst exists, the key is passed unchanged to XXHighEnd.exe in a
        ' hidden window without waiting, and none of the logic below runs.
        If IO.File.Exists("VolumeForNoWallpaper.tst") Then
            VolUpDownFast = False
            Dim p As New Process
            p.StartInfo.FileName = "XXHighEnd.exe"
            p.StartInfo.Arguments = RemoteCommand
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            p.Start()
        Else
            ' ProcessIsRunning skips the current process by id, so this is True only when another
            ' instance of the helper is alive. The loop then waits in 400 ms steps while that
            ' instance lives and XXRequestPending.dat exists, giving up after 100 rounds, which is
            ' about 40 seconds.
            If ProcessIsRunning("XXHERemote", True) Then
                Dim SleepLoop As Integer = 0
                Do
                    SleepLoop += 1
                    If SleepLoop > 100 Then Exit Do
                    If ProcessIsRunning("XXHERemote", True) = True Then
                        If Not IO.File.Exists("XXRequestPending.dat") Then Exit Do
                        Thread.Sleep(400)
                    Else
                        Exit Do
                    End If
                Loop
            End If

            ' WasRunning records whether XXVL.dat held a stored dB value; FirstVLevelChangeNumber
            ' is the level before RemoteControl, so the difference afterwards is the net number of
            ' notches applied.
            Dim WasRunning As Boolean = False
            Dim VLevelChangeNumber As Integer = 0
            Dim CurrentVLevelX As Integer
            Dim FirstVLevelChangeNumber As Integer

            ' The Do loop runs at most once because every path leaves it; it only serves as a
            ' block that can be exited early. Without XXStartThroughV.dat, VLevelValue stays 0 and
            ' WasRunning stays False.
            If RemoteCommand = "U" Or RemoteCommand = "D" Then
                Do
                    If Not IO.File.Exists("XXStartThroughV.dat") Then Exit Do
                    ' Reads the first line of XXVV.dat, or 24 when that file is missing or its
                    ' first line is empty.
                    VLevelValue = ObtainCurrentVLevel(False, VLevelValue)
                    If IO.File.Exists("XXVL.dat") Then WasRunning = True
                    Exit Do
                Loop
                ' Same read for XXVX.dat, again with 24 as the default.
                CurrentVLevelX = ObtainCurrentVLevelX(False)
                If Not WasRunning Then
                    ' Called with no arguments, so its own VLevelValue parameter is 24; without
                    ' XXVL.dat this sets VLevelDB to 36, otherwise to the value stored in the
                    ' file.
                    ObtainCurrentVolumeDB()
                    ' VLevelDB is turned into text for the lookup, so -6 matches level 44; a dB
                    ' value with no table entry, such as 36, leaves VLevelValue unchanged.
                    RemapdBToVolFactor(VLevelDB, VLevelValue)
                End If
                FirstVLevelChangeNumber = VLevelValue
            End If

            '--------------------------------------------------------------------
            RemoteControl()
            '--------------------------------------------------------------------

            If RemoteCommand = "U" Or RemoteCommand = "D" Then
                VLevelChangeNumber = VLevelValue - FirstVLevelChangeNumber
                CurrentVLevelX += VLevelChangeNumber
                ObtainCurrentVLevelX(True, CurrentVLevelX)
                ObtainCurrentVLevel(True, VLevelValue)
                ChangeDatFiles(VLevelChangeNumber)
                ' StartGraphics rewrites a hidden XXShutOff.dat and lowers the engine to Idle
                ' priority.
                KillEngine3("StartGraphics")
            End If

            ' Engine3IsRunning without arguments is False when the engine is absent or when
            ' Idle.dat exists. In that case P means resume, which needs the X3Pause.dat left
            ' behind by an earlier E key.
            If RemoteCommand = "P" Then
                If Not Engine3IsRunning Then
                    If Not IO.File.Exists("X3Pause.dat") Then
                        MsgBox("No Paused playback found")
                    Else
                        Dim _go As IO.FileStream
                        _go = IO.File.OpenWrite("X3ResumeFromPause.dat")
                        _go.Close()
                        _go = IO.File.OpenWrite("X3Restart.dat")
                        _go.Close()
                        KillEngine3("StartGraphics")
                    End If
                Else
                    ' StartThrough is set so that KillEngine3("StartThrough") acts. That call
                    ' clears the flag once it has signalled the engine, which lets the
                    ' StartGraphics call after it get past KillEngine3's StartThrough guard.
                    StartThrough = True
                    Dim _go As IO.FileStream
                    _go = IO.File.OpenWrite("X3Skip1m.dat")
                    _go.Close()
                    KillEngine3("StartThrough")
                    KillEngine3("StartGraphics")
                End If

            ElseIf RemoteCommand = "E" Then
                ' E pauses playback: it requests idle, writes X3Pause.dat and signals
                ' StartThrough. It then polls up to 100 times, 75 ms apart (about 7.5 seconds),
                ' for the engine to stop being active before patching the data files.
                Try
                    If Not Engine3IsRunning Then Exit Sub
                    SetX3MustIdle()
                    Dim _Pause As IO.FileStream
                    _Pause = IO.File.OpenWrite("X3Pause.dat")
                    _Pause.Close()
                    KillEngine3("StartThrough")
                    Dim I As Integer = 0
                    Do
                        I += 1
                        If I > 100 Then
                            MsgBox("Pause is failing !")
                            Exit Do
                        End If
                        If Not Engine3IsRunning Then
                            Thread.Sleep(50)

                            Dim rXdr As IO.StreamReader
                            Dim LockKey As String
                            Dim GoLine As String
                            rXdr = My.Computer.FileSystem.OpenTextFileReader("X3Pause.dat")
                            ' X3Pause.dat is read only once the engine is inactive; with fewer
                            ' than two lines there is nothing to patch and the helper ends.
                            If rXdr.EndOfStream Then
                                rXdr.Close()
                                Exit Sub
                            End If
                            LockKey = rXdr.ReadLine
                            If rXdr.EndOfStream Then
                                rXdr.Close()
                                Exit Sub
                            End If
                            GoLine = rXdr.ReadLine
                            rXdr.Close()
                            Dim DataFile As String = ""
                            Dim FLTFile As String = ""
                            Dim DataFileSequence As Integer = 0
                            ' Probes XXDat0001.dao, XXDat0002.dao and so on until one is missing;
                            ' the last existing number is used. Example: 0001 to 0003 exist, 0004
                            ' is missing, so XXDat0003 and XXFlt0003 are chosen. With none present
                            ' the number becomes 0000, and finding 0401 aborts.
                            Do
                                DataFileSequence += 1
                                If Not IO.File.Exists("XXDat" & DataFileSequence.ToString.PadLeft(4, "0") & ".dao") Then
                                    Exit Do
                                Else
                                    If DataFileSequence > 400 Then
                                        MsgBox("Something wrong with finding the data")
                                        Exit Sub
                                    End If
                                End If
                            Loop
                            DataFile = "XXDat" & (DataFileSequence - 1).ToString.PadLeft(4, "0")
                            FLTFile = "XXFlt" & (DataFileSequence - 1).ToString.PadLeft(4, "0")
                            Dim _DatFile As String = DataFile
                            Dim _FLTFile As String = FLTFile
                            ' For each pair, .dao is the live file and .dat the temporary copy
                            ' that replaces it after the rewrite.
                            _DatFile = DataFile & ".dat"
                            DataFile = DataFile & ".dao"
                            _FLTFile = FLTFile & ".dat"
                            FLTFile = FLTFile & ".dao"

                            Dim CheckLines As String = ""
                            Dim L As Integer = 0
                            ' The data file may be locked briefly, so opening is tried up to 20
                            ' times, 100 ms apart.
                            Do
                                L += 1
                                If L > 20 Then
                                    MsgBox("Could not open")
                                    Exit Sub
                                End If
                                Try
                                    rXdr = My.Computer.FileSystem.OpenTextFileReader(DataFile)
                                    Exit Do
                                Catch
                                    Thread.Sleep(100)
                                End Try
                            Loop
                            Dim _wXdr As IO.StreamWriter
                            _wXdr = My.Computer.FileSystem.OpenTextFileWriter(_DatFile, False)
                            Dim Lc As Integer = 0
                            While Not rXdr.EndOfStream
                                Lc += 1
                                If Lc = 2 Then 'Check Lock and Key
                                    CheckLines = rXdr.ReadLine
                                    If Not CheckLines.Contains(LockKey) Then
                                        rXdr.Close() : _wXdr.Close() : IO.File.Delete(_DatFile)
                                        MsgBox("Resume from Pause will not be possible (file mismatch)")
                                        Exit Sub
                                    End If
                                    _wXdr.WriteLine(CheckLines)
                                ElseIf Lc = 14 Then 'Insert GoLine
                                    CheckLines = rXdr.ReadLine
                                    CheckLines = GoLine.PadLeft(4, " ") & CheckLines.Substring(4)
                                    _wXdr.WriteLine(CheckLines)
                                Else
                                    _wXdr.WriteLine(rXdr.ReadLine)
                                End If
                            End While
                            rXdr.Close()
                            _wXdr.Close()
                            ' VB's Rename moves the rewritten .dat over the name of the deleted
                            ' .dao.
                            IO.File.Delete(DataFile)
                            Rename(_DatFile, DataFile)

                            ' The filter .dao is removed; it is rebuilt from XXFlt .dat only when
                            ' that file exists.
                            IO.File.Delete(FLTFile)
                            If IO.File.Exists(_FLTFile) Then Rename(_FLTFile, FLTFile)
                            Exit Do
                        Else
                            Thread.Sleep(75)
                        End If
                    Loop
                Catch
                    MsgBox("XXHERemote Error : " & Err.Description)
                    Exit Sub
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the previous key from Remote.dat before overwriting it with this key. Volume keys use
    ''' that previous content as a step count when it is all digits; for example "3" gives three
    ''' notches. Keys with empty cases, and keys not listed at all, only update Remote.dat.
    ''' </summary>
    Public Sub RemoteControl()

        ' Cleared first so a stale flag can't block the KillEngine3 calls below.
        StartThrough = False
        Dim LastRemCommand As String = GetLastRemoteCommand()
        If RemoteCommand <> "" Then WriteLastRemoteCommand(RemoteCommand)

        Select Case RemoteCommand.ToUpper
            Case "P" 'Pause

            ' Next track: a hidden X3MustNext.dat is created once and idle is requested. After 100
            ' ms the engine is signalled through StartThrough, which does nothing when Idle.dat
            ' already exists.
            Case "N"
                If Not IO.File.Exists("X3MustNext.dat") Then
                    Dim _go As IO.FileStream
                    _go = IO.File.OpenWrite("X3MustNext.dat")
                    _go.Close()
                    Try
                        IO.File.SetAttributes("X3MustNext.dat", IO.FileAttributes.Hidden)
                    Catch
                    End Try
                End If
                SetX3MustIdle()
                Thread.Sleep(100)
                KillEngine3("StartThrough")

            ' Same sequence as N, with X3MustNextAlbum.dat as the marker.
            Case "L" 'Next Album
                If Not IO.File.Exists("X3MustNextAlbum.dat") Then
                    Dim _go As IO.FileStream
                    _go = IO.File.OpenWrite("X3MustNextAlbum.dat")
                    _go.Close()
                    Try
                        IO.File.SetAttributes("X3MustNextAlbum.dat", IO.FileAttributes.Hidden)
                    Catch
                    End Try
                End If
                SetX3MustIdle()
                Thread.Sleep(100)
                KillEngine3("StartThrough")

            Case "V" 'VLevel display
            Case "E" 'EQ Display
            Case "S" 'Stop
                ' Removing the pause markers means a later P reports that no paused playback was
                ' found; File.Delete on a missing X3Restart.dat does not throw.
                If IO.File.Exists("X3Pause.dat") Then
                    IO.File.Delete("X3Pause.dat")
                    IO.File.Delete("X3Restart.dat")
                End If
                Dim _go As IO.FileStream
                _go = IO.File.OpenWrite("X3MustIdle.dat")
                _go.Close()
                ' With no parameter, KillEngine3 only requests idle and lowers the engine to Idle
                ' priority; it does not kill the process.
                KillEngine3()
            Case "O" 'Power Off
            Case "T" 'Theme Display
            Case "PGDN" 'Page Down
            Case "PGUP" 'Page Up
            Case "U" 'Volume Up
                ' Volume keys act only while the engine is active; otherwise VLevelValue stays
                ' unchanged and Main's net change is zero.
                If Not Engine3IsRunning Then Exit Sub
                StartThrough = True
                Dim DoDouble As Integer = 1
                ' IsDigit already returns False for an empty string, so this check gives the same
                ' result as the plain IsDigit test in the D branch.
                If LastRemCommand <> "" Then
                    If IsDigit(LastRemCommand) Then
                        DoDouble = LastRemCommand
                    End If
                End If
                btnNotchUpVolumeNotLegit_Click(DoDouble)
            Case "D" 'Volume Down
                If Not Engine3IsRunning Then Exit Sub
                StartThrough = True
                Dim DoDouble As Integer = 1
                If IsDigit(LastRemCommand) Then
                    DoDouble = LastRemCommand
                End If
                btnNotchDownVolumeNotLegit_Click(DoDouble)
            Case "K" 'Menu
            Case "I" 'Album Info
            Case "G" 'About XXHE
            Case "F" 'Up Folder
            Case "Z" 'Info
            Case "W" 'Settings
            Case "H" 'Help
            Case "-"
            Case "*"
            Case "("
            Case "+"
            Case "^"
            Case "{"
            Case "["
            Case "]"
            Case "<"
            Case ">"
            Case "M"
            Case "R"
            Case "WW" 'WakeOnLan
        End Select
    End Sub

    ''' <summary>
    ''' Despite the name, only "RemoveFromMemory" kills the process; every other parameter writes a
    ''' marker file and lowers the engine to Idle priority. Any exception inside is swallowed by the
    ''' empty Catch.
    ''' </summary>
    Public Sub KillEngine3(Optional ByRef StartThroughParameter As String = "", Optional ByRef e As Object = Nothing)

        ' Except for RemoveFromMemory and StartGraphics, nothing happens while the engine is
        ' running with Idle.dat present.
        If StartThroughParameter <> "RemoveFromMemory" And StartThroughParameter <> "StartGraphics" Then If Engine3IsRunning(True) Then Exit Sub

        Try

            ' While a StartThrough signal is outstanding, every other request is dropped.
            If StartThrough And StartThroughParameter <> "StartThrough" Then Exit Sub

            Processes = Process.GetProcessesByName("XXEngine3")
            For Each _Process As Process In Processes

                ' Process.ToString gives the type name followed by the process name in
                ' parentheses, so this matches processes named XXEngine3.
                If _Process.ToString = "System.Diagnostics.Process (XXEngine3)" Then
                    ' Writes XXStartThroughRequest.dat, lowers priority and stops at the first
                    ' engine process found.
                    If StartThroughParameter = "StartThroughRequest" Then
                        Dim _go As IO.FileStream
                        _go = IO.File.OpenWrite("XXStartThroughRequest.dat")
                        _go.Close()
                        _Process.PriorityClass = ProcessPriorityClass.Idle
                        Exit Sub
                    ElseIf StartThroughParameter = "StartGraphics" Then
                        Dim _go As IO.FileStream
                        ' Deleted and created again, so the engine sees a new, empty hidden
                        ' XXShutOff.dat.
                        IO.File.Delete("XXShutOff.dat")
                        _go = IO.File.OpenWrite("XXShutOff.dat")
                        _go.Close()
                        Try
                            IO.File.SetAttributes("XXShutOff.dat", IO.FileAttributes.Hidden)
                        Catch
                        End Try
                        _Process.PriorityClass = ProcessPriorityClass.Idle
                        Exit Sub
                    ElseIf StartThroughParameter = "StopGraphics" Then
                        ' Both paths here leave without writing anything.
                        If NoShow And (RemoteCommand.ToUpper = "N" Or RemoteCommand.ToUpper = "L" Or RemoteCommand = "^") Then
                            Exit Sub
                        End If
                        Exit Sub
                    Else
                        Dim ConsecChecks As Integer = 0
                        If StartThroughParameter = "StartThrough" Then
                            ' OpenTextFileWriter with append False truncates, leaving an empty
                            ' hidden XXStartThrough.dat.
                            Dim _go = My.Computer.FileSystem.OpenTextFileWriter("XXStartThrough.dat", False)
                            _go.Close()
                            Try
                                IO.File.SetAttributes("XXStartThrough.dat", IO.FileAttributes.Hidden)
                            Catch
                            End Try

                            Dim DenyLoop As Integer = 0

                            ' The level file is written as VLevelValue on one line and then
                            ' VLevelNotches. Up to 15 failed attempts are retried 100 ms apart
                            ' before giving up silently.
                            Do
                                Try
                                    If StartThroughDirect Then
                                        _go = My.Computer.FileSystem.OpenTextFileWriter("XXStartThroughV.dat", False)
                                        _go.WriteLine(VLevelValue.ToString)
                                        _go.WriteLine(VLevelNotches.ToString)
                                        _go.Close()
                                    End If
                                    Exit Do
                                Catch
                                    DenyLoop += 1
                                    If DenyLoop > 15 Then Exit Do
                                    Thread.Sleep(100)
                                End Try
                            Loop

                            ' XXRequestPending.dat is recreated as a hidden file. Main's wait
                            ' loop in another instance of this helper keeps waiting while this
                            ' file exists, and the notch handlers delete it when a change is
                            ' refused.
                            Try
                                IO.File.Delete("XXRequestPending.dat")
                            Catch
                            End Try
                            Try
                                Dim _RP As IO.StreamWriter
                                _RP = My.Computer.FileSystem.OpenTextFileWriter("XXRequestPending.dat", False)
                                _RP.Close()
                                Try
                                    IO.File.SetAttributes("XXRequestPending.dat", IO.FileAttributes.Hidden)
                                Catch
                                End Try
                            Catch
                            End Try

                            _Process.PriorityClass = ProcessPriorityClass.Idle

                            ' Cleared here so that a StartGraphics or similar call later in
                            ' the same run isn't blocked by the guard above.
                            StartThrough = False

                            If NoShow Then Exit Sub

                            If Not NoShow Then
                                ' Only when NoShow is False: waits up to 420 rounds of 50 ms
                                ' (about 21 seconds) for XXDat0001.dau to disappear.
                                While True
                                    If Not IO.File.Exists("XXDat0001.dau") Then Exit While
                                    If ConsecChecks > 420 Then Exit While
                                    Thread.Sleep(50)
                                    ConsecChecks += 1
                                End While
                            End If
                            Exit Sub
                        Else
                            ' An empty parameter only requests idle; RemoveFromMemory also
                            ' drops a hidden X3Quit.dat.
                            If StartThroughParameter = "" Then Call SetX3MustIdle()
                            If StartThroughParameter = "RemoveFromMemory" Then
                                Dim _go As IO.FileStream
                                _go = IO.File.OpenWrite("X3Quit.dat")
                                _go.Close()
                                Try
                                    IO.File.SetAttributes("X3Quit.dat", IO.FileAttributes.Hidden)
                                Catch
                                End Try
                            End If
                            _Process.PriorityClass = ProcessPriorityClass.Idle
                            ConsecChecks = 0
                            If StartThroughParameter = "RemoveFromMemory" Then
                                ' Kills and rechecks up to 20 times, 100 ms apart, until no
                                ' XXEngine3 process is left; an exception from Kill ends the
                                ' whole call through the outer Catch.
                                Do
                                    ConsecChecks += 1
                                    If ConsecChecks > 20 Then Exit Do
                                    _Process.Kill()
                                    Thread.Sleep(100)
                                    If Not Engine3IsRunning(True, True) Then Exit Do
                                Loop
                            End If
                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Creates the hidden X3MustIdle.dat only if it is absent; a failure to set the attribute is
    ''' ignored.
    ''' </summary>
    Public Sub SetX3MustIdle()
        If Not IO.File.Exists("X3MustIdle.dat") Then
            Dim _go As IO.FileStream
            _go = IO.File.OpenWrite("X3MustIdle.dat")
            _go.Close()
            Try
                IO.File.SetAttributes("X3MustIdle.dat", IO.FileAttributes.Hidden)
            Catch
            End Try
        End If
    End Sub

    Public Function ProcessIsRunning(ByVal ProcessName As String, Optional ByVal SelfIsRunning As Boolean = False, Optional ByRef FileNameToCheck As String = "", Optional ByVal MainWindowName As String = "", Optional ByVal Kill As Boolean = False, Optional ByRef CountNumberOfInstances As Integer = 0, Optional ByVal DontWait As Boolean = False, Optional ByVal GetStartLocation As Boolean = False, Optional ByVal KillSelf As Boolean = False, Optional ByVal SuspRes As String = "") As Boolean

        '(Cannot Have Spaces Before, After or in between the name)
        '(Extension .exe can be omitted and only the name will be checked, as being different to other extensions or to no extension)

        '****************************************************************
        'Only Checks processes you can see in Processes or Details Tabs! 
        '****************************************************************

        Try
            ' Passing -1 in CountNumberOfInstances switches to counting mode: matches other than
            ' this process are counted instead of returning at the first one.
            Dim SearchMode As Boolean = False
            If CountNumberOfInstances = -1 Then
                SearchMode = True
                CountNumberOfInstances = 0
            End If
            ' Upper-casing both sides makes the name match case-insensitive; ProcessName holds no
            ' .exe extension, so the name must be given without it to match.
            ProcessName = ProcessName.ToUpper
            ' With a file name, the result is only whether that file exists. When it does, a
            ' counting pass also runs, and its count comes back to the caller through the ByRef
            ' CountNumberOfInstances.
            If FileNameToCheck <> "" Then
                If IO.File.Exists(FileNameToCheck) Then
                    CountNumberOfInstances = -1
                    ProcessIsRunning(ProcessName, SelfIsRunning, "", , Kill, CountNumberOfInstances)
                    Return True
                Else
                    Return False
                End If
            End If

            Processes = Process.GetProcessesByName(ProcessName)
            For Each _Process As Process In Processes

                If _Process.ProcessName.ToUpper = ProcessName Then

                    If MainWindowName <> "" Then
                        ' A window title matches when its lower-cased form equals the given name
                        ' or when the process has no title at all.
                        If _Process.MainWindowTitle.ToLower = MainWindowName Or _Process.MainWindowTitle = "" Then
                            Return True
                        End If
                    ElseIf GetStartLocation Then
                        ' Returns the executable path through the ByRef FileNameToCheck.
                        FileNameToCheck = _Process.MainModule.FileName
                        Return True
                    Else
                        ' Reading Handle of a process this account can't open throws, which ends
                        ' the scan in the Catch with False.
                        Dim ProcessHandle As IntPtr = _Process.Handle
                        If SuspRes = "S" Then
                            SuspendProcess(_Process)
                        ElseIf SuspRes = "R" Then
                            ResumeProcess(_Process)
                        Else
                            Dim CPID As Integer = _Process.Id
                            Dim CID As Integer = Process.GetCurrentProcess.Id
                            ' KillSelf terminates only the current process; otherwise only other
                            ' processes are killed or counted.
                            If KillSelf Then
                                If CPID = CID Then TerminateProcess(_Process.Handle, 1)
                            ElseIf CPID <> CID Then
                                If Kill Then
                                    TerminateProcess(_Process.Handle, 1)
                                Else
                                    If Not SearchMode Then Return True
                                    CountNumberOfInstances += 1
                                End If
                            End If
                        End If
                    End If

                End If
            Next
            If SearchMode And CountNumberOfInstances > 0 Then
                Return True
            Else
                Return False
            End If

        Catch
            ' Error 5 is returned silently as False; any other error also shows a message box.
            If Err.Number <> 5 Then
                MsgBox("Error ProcessIsRunning : " & Err.Number & " - " & Err.Description)
                Return False
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resuming first makes repeated suspends not add up: a thread with suspend count 1 goes to 0
    ''' and then back to 1, not to 2. Threads that can't be opened are skipped.
    ''' </summary>
    Public Sub SuspendProcess(ByVal process As Process)
        ResumeProcess(process)
        For Each _Process As ProcessThread In process.Threads
            Dim pOpenThread As IntPtr = OpenThread(ThreadAccess.SUSPEND_RESUME, False, _Process.Id)
            If pOpenThread <> IntPtr.Zero Then
                SuspendThread(pOpenThread)
                CloseHandle(pOpenThread)
            End If
        Next
    End Sub

    Public Sub ResumeProcess(ByVal process As Process)
        For Each _Process As ProcessThread In process.Threads
            Dim pOpenThread As IntPtr = OpenThread(ThreadAccess.SUSPEND_RESUME, False, _Process.Id)
            If pOpenThread <> IntPtr.Zero Then
                ResumeThread(pOpenThread)
                CloseHandle(pOpenThread)
            End If
        Next
    End Sub

    Public Sub WriteLastRemoteCommand(RCommand As String)

        ' Overwrites Remote.dat as ASCII with no line ending.
        My.Computer.FileSystem.WriteAllText("Remote.dat", RCommand, False, System.Text.Encoding.ASCII)

    End Sub

    Public Function GetLastRemoteCommand() As String
        If IO.File.Exists("Remote.dat") Then
            ' Returns the whole file content; a trailing newline or other extra characters would
            ' make IsDigit reject it.
            Return My.Computer.FileSystem.ReadAllText("Remote.dat")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Three modes: by default True only when the engine exists and Idle.dat is absent; with
    ''' RunningIdle, True only when it exists and Idle.dat is present; with OrJustRunning, True
    ''' whenever it exists. The first matching process decides.
    ''' </summary>
    Public Function Engine3IsRunning(Optional ByVal RunningIdle As Boolean = False, Optional ByVal OrJustRunning As Boolean = False) As Boolean
        Processes = Process.GetProcessesByName("XXEngine3")
        For Each _Process As Process In Processes
            If _Process.ToString = "System.Diagnostics.Process (XXEngine3)" Then
                If Not RunningIdle And Not OrJustRunning Then If IO.File.Exists("Idle.dat") Then Return False
                If OrJustRunning Then Return True
                If RunningIdle Then
                    If IO.File.Exists("Idle.dat") Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True only when every character is 0 to 9; LastNumericPosition gets the index of the last
    ''' digit before the first other character. Examples: "123" gives 2, "12a" gives 1, "a1" gives
    ''' -1. Signs and decimal points fail.
    ''' </summary>
    Public Function IsDigit(ByVal ExamineString As String, Optional ByRef LastNumericPosition As Integer = 0) As Boolean
        If ExamineString = "" Then Return False
        For SChar As Integer = 0 To ExamineString.Length - 1
            If Not "0123456789".Contains(ExamineString.Substring(SChar, 1)) Then
                LastNumericPosition = SChar - 1
                Return False
            End If
        Next
        LastNumericPosition = ExamineString.Length - 1
        Return True
    End Function

    ''' <summary>
    ''' Adds Steps notches: level +Steps, dB +1.5 per step, notch count +Steps. Example: level 30,
    ''' -27 dB and 0 notches become 32, -24 dB and 2 with Steps 2. The new level is then sent to the
    ''' engine through ReactivateEngine3.
    ''' </summary>
    Private Sub btnNotchUpVolumeNotLegit_Click(Optional ByVal Steps As Integer = 1)
        Try
            StartThroughDirect = True
            ' At level 48 the request is dropped, and the pending marker and both flags are
            ' cleared so nothing waits on it.
            If VLevelValue = 48 Then
                If StartThroughDirect Then
                    IO.File.Delete("XXRequestPending.dat")
                    StartThroughDirect = False
                    StartThrough = False
                End If
                Exit Sub
            End If

            If VLevelNotches = 999 Then VLevelNotches = 0
            Dim VlevelDiff = VLevelDifferenceWithStart(Steps)
            ' A result of 999 means the stored data couldn't be read or the step would go past the
            ' 16-bit limit. While the engine is active that refuses the change; otherwise the
            ' current VLevelValue is used as the base.
            If VlevelDiff = 999 Then 'Changes are not idle
                If Engine3IsRunning() Then
                    If StartThroughDirect Then
                        IO.File.Delete("XXRequestPending.dat")
                        StartThrough = False
                        StartThroughDirect = False
                    End If
                    Exit Sub
                End If
                VlevelDiff = VLevelValue
            End If
            VLevelDB = VLevelDB + 1.5 * Steps
            VLevelValue = VLevelValue + Steps
            VLevelNotches = VLevelNotches + Steps
            ' VLevelDirect combines the level from VLevelDifferenceWithStart (which already
            ' includes the earlier notches and this step) with the updated notch count.
            VLevelDirect = VlevelDiff + VLevelNotches

            ReactivateEngine3()

        Catch
            MsgBox("Something wrong with Volume Change" & vbCr & vbCr & vbCr, MsgBoxStyle.OkOnly, "Error in Volume Change")
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the up handler: stops at level 0 and subtracts Steps and 1.5 dB per step.
    ''' </summary>
    Private Sub btnNotchDownVolumeNotLegit_Click(Optional ByVal Steps As Integer = 1)
        Try
            StartThroughDirect = True
            If VLevelValue = 0 Then
                If StartThroughDirect Then
                    IO.File.Delete("XXRequestPending.dat")
                    StartThroughDirect = False
                    StartThrough = False
                End If
                Exit Sub
            End If

            If VLevelNotches = 999 Then VLevelNotches = 0
            ' Steps is negated, so the 16-bit clipping check in VLevelDifferenceWithStart, which
            ' only applies to positive notches, never refuses a down step.
            Dim VlevelDiff = VLevelDifferenceWithStart(-Steps)
            If VlevelDiff = 999 Then
                If Engine3IsRunning() Then
                    If StartThroughDirect Then
                        IO.File.Delete("XXRequestPending.dat")
                        StartThrough = False
                        StartThroughDirect = False
                    End If
                    Exit Sub
                End If
                VlevelDiff = VLevelValue
            End If
            VLevelDB = VLevelDB - 1.5 * Steps
            VLevelValue = VLevelValue - Steps
            VLevelNotches = VLevelNotches - Steps
            VLevelDirect = VlevelDiff + VLevelNotches

            ReactivateEngine3()

        Catch
            MsgBox("Something wrong with Volume Change" & vbCr & vbCr & vbCr, MsgBoxStyle.OkOnly, "Error in Volume Change")
        End Try
    End Sub

    Public Function VLevelDifferenceWithStart(ByVal NotchesToApply As Integer) As Integer
        Dim _Rd As IO.StreamReader
        Dim Iteration As Integer = 0
        Try
            Dim Line3 As String
            Dim VolLevelPos As Integer
            If Not Engine3IsRunning() Then Return 999
            Do
                ' 999 when the engine is inactive or XXDat0000.dao is missing.
                If Not IO.File.Exists("XXDat0000.dao") Then Return 999
                Iteration += 1
                _Rd = My.Computer.FileSystem.OpenTextFileReader("XXDat0000.dao")
                _Rd.ReadLine()
                _Rd.ReadLine()
                Line3 = _Rd.ReadLine
                Try
                    ' A file with fewer than three lines leaves Line3 as Nothing, so IndexOf
                    ' throws. Up to three times the .dao is then replaced with a copy of
                    ' XXDat0000.das and read again.
                    VolLevelPos = Line3.IndexOf(":VL:")
                    Exit Do
                Catch
                    _Rd.Close()
                    If Iteration > 3 Then Return 999
                    If IO.File.Exists("XXDat0000.das") Then
                        IO.File.Copy("XXDat0000.das", "XXDat0000.dao", True)
                    Else
                        Return 999
                    End If
                End Try
            Loop
            If VolLevelPos = -1 Then
                _Rd.Close()
                Return 999
            End If
            ' Text after ":VL:", with four spaces appended, is cut at the next colon to give the
            ' dB string; with no closing colon the result is 999.
            Line3 = (Line3 & Space(4)).Substring(VolLevelPos + 4)
            VolLevelPos = Line3.IndexOf(":")
            If VolLevelPos = -1 Then
                _Rd.Close()
                Return 999
            End If
            Line3 = Line3.Substring(0, VolLevelPos)
            Dim VolLevel As Integer

            Dim VolLevelValue As Decimal

            Dim OrVL As Integer = 0
            ' A dB string with no table entry leaves OrVL at 0.
            RemapdBToVolFactor(Line3, OrVL)
            VolLevel = OrVL + VLevelNotches
            VolLevelValue = RemapVLevelToVolFactor(VolLevel)

            Dim Counter As Short
            Dim Line14 As Integer

            For Counter = 1 To 10
                _Rd.ReadLine()
            Next
            Line14 = Val(_Rd.ReadLine)
            If NotchesToApply > 0 And Line14 / VolLevelValue > MaxVolume16bits Then
                _Rd.Close()
                Return 999
            End If
            VolLevel = VolLevel + NotchesToApply
            _Rd.Close()
            Return VolLevel
        Catch
            _Rd.Close()
            Return 999
        End Try
    End Function

    Function RemapVLevelToVolFactor(ByVal VlevelValue As Short) As Decimal
        RemapVLevelToVolFactor = 0
        ' Levels 0 to 16 halve the factor per level, from 16777216 down to 256. From there every
        ' fourth level halves exactly (256, 128, … 1 at level 48), with 0.8, 0.64 and 0.512 times
        ' that value between. Levels 49 to 60 go below 1; any other value gives 0.
        Select Case VlevelValue
            Case 0 'N0dB = 16777216 Volume Factor 100% (Normal)
                RemapVLevelToVolFactor = 16777216 '=&H1000000
            Case 1 'N6dB = 8388608 Volume Factor 50%
                RemapVLevelToVolFactor = 8388608 '4=&H800000
            Case 2 'N12dB = 4194304 Volume Factor 25%
                RemapVLevelToVolFactor = 4194304 ''=&H400000
            Case 3 'N18dB = 2097152 Volume Factor .125%
                RemapVLevelToVolFactor = 2097152 ''=&H200000
            Case 4 'N24dB = 1048576 =&H100000
                RemapVLevelToVolFactor = 1048576 ''=&H100000
            Case 5 'N30dB = 524288 =&H80000
                RemapVLevelToVolFactor = 524288 ''=&H80000
            Case 6 'N36dB = 262144 =&H40000
                RemapVLevelToVolFactor = 262144 ''=&H40000
            Case 7 'N42dB = 131072 =&H20000
                RemapVLevelToVolFactor = 131072 ''=&H20000
            Case 8 'N48dB = 65536 =&H10000
                RemapVLevelToVolFactor = 65536 ''=&H10000
            Case 9 'N54dB = 32768 =&H8000
                RemapVLevelToVolFactor = 32768 ''=&H32768
            Case 10 'N60db = 16384 =&H4000
                RemapVLevelToVolFactor = 16384 ''=&H4000
            Case 11 'N66dB = 8192 =&H2000
                RemapVLevelToVolFactor = 8192 ''=&H2000
            Case 12 'N72dB = 4096 =&H1000
                RemapVLevelToVolFactor = 4096 ''=&H1000
            Case 13 'N78dB = 2048 =&H800
                RemapVLevelToVolFactor = 2048 ''=&H800
            Case 14 'N84dB = 1024 =&H400
                RemapVLevelToVolFactor = 1024 ''=&H400
            Case 15 'N90dB = 512 =&H200
                RemapVLevelToVolFactor = 512 ''=&H200
            Case 16 'N96dB = 256 =&H100
                RemapVLevelToVolFactor = 256 ''=&H100

            Case 17 'N102.5dB = 204.8 =&HCCCCCD
                RemapVLevelToVolFactor = 204.8
            Case 18
                RemapVLevelToVolFactor = 163.84
            Case 19 'N114.5dB = 131.072 =&H20C49C
                RemapVLevelToVolFactor = 131.072
            Case 20 'N120dB = 128 =&H80
                RemapVLevelToVolFactor = 128
            Case 21 'N126.5dB = 102.4 =&H66666A
                RemapVLevelToVolFactor = 102.4
            Case 22
                RemapVLevelToVolFactor = 81.92
            Case 23 'N138.5dB = 65.536 =&H10624E
                RemapVLevelToVolFactor = 65.536
            Case 24 'N144dB = 64 =&H40
                RemapVLevelToVolFactor = 64
            Case 25 'N150.5dB = 51.2 =&H333334
                RemapVLevelToVolFactor = 51.2
            Case 26
                RemapVLevelToVolFactor = 40.96
            Case 27 'N162.5dB = 32.768 =&H831275
                RemapVLevelToVolFactor = 32.768
            Case 28 'N168db = 32 =&H20
                RemapVLevelToVolFactor = 32
            Case 29 'N174.5dB = 25.6 =&H19999A
                RemapVLevelToVolFactor = 25.6
            Case 30
                RemapVLevelToVolFactor = 20.48
            Case 31 'N186.5dB = 16.384 =&H41893A
                RemapVLevelToVolFactor = 16.384
            Case 32 'N192dB = 16 =&H10
                RemapVLevelToVolFactor = 16
            Case 33 'N198.5dB = 12.8 =&HCCCCD
                RemapVLevelToVolFactor = 12.8
            Case 34
                RemapVLevelToVolFactor = 10.24
            Case 35 'N210.5dB = 8.192 =&H20C49D
                RemapVLevelToVolFactor = 8.192
            Case 36 'N216dB = 8 =&H8
                RemapVLevelToVolFactor = 8
            Case 37 'N222.5dB = 6.4 =&H666667
                RemapVLevelToVolFactor = 6.4
            Case 38
                RemapVLevelToVolFactor = 5.12
            Case 39 'N234.5dB = 4.096 =&H10624E
                RemapVLevelToVolFactor = 4.096
            Case 40 'N240dB = 4 =&H4
                RemapVLevelToVolFactor = 4
            Case 41 'N246.5dB = 3.2 =&H333333
                RemapVLevelToVolFactor = 3.2
            Case 42
                RemapVLevelToVolFactor = 2.56
            Case 43 'N258.5dB = 2.048 =&H831275
                RemapVLevelToVolFactor = 2.048
            Case 44 'N264dB = 2 =&H2
                RemapVLevelToVolFactor = 2
            Case 45 'N270.5dB = 1.6 =&H19999A
                RemapVLevelToVolFactor = 1.6
            Case 46
                RemapVLevelToVolFactor = 1.28
            Case 47 'N282.5dB = 1.024 =&H41893A
                RemapVLevelToVolFactor = 1.024
            Case 48 'N288dB = 1 =&H1 No Change, therefore at 384 Volume is 100%
                RemapVLevelToVolFactor = 1

            Case 49
                RemapVLevelToVolFactor = 0.9765625
            Case 50
                RemapVLevelToVolFactor = 0.78125
            Case 51
                RemapVLevelToVolFactor = 0.625
            Case 52
                RemapVLevelToVolFactor = 0.5
            Case 53
                RemapVLevelToVolFactor = 0.48828125
            Case 54
                RemapVLevelToVolFactor = 0.390625
            Case 55
                RemapVLevelToVolFactor = 0.3125
            Case 56
                RemapVLevelToVolFactor = 0.25
            Case 57
                RemapVLevelToVolFactor = 0.244140625
            Case 58
                RemapVLevelToVolFactor = 0.1953125
            Case 59
                RemapVLevelToVolFactor = 0.15625
            Case 60
                RemapVLevelToVolFactor = 0.125
        End Select

    End Function
    'Volume Factor: 1             1.DB: 0           VLevel: 48
    'Volume Factor: 1.0471285797284 0.4dB: 0.4         VLevel: 49
    'Volume Factor: 1.0836547506668 0.7dB: 0.7         VLevel: 49
    'Volume Factor: 1.1122018454302 1.DB: 0.9         VLevel: 49
    'Volume Factor: 1.1481536214969 1.3dB: 1.2         VLevel: 49
    Function RemapdBToVolFactor(ByVal dBValue As String, Optional ByRef RemappedVLevel As Integer = 0) As Decimal
        ' Normalises the text before the lookup: a comma becomes a point and a trailing ".0" is
        ' removed, so "-30.0" matches "-30". Zero becomes "-0" so it maps to level 48. A missing
        ' sign gets "+", so "4,5" becomes "+4.5", which is level 51 with factor 0.625. An empty
        ' string throws on the first-character check.
        dBValue = dBValue.Replace(",", ".")
        If dBValue.EndsWith(".0") Then dBValue = dBValue.Replace(".0", "")
        If dBValue = "0" Then dBValue = "-0"
        If dBValue.Substring(0, 1) <> "-" And dBValue.Substring(0, 1) <> "+" Then dBValue = "+" + dBValue
        ' Levels 0 to 16 are 6 dB apart, from -144 to -48; from 16 to 60 the dB value is (level -
        ' 48) × 1.5. For example, level 44 is -6 dB and level 30 is -27 dB. A string with no case
        ' leaves RemappedVLevel as it was.
        Select Case dBValue
            Case "-144" 'N0dB = 16777216 Volume Factor 100% (Normal)
                RemapdBToVolFactor = 16777216 '=&H1000000
                RemappedVLevel = 0
            Case "-138" 'N6dB = 8388608 Volume Factor 50%
                RemapdBToVolFactor = 8388608 ''=&H800000
                RemappedVLevel = 1
            Case "-132" 'N12dB = 4194304 Volume Factor 25%
                RemapdBToVolFactor = 4194304 ''=&H400000
                RemappedVLevel = 2
            Case "-126" 'N18dB = 2097152 Volume Factor .125%
                RemapdBToVolFactor = 2097152 ''=&H200000
                RemappedVLevel = 3
            Case "-120" 'N24dB = 1048576 =&H100000
                RemapdBToVolFactor = 1048576 ''=&H100000
                RemappedVLevel = 4
            Case "-114" 'N30dB = 524288 =&H80000
                RemapdBToVolFactor = 524288 ''=&H80000
                RemappedVLevel = 5
            Case "-108" 'N36dB = 262144 =&H40000
                RemapdBToVolFactor = 262144 ''=&H40000
                RemappedVLevel = 6
            Case "-102" 'N42dB = 131072 =&H20000
                RemapdBToVolFactor = 131072 ''=&H20000
                RemappedVLevel = 7
            Case "-96" 'N48dB = 65536 =&H10000
                RemapdBToVolFactor = 65536 ''=&H10000
                RemappedVLevel = 8
            Case "-90" 'N54dB = 32768 =&H8000
                RemapdBToVolFactor = 32768 ''=&H32768
                RemappedVLevel = 9
            Case "-84" 'N60db = 16384 =&H4000
                RemapdBToVolFactor = 16384 ''=&H4000
                RemappedVLevel = 10
            Case "-78" 'N66dB = 8192 =&H2000
                RemapdBToVolFactor = 8192 ''=&H2000
                RemappedVLevel = 11
            Case "-72" 'N72dB = 4096 =&H1000
                RemapdBToVolFactor = 4096 ''=&H1000
                RemappedVLevel = 12
            Case "-66" 'N78dB = 2048 =&H800
                RemapdBToVolFactor = 2048 ''=&H800
                RemappedVLevel = 13
            Case "-60" 'N84dB = 1024 =&H400
                RemapdBToVolFactor = 1024 ''=&H400
                RemappedVLevel = 14
            Case "-54" 'N90dB = 512 =&H200
                RemapdBToVolFactor = 512 ''=&H200
                RemappedVLevel = 15
            Case "-48" 'N96dB = 256 =&H100
                RemapdBToVolFactor = 256 ''=&H100
                RemappedVLevel = 16

            Case "-46.5" 'N102.5dB = 204.8 =&HCCCCCD
                RemapdBToVolFactor = 204.8 : RemappedVLevel = 17
            Case "-45"
                RemapdBToVolFactor = 163.84 : RemappedVLevel = 18
            Case "-43.5" 'N114.5dB = 131.072 =&H20C49C
                RemapdBToVolFactor = 131.072 : RemappedVLevel = 19
            Case "-42" 'N120dB = 128 =&H80
                RemapdBToVolFactor = 128 : RemappedVLevel = 20
            Case "-40.5" 'N126.5dB = 102.4 =&H66666A
                RemapdBToVolFactor = 102.4 : RemappedVLevel = 21
            Case "-39"
                RemapdBToVolFactor = 81.92 : RemappedVLevel = 22
            Case "-37.5" 'N138.5dB = 65.536 =&H10624E
                RemapdBToVolFactor = 65.536 : RemappedVLevel = 23
            Case "-36" 'N144dB = 64 =&H40
                RemapdBToVolFactor = 64 : RemappedVLevel = 24
            Case "-34.5" 'N150.5dB = 51.2 =&H333334
                RemapdBToVolFactor = 51.2 : RemappedVLevel = 25
            Case "-33"
                RemapdBToVolFactor = 40.96 : RemappedVLevel = 26
            Case "-31.5" 'N162.5dB = 32.768 =&H831275
                RemapdBToVolFactor = 32.768 : RemappedVLevel = 27
            Case "-30" 'N168db = 32 =&H20
                RemapdBToVolFactor = 32 : RemappedVLevel = 28
            Case "-28.5" 'N174.5dB = 25.6 =&H19999A
                RemapdBToVolFactor = 25.6 : RemappedVLevel = 29
            Case "-27"
                RemapdBToVolFactor = 20.48 : RemappedVLevel = 30
            Case "-25.5" 'N186.5dB = 16.384 =&H41893A
                RemapdBToVolFactor = 16.384 : RemappedVLevel = 31
            Case "-24" 'N192dB = 16 =&H10
                RemapdBToVolFactor = 16 : RemappedVLevel = 32
            Case "-22.5" 'N198.5dB = 12.8 =&HCCCCD
                RemapdBToVolFactor = 12.8 : RemappedVLevel = 33
            Case "-21"
                RemapdBToVolFactor = 10.24 : RemappedVLevel = 34
            Case "-19.5" 'N210.5dB = 8.192 =&H20C49D
                RemapdBToVolFactor = 8.192 : RemappedVLevel = 35
            Case "-18" 'N216dB = 8 =&H8
                RemapdBToVolFactor = 8 : RemappedVLevel = 36
            Case "-16.5" 'N222.5dB = 6.4 =&H666667
                RemapdBToVolFactor = 6.4 : RemappedVLevel = 37
            Case "-15"
                RemapdBToVolFactor = 5.12 : RemappedVLevel = 38
            Case "-13.5" 'N234.5dB = 4.096 =&H10624E
                RemapdBToVolFactor = 4.096 : RemappedVLevel = 39
            Case "-12" 'N240dB = 4 =&H4
                RemapdBToVolFactor = 4 : RemappedVLevel = 40
            Case "-10.5" 'N246.5dB = 3.2 =&H333333
                RemapdBToVolFactor = 3.2 : RemappedVLevel = 41
            Case "-9"
                RemapdBToVolFactor = 2.56 : RemappedVLevel = 42
            Case "-7.5" 'N258.5dB = 2.048 =&H831275
                RemapdBToVolFactor = 2.048 : RemappedVLevel = 43
            Case "-6" 'N264dB = 2 =&H2
                RemapdBToVolFactor = 2 : RemappedVLevel = 44
            Case "-4.5" 'N270.5dB = 1.6 =&H19999A
                RemapdBToVolFactor = 1.6 : RemappedVLevel = 45
            Case "-3"
                RemapdBToVolFactor = 1.28 : RemappedVLevel = 46
            Case "-1.5" 'N282.5dB = 1.024 =&H41893A
                RemapdBToVolFactor = 1.024 : RemappedVLevel = 47
            Case "-0" 'N288dB = 1 =&H1 No Change, therefore at 384 Volume is 100%
                RemapdBToVolFactor = 1 : RemappedVLevel = 48

            Case "+1.5"
                RemapdBToVolFactor = 0.9765625 : RemappedVLevel = 49
            Case "+3"
                RemapdBToVolFactor = 0.78125 : RemappedVLevel = 50
            Case "+4.5"
                RemapdBToVolFactor = 0.625 : RemappedVLevel = 51
            Case "+6"
                RemapdBToVolFactor = 0.5 : RemappedVLevel = 52
            Case "+7.5"
                RemapdBToVolFactor = 0.48828125 : RemappedVLevel = 53
            Case "+9"
                RemapdBToVolFactor = 0.390625 : RemappedVLevel = 54
            Case "+10.5"
                RemapdBToVolFactor = 0.3125 : RemappedVLevel = 55
            Case "+12"
                RemapdBToVolFactor = 0.25 : RemappedVLevel = 56
            Case "+13.5"
                RemapdBToVolFactor = 0.244140625 : RemappedVLevel = 57
            Case "+15"
                RemapdBToVolFactor = 0.1953125 : RemappedVLevel = 58
            Case "+16.5"
                RemapdBToVolFactor = 0.15625 : RemappedVLevel = 59
            Case "+18"
                RemapdBToVolFactor = 0.125 : RemappedVLevel = 60
        End Select
    End Function

    Public Sub ReactivateEngine3()
        ' The old marker is removed and both flags are set, so KillEngine3's StartThrough path
        ' writes a fresh XXStartThrough.dat together with the level file.
        IO.File.Delete("XXStartThrough.dat")
        StartThroughDirect = True
        StartThrough = True
        KillEngine3("StartThrough")
    End Sub

    ''' <summary>
    ''' The VLevelValue parameter hides the module field of the same name, so the read path uses the
    ''' parameter (24 by default), not the current level.
    ''' </summary>
    Public Sub ObtainCurrentVolumeDB(Optional ByVal Write As Boolean = False, Optional ByVal VLevelValueOrg As Integer = 24, Optional ByVal VLevelValue As Integer = 24)
        Dim _Read As IO.StreamReader
        If Write Then
            Dim VLevDBOrg As Decimal = VLevelValueOrg * 1.5
            Dim VLevelDBCurrent As Double = VLevelValue * 1.5

            ' Equals current minus twice the original in dB. Example: original 24 gives 36,
            ' current 26 gives 39, so -36 - (36 - 39) = -33 is written to XXVL.dat.
            Dim VLevelDBChanged As Decimal = -VLevDBOrg - (VLevDBOrg - VLevelDBCurrent)

            Dim _wXdr As IO.StreamWriter
            _wXdr = My.Computer.FileSystem.OpenTextFileWriter("XXVL.dat", False)
            _wXdr.WriteLine(VLevelDBChanged.ToString)
            _wXdr.Close()
            MsgBox("VleveldBOrg : " & VLevDBOrg & " VLeveldBCurrent : " & VLevelDBCurrent & " VLeveldB : " & VLevelDBChanged)
        Else
            ' Without XXVL.dat the dB value is the parameter times 1.5. Otherwise it is Val of the
            ' file's first line; an empty first line leaves VLevelDB unchanged, and read failures
            ' are retried up to 10 times, 100 ms apart.
            If Not IO.File.Exists("XXVL.dat") Then
                VLevelDB = VLevelValue * 1.5
            Else
                Dim FC As Integer = 0
                Do
                    Try
                        Dim vdb As String = ""
                        _Read = My.Computer.FileSystem.OpenTextFileReader("XXVL.dat")
                        vdb = _Read.ReadLine()
                        _Read.Close()
                        If vdb = "" Then Exit Sub
                        VLevelDB = Val(vdb)
                        Exit Do
                    Catch
                        FC += 1
                        If FC > 10 Then _Read?.Close() : Exit Sub
                        Thread.Sleep(100)
                    End Try
                Loop
            End If
        End If

    End Sub


    ''' <summary>
    ''' Write mode stores the level as the only line of XXVV.dat and returns 0. Read mode returns
    ''' Val of the first line, or 24 when the file is missing, its first line is empty, or more than
    ''' 10 read attempts have failed. Val turns non-numeric text into 0, and an error caught by the
    ''' outer Catch also returns 0.
    ''' </summary>
    Public Function ObtainCurrentVLevel(ByVal Write As Boolean, Optional ByVal VlevelWrite As Integer = 24) As Integer
        Dim _Read As IO.StreamReader
        Try
            If Write Then
                Dim _wXdr As IO.StreamWriter
                _wXdr = My.Computer.FileSystem.OpenTextFileWriter("XXVV.dat", False)
                _wXdr.WriteLine(VlevelWrite.ToString)
                _wXdr.Close()
                Return 0
            Else
                If Not IO.File.Exists("XXVV.dat") Then
                    Return 24
                Else
                    Dim FC As Integer = 0
                    Do
                        Try
                            Dim VL As String = ""
                            _Read = My.Computer.FileSystem.OpenTextFileReader("XXVV.dat")
                            VL = _Read.ReadLine()
                            _Read.Close()
                            If VL = "" Then Return 24
                            Return Val(VL)
                        Catch
                            FC += 1
                            If FC > 10 Then _Read?.Close() : Return 24
                            Thread.Sleep(100)
                        End Try
                    Loop
                End If
            End If
        Catch
            MsgBox("Volume Error : " & Err.Description & NL4, , "Set / Get Volume")
        End Try
    End Function

    ''' <summary>
    ''' Same read and write rules as ObtainCurrentVLevel, applied to XXVX.dat.
    ''' </summary>
    Public Function ObtainCurrentVLevelX(ByVal Write As Boolean, Optional ByVal VlevelWrite As Integer = 24) As Integer
        Dim _Read As IO.StreamReader
        Try
            If Write Then
                Dim _wXdr As IO.StreamWriter
                _wXdr = My.Computer.FileSystem.OpenTextFileWriter("XXVX.dat", False)
                _wXdr.WriteLine(VlevelWrite.ToString)
                _wXdr.Close()
                Return 0
            Else
                If Not IO.File.Exists("XXVX.dat") Then
                    Return 24
                Else
                    Dim FC As Integer = 0
                    Do
                        Try
                            Dim VL As String = ""
                            _Read = My.Computer.FileSystem.OpenTextFileReader("XXVX.dat")
                            VL = _Read.ReadLine()
                            _Read.Close()
                            If VL = "" Then Return 24
                            Return Val(VL)
                        Catch
                            FC += 1
                            If FC > 10 Then _Read?.Close() : Return 24
                            Thread.Sleep(100)
                        End Try
                    Loop
                End If
            End If
        Catch
            MsgBox("VolumeX Error : " & Err.Description & NL4, , "Set / Get Volume")
        End Try
    End Function

    Public Sub StartXXHE(ByVal Key As String)
        Dim XXHighEndStartDir As String = ""
        Try
            ' Reads XXStartUpDir from the machine environment key in the registry. A missing
            ' subkey returns Nothing, so the next OpenSubKey throws and the process environment
            ' variable is used instead.
            XXHighEndStartDir = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM").
                                         OpenSubKey("CurrentControlSet").
                                         OpenSubKey("Control").
                                         OpenSubKey("Session Manager").
                                         OpenSubKey("Environment").
                                         GetValue("XXStartUpDir")
        Catch
            XXHighEndStartDir = Environment.GetEnvironmentVariable("XXStartUpDir")
        End Try
        Dim _Process As New Process
        _Process.StartInfo.WorkingDirectory = XXHighEndStartDir & "\"
        _Process.StartInfo.FileName = XXHighEndStartDir & "\XXHighEnd.exe"
        ' "x" starts the program with no arguments. For "x", "*" and "+" the call only waits 500
        ' ms; any other key waits until XXHighEnd.exe exits.
        _Process.StartInfo.Arguments = IIf(Key = "x", "", Key)
        _Process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        _Process.Start()
        If Key = "x" Or Key = "*" Or Key = "+" Then
            Thread.Sleep(500)
        Else
            _Process.WaitForExit()
        End If
    End Sub

    ''' <summary>
    ''' The VLevelNotches parameter hides the module field. A zero change skips the file rewrite.
    ''' </summary>
    Sub ChangeDatFiles(ByVal VLevelNotches As Integer)
        If VLevelNotches = 0 Then Exit Sub
        Try
            Dim _Dir As String = IO.Directory.GetCurrentDirectory
            For Each foundfile As String In My.Computer.FileSystem.GetFiles(_Dir, FileIO.SearchOption.SearchTopLevelOnly,
                                                                            "XXDat*.dat")
                Dim OutFile As String = ""
                OutFile = foundfile.Replace(".dat", ".dan")
                Dim Counts As Integer = 0
                Dim RDat As New IO.StreamReader(IO.File.Open(foundfile, IO.FileMode.Open))
                Dim WDat As New IO.StreamWriter(IO.File.Open(OutFile, IO.FileMode.Create))
                While Not RDat.EndOfStream
                    Counts += 1
                    If Counts = 13 Then
                        WDat.WriteLine((Val(RDat.ReadLine) + VLevelNotches).ToString)
                    Else
                        WDat.WriteLine((RDat.ReadLine))
                    End If
                End While
                WDat.Close()
                RDat.Close()
                IO.File.Delete(foundfile)
                Rename(OutFile, foundfile)
            Next
        Catch
            ' An error shows a message; files already rewritten before it keep their new values.
            MsgBox("Error in volume : " & Err.Description)
        End Try
    End Sub
End Module
