' Holds the application-wide library instance and the Serialising flag. Every layer setter reads
' that flag to decide whether a change counts as user input.
Imports WMMain
Public Class Application
    Inherits Windows.Application

    ''' <summary>
    ''' While this is True, layer setters leave userDefined untouched, so values loaded by
    ''' deserialisation are not flagged as user edits.
    ''' </summary>
    Private Shared p_Serialising As Boolean
    Private Shared p_myLib As New WMMain.library

    Public Shared Property myLib() As library
        Get
            Return p_myLib
        End Get
        Set(ByVal value As library)
            p_myLib = value
        End Set
    End Property

    Public Shared Property Serialising() As Boolean
        Get
            Return p_Serialising
        End Get
        Set(ByVal value As Boolean)
            p_Serialising = value
        End Set
    End Property

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
