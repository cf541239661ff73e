' Stand-in for the edtFTPnet FTP client (EnterpriseDT.Net.Ftp), which no registry here serves.
' It holds only the members ValvaTra's Form1 calls and hands the FTP work to FluentFTP.

Public Enum FTPTransferType
    BINARY
End Enum

' Raised when the control connection to the server is lost during a transfer.
Public Class ControlChannelIOException
    Inherits System.IO.IOException

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class

Public Class FTPConnection
    Private client As New FluentFTP.FtpClient()
    Private lastLocalPath As String
    Private lastRemoteFile As String

    Public Property ServerAddress As String
    Public Property UserName As String
    Public Property Password As String
    ' Milliseconds, for connecting and for each read on the control and data connections.
    Public Property Timeout As Integer

    Public WriteOnly Property TransferType As FTPTransferType
        Set(ByVal value As FTPTransferType)
            client.Config.DownloadDataType = FluentFTP.FtpDataType.Binary
        End Set
    End Property

    Public ReadOnly Property ServerDirectory As String
        Get
            Return client.GetWorkingDirectory()
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return client.IsConnected
        End Get
    End Property

    Public Sub Connect()
        client.Host = ServerAddress
        client.Credentials = New System.Net.NetworkCredential(UserName, Password)
        client.Config.ConnectTimeout = Timeout
        client.Config.ReadTimeout = Timeout
        client.Config.DataConnectionConnectTimeout = Timeout
        client.Config.DataConnectionReadTimeout = Timeout
        client.Connect()
    End Sub

    Public Sub DownloadFile(ByVal localPath As String, ByVal remoteFile As String)
        lastLocalPath = localPath
        lastRemoteFile = remoteFile
        Download(FluentFTP.FtpLocalExists.Overwrite)
    End Sub

    ' Resumes the last download, from the end of what reached the local file.
    Public Sub ResumeTransfer()
        Download(FluentFTP.FtpLocalExists.Resume)
    End Sub

    Public Sub Close()
        client.Disconnect()
    End Sub

    Public Sub Close(ByVal abruptClose As Boolean)
        If abruptClose Then client.Dispose() Else client.Disconnect()
    End Sub

    Private Sub Download(ByVal existing As FluentFTP.FtpLocalExists)
        Try
            If client.DownloadFile(lastLocalPath, lastRemoteFile, existing) = FluentFTP.FtpStatus.Failed Then
                Throw New FluentFTP.Exceptions.FtpException("Download of " & lastRemoteFile & " failed")
            End If
        Catch ex As Exception When Not client.IsConnected
            Throw New ControlChannelIOException("Control connection lost: " & ex.Message, ex)
        End Try
    End Sub
End Class
