' Stand-in for the XXEngine3 playback engine, which is not part of this project and cannot be had
' here. Started as "XXEngine3 KEY PLAYLINE" in the data folder, it runs until X3Quit.dat appears and
' does only what XXHERemote waits on: it fills an empty X3Pause.dat with its arguments (the lock key,
' then the play line to resume from) and goes idle by creating Idle.dat once X3MustIdle.dat is there.
Module Engine
    Sub Main(ByVal Args() As String)
        Do Until IO.File.Exists("X3Quit.dat")
            Try
                ' A pause writes X3Pause.dat just after X3MustIdle.dat, so it is filled before going idle.
                If IO.File.Exists("X3MustIdle.dat") AndAlso Not IO.File.Exists("Idle.dat") Then Threading.Thread.Sleep(100)
                If IO.File.Exists("X3Pause.dat") AndAlso New IO.FileInfo("X3Pause.dat").Length = 0 Then
                    IO.File.WriteAllLines("X3Pause.dat", Args)
                End If
                If IO.File.Exists("X3MustIdle.dat") AndAlso Not IO.File.Exists("Idle.dat") Then IO.File.WriteAllText("Idle.dat", "")
            Catch
            End Try
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Module
