Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Tickets (TORTERIO_DOX.OT_TICKETS), their uploaded files (OT_FILE_UPLOAD) and the settings of their ticket types.
    ''' </summary>
    Public Class FMTicketLayer
        ''' <summary>
        ''' Security function: the ticket exists and the signed-in user wrote it or may read tickets ("Ticketing").
        ''' </summary>
        Public Shared Function CanUserAccessTicket(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <SecurableTicketUID> ticketUID As Guid) As Boolean
            Dim ticket = GetTicketByGUID(ds, ticketUID)
            Return ticket IsNot Nothing AndAlso security?.CurrentUser IsNot Nothing AndAlso
                (CInt(ticket("CRUID")) = security.CurrentUser.ID OrElse security.GetInheritedSecPolicy("Ticketing").AllowRead)
        End Function

        Public Shared Function GetTicketByGUID(ds As TORTERIODataSource, ticketUID As Guid) As DataRow
            Return ds.GetFirstRow("select * from TORTERIO_DOX.OT_TICKETS where GUID = @uid", ds.GetNewParameter("@uid", ticketUID))
        End Function

        ''' <summary>
        ''' Whether files may be added to tickets of the type: unless its setting Ticket_DokumentUpload is false.
        ''' </summary>
        Public Shared Function CanUploadTicketDokument(ds As TORTERIODataSource, ticketTypeUID As Guid, ticketUID As Guid) As Boolean
            Return Not {"0", "false"}.Contains(TicketSettings.GetString(ds, ticketTypeUID, "Ticket_DokumentUpload", "true").Trim().ToLowerInvariant())
        End Function

        ''' <summary>
        ''' Saves a file of the ticket with its keyword and returns its id.
        ''' </summary>
        Public Shared Function UploadDocument(ds As TORTERIODataSource, ticketId As Integer, bezeichnung As String, data As Byte(), userId As Integer, ticketUID As Guid, filename As String, schlagwort As String) As Integer
            ds.BeginTransaction()
            Try
                ds.ExcecuteNonQuery("insert into TORTERIO_DOX.OT_FILE_UPLOAD (TicketID, Bezeichnung, Filename, Datei, Schlagwort, CRUID, CRDAT) values (@ticket, @bez, @file, @data, @word, @uid, @now)",
                                    ds.GetNewParameter("@ticket", ticketId), ds.GetNewParameter("@bez", bezeichnung), ds.GetNewParameter("@file", filename), ds.GetNewParameter("@data", data),
                                    ds.GetNewParameter("@word", schlagwort), ds.GetNewParameter("@uid", userId), ds.GetNewParameter("@now", Date.Now))
                Dim id = CInt(ds.GetValue("select @@identity"))
                ds.CommitTransaction()
                Return id
            Catch
                ds.RollbackTransaction()
                Throw
            End Try
        End Function

        Public Class TicketSettings
            ''' <summary>
            ''' A setting of the ticket type (OT_TICKET_SETTINGS), defaultValue when it has none.
            ''' </summary>
            Public Shared Function GetString(ds As TORTERIODataSource, ticketTypeUID As Guid, name As String, defaultValue As String) As String
                Dim value = ds.GetValue("select VALUE from TORTERIO_DOX.OT_TICKET_SETTINGS where TYPE_UID = @type and NAME = @name", ds.GetNewParameter("@type", ticketTypeUID), ds.GetNewParameter("@name", name))
                Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, value.ToString())
            End Function
        End Class
    End Class
End Namespace
