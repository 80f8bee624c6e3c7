' Stand-in for the maker's helper library ObdeZo.Basics, which no package registry serves: only
' the three members of Paths that the Bauteilbibliothek window calls, written from its callers.
Namespace Global.ObdeZo.Basics
    Public Module Paths
        ''' <summary>
        ''' Folders where the program's libraries lie: the program's own folder.
        ''' </summary>
        Public Function ProgramSearchPaths() As List(Of String)
            Return New List(Of String) From {AppDomain.CurrentDomain.BaseDirectory}
        End Function

        ''' <summary>
        ''' The user's own AlveNo folder, where the user library is kept.
        ''' </summary>
        Public ReadOnly Property AlveNoDirectory As String
            Get
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AlveNo")
            End Get
        End Property

        ''' <summary>
        ''' A folder for the user library under the given folder, created if it does not exist.
        ''' </summary>
        Public Function createPath(ByVal folder As String) As String
            Return IO.Directory.CreateDirectory(IO.Path.Combine(folder, "AlveNo")).FullName
        End Function
    End Module
End Namespace
