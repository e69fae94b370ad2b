Module VariabiliGlobali
    ' The program's own folder, where the environment database, the temporary database and the
    ' log are kept.
    Public PathEnvSet As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
End Module
