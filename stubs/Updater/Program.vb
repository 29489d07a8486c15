' Stand-in for the vendor's installer AOEOOLUpdate.exe: it installs nothing and only records that it ran,
' appending the date and its arguments to updater-ran.txt next to itself.
Module Program
    Sub Main(ByVal args() As String)
        ' The caller starts it as "folder\AOEOOLUpdate.exe"; under Mono the backslash stays in the path.
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location.Replace("\"c, "/"c))
        IO.File.AppendAllText(IO.Path.Combine(folder, "updater-ran.txt"),
                              DateTime.Now.ToString("s") & " AOEOOLUpdate ran " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
