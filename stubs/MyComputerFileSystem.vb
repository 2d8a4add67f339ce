' Stand-in for one member of Visual Basic's runtime under Mono: there My.Computer.FileSystem.DeleteFile
' deletes a directory of the file's name instead of the file, so any *.log or PLST.csv left below
' stops TRxExec. This gives My.Computer a FileSystem that hands TRxExec.vb's calls to
' Microsoft.VisualBasic.FileIO.FileSystem, whose DeleteFile works there.
Namespace My

    Partial Friend Class MyComputer

        Public Shadows ReadOnly Property FileSystem As New MyFileSystem

    End Class

    Friend Class MyFileSystem

        Public Function GetFiles(directory As String, searchType As FileIO.SearchOption, ParamArray wildcards As String()) As ReadOnlyCollection(Of String)
            Return FileIO.FileSystem.GetFiles(directory, searchType, wildcards)
        End Function

        Public Function GetDirectories(directory As String, searchType As FileIO.SearchOption, ParamArray wildcards As String()) As ReadOnlyCollection(Of String)
            Return FileIO.FileSystem.GetDirectories(directory, searchType, wildcards)
        End Function

        Public Sub DeleteFile(file As String, showUI As FileIO.UIOption, recycle As FileIO.RecycleOption)
            FileIO.FileSystem.DeleteFile(file, showUI, recycle)
        End Sub

    End Class

End Namespace
