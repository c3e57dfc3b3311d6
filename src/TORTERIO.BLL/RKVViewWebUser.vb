Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' The signed-in user of a web request, a row of ixUser.
    ''' </summary>
    Public Class RKVViewWebUser
        Implements Secure.Interface.IUser

        Public ReadOnly Property ID As Integer Implements Secure.Interface.IUser.ID
        Public ReadOnly Property Name As String Implements Secure.Interface.IUser.Name
        Public ReadOnly Property PNR As String Implements Secure.Interface.IUser.PNR
        Public ReadOnly Property User As String Implements Secure.Interface.IUser.User

        ''' <summary>
        ''' Name and PNR read DBNull as an empty string, and User comes from the LogonName column.
        ''' </summary>
        Public Sub New(row As DataRow)
            ID = CInt(row("Id"))
            Name = row("Name").ToString()
            PNR = row("PNR").ToString()
            User = row("LogonName").ToString()
        End Sub
    End Class
End Namespace
