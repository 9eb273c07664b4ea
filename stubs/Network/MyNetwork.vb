' Stand-in for My.Computer.Network.DownloadFile: under Mono it does not create a missing
' destination folder, while .NET Framework's does and frmMain.vb relies on that. This one
' creates the folder, then hands the download on to the framework's own member.
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Network As MyNetwork
            Get
                Return New MyNetwork()
            End Get
        End Property
    End Class

    Friend Class MyNetwork
        Inherits Global.Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String)
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(destinationFileName)))
            MyBase.DownloadFile(address, destinationFileName)
        End Sub
    End Class
End Namespace
