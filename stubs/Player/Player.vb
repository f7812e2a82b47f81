' Stand-in for the separate player program: opens the .notzyx file beside this exe through its shell association.
Module Player
    Sub Main()
        Dim dir = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim f = IO.Directory.GetFiles(dir, "*.notzyx")
        If f.Length = 0 Then MsgBox("No .notzyx file found beside the player.") : Return
        Process.Start(New ProcessStartInfo(f(0)) With {.UseShellExecute = True})
    End Sub
End Module
