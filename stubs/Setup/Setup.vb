' Stand-in for the ERP's setup programs (BUSCUBE...SETUP.EXE, Aggiornamenti.exe): copied under
' their names into an install medium, it appends its command line to "<own file name>.log"
' beside itself and exits with the code named by the environment variable STUB_EXIT_CODE
' (0 when unset). It installs nothing.

Module Setup

    Function Main() As Integer
        Dim sExe As String = System.Reflection.Assembly.GetEntryAssembly().Location
        Dim sArgs As String = String.Join(" ", Array.ConvertAll(Environment.GetCommandLineArgs().Skip(1).ToArray(),
                                                                Function(a) If(a.Contains(" "), """" & a & """", a)))
        File.AppendAllText(sExe & ".log", sArgs & Environment.NewLine)
        Dim nCodice As Integer = 0
        Integer.TryParse(Environment.GetEnvironmentVariable("STUB_EXIT_CODE"), nCodice)
        Return nCodice
    End Function

End Module
