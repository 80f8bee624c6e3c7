' Stand-in for the WPF Application class of src/Application.xaml.vb, whose assemblies do not load
' here: the two shared members that the model uses, and My.Application that reaches them.
Public Class Application
    Public Shared Property myLib As New library
    Public Shared Property Serialising As Boolean
End Class

Namespace My
    <HideModuleName()>
    Module MyApplication
        Friend ReadOnly Property Application As Application
            Get
                Return New Application
            End Get
        End Property
    End Module
End Namespace
