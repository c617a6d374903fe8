' Stand-in for one part of Visual Basic's run-time that fails under Mono: there
' My.Computer.FileSystem.DeleteFile goes to DeleteDirectory and throws for a file.
' My.Computer.FileSystem here has just the three members that SoldaDex.vb calls,
' each handed on to Microsoft.VisualBasic.FileIO.FileSystem, which works.

Namespace My

    Partial Friend Class MyComputer

        Public Shadows ReadOnly Property FileSystem() As FileSystemStandIn
            Get
                Return New FileSystemStandIn()
            End Get
        End Property

    End Class

    Friend Class FileSystemStandIn

        Public Sub WriteAllText(ByVal file As String, ByVal text As String, ByVal append As Boolean)
            FileIO.FileSystem.WriteAllText(file, text, append)
        End Sub

        Public Function ReadAllText(ByVal file As String) As String
            Return FileIO.FileSystem.ReadAllText(file)
        End Function

        Public Sub DeleteFile(ByVal file As String, ByVal showUI As FileIO.UIOption, ByVal recycle As FileIO.RecycleOption)
            FileIO.FileSystem.DeleteFile(file, showUI, recycle)
        End Sub

    End Class

End Namespace
