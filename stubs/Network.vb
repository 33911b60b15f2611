' Stand-in for one member of Mono's Visual Basic run-time library; part.vbproj compiles it only where
' the build is not on Windows. Mono's Network.DownloadFile with showUI True throws
' NullReferenceException in the constructor of its progress dialog, so this Network hands that call
' on to the base class's download without the dialog.
Namespace My

    Partial Friend Class MyComputer
        Private ReadOnly m_Network As New NetworkWithoutDialog

        Public Shadows ReadOnly Property Network As NetworkWithoutDialog
            Get
                Return m_Network
            End Get
        End Property
    End Class

    Friend Class NetworkWithoutDialog
        Inherits Global.Microsoft.VisualBasic.Devices.Network

        Public Overloads Sub DownloadFile(address As String, destinationFileName As String, userName As String, password As String, showUI As Boolean, connectionTimeout As Integer, overwrite As Boolean, onUserCancel As FileIO.UICancelOption)
            MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite, onUserCancel)
        End Sub
    End Class
End Namespace
