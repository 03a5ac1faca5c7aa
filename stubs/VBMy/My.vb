' Stand-in for the My.Computer and My.Application objects that Visual Basic makes on .NET Framework from
' Microsoft.VisualBasic.Devices and Microsoft.VisualBasic.ApplicationServices: .NET 10 on Linux has neither
' (a net48 build that reaches My.Computer there stops with a TypeLoadException). A part's net10.0 build
' links this file (with MyType Empty). Only the members that the parts linking it call: the file system
' of Microsoft.VisualBasic.FileIO, the folder and the version of the running program.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyProject
        Friend ReadOnly Property Computer As New MyComputer
        Friend ReadOnly Property Application As New MyApplication
    End Module

    Friend Class MyComputer
        ''' <summary>FileExists, CopyFile and the other shared members of Microsoft.VisualBasic.FileIO.FileSystem.</summary>
        Public ReadOnly Property FileSystem As New Global.Microsoft.VisualBasic.FileIO.FileSystem
    End Class

    Friend Class MyApplication
        Public ReadOnly Property Info As New MyAssemblyInfo
    End Class

    Friend Class MyAssemblyInfo
        ''' <summary>The running program (this assembly where there is no entry assembly), as My.Application.Info reads it.</summary>
        Private ReadOnly Property Programa As Global.System.Reflection.Assembly
            Get
                Dim entrada As Global.System.Reflection.Assembly = Global.System.Reflection.Assembly.GetEntryAssembly()
                If entrada Is Nothing Then Return GetType(MyAssemblyInfo).Assembly
                Return entrada
            End Get
        End Property

        Public ReadOnly Property DirectoryPath As String
            Get
                Return Global.System.IO.Path.GetDirectoryName(Programa.Location)
            End Get
        End Property

        Public ReadOnly Property Version As Global.System.Version
            Get
                Return Programa.GetName().Version
            End Get
        End Property
    End Class

End Namespace
