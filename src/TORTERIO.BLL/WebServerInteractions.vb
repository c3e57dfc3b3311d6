Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' What the web layer asks of the web server that hosts it: its root folder, the user an API token stands for, and
    ''' unpacking a 360° photo documentation.
    ''' </summary>
    Public Class WebServerInteractions
        ''' <summary>
        ''' The web application's root folder.
        ''' </summary>
        Public Shared Property WebServerPath As String

        ''' <summary>
        ''' The version of the web layer's assembly, and its build date (the assembly file's time).
        ''' </summary>
        Public Shared ReadOnly Property Version As Version = GetType(WebServerInteractions).Assembly.GetName().Version
        Public Shared ReadOnly Property BuildDate As Date = IO.File.GetLastWriteTime(GetType(WebServerInteractions).Assembly.Location)

        Public Class UserForTokenArgs
            Inherits EventArgs
            Public ReadOnly Property Token As String
            ''' <summary>
            ''' Set by the handler of UserForToken; stays Nothing for an unknown token.
            ''' </summary>
            Public Property User As Secure.Interface.IUser

            Public Sub New(token As String)
                Me.Token = token
            End Sub
        End Class

        Public Shared Event UserForToken As EventHandler(Of UserForTokenArgs)

        Public Shared Sub RaiseUserForToken(sender As Object, args As UserForTokenArgs)
            RaiseEvent UserForToken(sender, args)
        End Sub

        Public Class Unzip360DataEventArgs
            Inherits EventArgs
            Public ReadOnly Property Security As Secure.Interface.SecurityProviderBase
            ''' <summary>
            ''' The folder the documentation is unpacked below.
            ''' </summary>
            Public ReadOnly Property TargetPath As String
            ''' <summary>
            ''' The document whose data is the documentation's zip.
            ''' </summary>
            Public ReadOnly Property Document As Documents.Document
            ''' <summary>
            ''' Set by the handler of UnzipData: the name (a new GUID) of the folder below TargetPath that holds the
            ''' unpacked documentation.
            ''' </summary>
            Public Property PathGuid As String

            Public Sub New(security As Secure.Interface.SecurityProviderBase, targetPath As String, document As Documents.Document)
                Me.Security = security
                Me.TargetPath = targetPath
                Me.Document = document
            End Sub
        End Class

        Public Shared Event UnzipData As EventHandler(Of Unzip360DataEventArgs)

        Public Shared Sub RaiseUnzipDataEvent(sender As Object, args As Unzip360DataEventArgs)
            RaiseEvent UnzipData(sender, args)
        End Sub
    End Class
End Namespace
