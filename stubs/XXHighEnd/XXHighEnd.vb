' Stand-in for XXHighEnd.exe, the player program that is not part of this project and cannot be
' had here. XXHERemote starts it from the data folder with the key as its argument; it only appends
' the arguments it got, one line per start, to XXHighEnd.log in its working folder.
Module XXHighEnd
    Sub Main()
        IO.File.AppendAllLines("XXHighEnd.log", {Command()})
    End Sub
End Module
