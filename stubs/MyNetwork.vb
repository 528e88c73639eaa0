' Stand-in for one member of Mono's Visual Basic run-time, compiled into SetupPreCheck only off Windows:
' Mono's My.Computer.Network.DownloadFile with showUI True throws NullReferenceException (its progress
' dialog's controls are never built). This one downloads the same way without that dialog.
Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Network As MonoNetwork
            Get
                Return New MonoNetwork
            End Get
        End Property
    End Class

    Friend Class MonoNetwork
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean, ByVal onUserCancel As FileIO.UICancelOption)
            MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite, onUserCancel)
        End Sub
    End Class

End Namespace
