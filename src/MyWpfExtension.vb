Namespace My
    ''' <summary>
    ''' My.Application for a WPF program: the running Application, whose shared members the library
    ''' reads through it.
    ''' </summary>
    <HideModuleName()>
    Module MyWpfExtension
        Friend ReadOnly Property Application() As Application
            Get
                Return CType(Windows.Application.Current, Application)
            End Get
        End Property
    End Module
End Namespace
