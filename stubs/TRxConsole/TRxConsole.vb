' Stand-in for TRxConsole, the terminal's console program, which is not in this repository.
' TRxExec starts it in each terminal folder; it reads the PLST.csv written there and logs in
' TRxConsole.log of the same folder how many lines it read, and from where.
Module TRxConsole

    Sub Main()
        Dim strFolder As String = Directory.GetCurrentDirectory()
        Dim iLines As Integer = File.ReadAllLines(Path.Combine(strFolder, "PLST.csv")).Length
        File.WriteAllText(Path.Combine(strFolder, "TRxConsole.log"),
                          "Read " & iLines & " lines of PLST.csv in " & strFolder & Environment.NewLine)
    End Sub

End Module
