' Stand-in for the RoaAutoWink tool: it only shows that it was started, with a line in
' RoaAutoWink.log beside itself, and ends.
Module RoaAutoWink

    Sub Main()
        Dim folder = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        IO.File.AppendAllText(IO.Path.Combine(folder, "RoaAutoWink.log"), "RoaAutoWink started " & Now.ToString("s") & vbLf)
    End Sub

End Module
