' Removes old .log and PLST.csv files below the current directory, reads two arguments, then
' appends the named input file to a PLST.csv in every subdirectory, optionally leaving out its
' first line. The input file is then deleted, and each TRxConsole.exe found below the current
' directory is started from its own folder. All paths are built from CurDir, so the input file
' must sit in the directory the program is run from.
Imports System.IO

Module TRxExec

    Sub Main()
        Dim strEntry As String

        For Each strFile As String In My.Computer.FileSystem.GetFiles((CurDir() + "\"), FileIO.SearchOption.SearchAllSubDirectories, "*.log")
            My.Computer.FileSystem.DeleteFile(strFile, _
              FileIO.UIOption.OnlyErrorDialogs, _
             FileIO.RecycleOption.DeletePermanently)
        Next
        For Each strFile As String In My.Computer.FileSystem.GetFiles((CurDir() + "\"), FileIO.SearchOption.SearchAllSubDirectories, "PLST.csv")
            My.Computer.FileSystem.DeleteFile(strFile, _
              FileIO.UIOption.OnlyErrorDialogs, _
             FileIO.RecycleOption.DeletePermanently)
        Next
        strEntry = Command()
        ' Running with no arguments or "/?" shows the usage text, but the deletions above have
        ' already happened by then.
        If strEntry = Nothing Then GoTo usage

        If strEntry = "/?" Then GoTo usage

        Dim strSwitch As String = Nothing
        Dim strPLUFileName As String = Nothing
        Dim strDest As String = Nothing
        Dim strStartDir As String
        Dim strSwitchEntry As String = Nothing
        Dim bSwitchEntry As Boolean = Nothing

        Dim iSwitchCount As Integer = 1
        Dim iLoop As Integer
        Dim iLine As Integer
        Dim FileIn As StreamReader
        Dim FileOut As StreamWriter
        ' The added space ends the last argument so the space branch stores it; the trailing "e"
        ' is gathered afterwards and never used.
        strEntry = strEntry & " e"
        ' A "/" starts a new token, other non-space characters extend it, and a space stores the
        ' pending token: first as the file name, then as the y/n option. For example, "/plu.csv
        ' /y" gives strPLUFileName "plu.csv" and bSwitchEntry True.
        For iLoop = 1 To Len(strEntry)
            strSwitch = Mid(strEntry, iLoop, 1)

            If strSwitch = "/" Then
                strDest = strSwitch
            ElseIf strSwitch = " " AndAlso strDest <> Nothing Then
                If iSwitchCount = 1 Then
                    strPLUFileName = strDest.Replace("/", "")
                    strDest = Nothing
                    iSwitchCount = iSwitchCount + 1
                ElseIf iSwitchCount = 2 Then
                    strSwitchEntry = strDest.Replace("/", "")
                    If strSwitchEntry = "y" Then
                        bSwitchEntry = True
                    ElseIf strSwitchEntry = "n" Then
                        bSwitchEntry = False
                    Else
                        Console.WriteLine("Invalid switch")
                        Environment.Exit(1)
                    End If
                    strDest = Nothing
                    iSwitchCount = iSwitchCount + 1
                End If
            ElseIf strSwitch <> " " Then
                strDest = strDest & strSwitch
            End If
        Next

        ' Fewer than two tokens leave the option unset, so the run stops with exit code 1.
        If strSwitchEntry = Nothing Then
            Console.WriteLine("Invalid switch")
            Environment.Exit(1)
        End If

        If Not File.Exists(CurDir() & "\" & strPLUFileName) Then
            Console.WriteLine("PLU File not found")
            Environment.Exit(1)
        End If

        ' Only subdirectories are listed, so the current directory itself gets no PLST.csv. The
        ' input is reopened for each folder so every copy starts at its first line, and AppendText
        ' creates the file if it is missing.
        For Each strList As String In My.Computer.FileSystem.GetDirectories((CurDir() + "\"), FileIO.SearchOption.SearchAllSubDirectories, "*")
            iLine = 1
            FileIn = New StreamReader(CurDir() + "\" & strPLUFileName)
            FileOut = File.AppendText(strList & "\PLST.csv")
            Do While Not FileIn.EndOfStream
                ' Only the first line is tested against the option: "/y" reads it and throws it
                ' away, while "/n" copies it like the rest.
                If iLine = 1 Then
                    If Not bSwitchEntry Then
                        FileOut.WriteLine(FileIn.ReadLine)
                    Else
                        FileIn.ReadLine()
                    End If
                Else
                    FileOut.WriteLine(FileIn.ReadLine)
                End If
                iLine = iLine + 1
            Loop
            FileIn.Close()
            FileOut.Close()
            FileOut.Dispose()
            iLine = 1
        Next
        Try
            ' A failed delete is only reported, and the launches below still run.
            File.Delete(CurDir() & "\" & strPLUFileName)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        strStartDir = CurDir()
        For Each strFile As String In My.Computer.FileSystem.GetFiles((CurDir() + "\"), FileIO.SearchOption.SearchAllSubDirectories, "TRxConsole.exe")
            ' The started process takes the current directory as its working directory, so it is
            ' moved to the executable's folder and put back afterwards. Processes are not waited
            ' on.
            Directory.SetCurrentDirectory(Path.GetDirectoryName(strFile) + "\")
            Dim myProcess As New Process
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.FileName = strFile
            myProcess.Start()
            Directory.SetCurrentDirectory(strStartDir + "\")
        Next
        ' Exits here so a normal run does not fall through into the usage text.
        Environment.Exit(0)
usage:
        Console.WriteLine("TRxExec     version " + _
                  My.Application.Info.Version.ToString)
        Console.WriteLine("Copyright (c) IXNENOR Software Center Manila 2008")
        Console.WriteLine("")
        Console.WriteLine("Usage: trxexec.exe /plufile /option")
        Console.WriteLine("")
        Console.WriteLine("Parameters:")
        Console.WriteLine("     /plufile: PLU Filename")
        Console.WriteLine("          Filename of the PLU File")
        Console.WriteLine("          NOTE: PLU File must be in same directory")
        Console.WriteLine("          with TRxExec")
        Console.WriteLine("")
        Console.WriteLine("     /option: Delete Header Option")
        Console.WriteLine("          /y = Header will be deleted")
        Console.WriteLine("          /n = Header will NOT be deleted")
        Console.WriteLine("")
        Console.WriteLine("Copyright (c) IXNENOR Software Center Manila 2008")

        Environment.Exit(0)
    End Sub

End Module
