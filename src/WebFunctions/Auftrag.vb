' Publishes the transport orders of one area as an iCalendar feed. GetCalender resolves the token
' to a user, builds the calendar from a stored procedure filtered by the area id, and returns it
' serialized as UTF-8 text/calendar.
Imports TORTERIO.BL
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports System.Net.Http

Namespace WebFunctions
	Public Class Auftrag

		<WebApiBase.WebFunction("auftrag", securityType:=WebApiBase.WebFunction.WebSecurityType.None, exportType:=WebApiBase.WebFunction.JSExportType.None)>
		Public Shared Function GetCalender(ds As TORTERIODataSource, request As WebApiBase.TORTERIOWebRequest, atvBereich As Integer, token As String) As WebApiBase.TORTERIOWebResponse

			Dim args As New WebServerInteractions.UserForTokenArgs(token)
			' The event's handler fills in args.User. If there is no handler or no matching user,
			' User stays Nothing and the function returns Nothing, not an error response.
			WebServerInteractions.RaiseUserForToken(Nothing, args)
			If Not args.User Is Nothing Then
				TORTERIO.LogHandler.LogInfo(GetType(Auftrag), "Auftragskalender für Bereich " & atvBereich & " abgerufen auf " & request.GetUserAgent())
				Dim cal = CalenderTermin.GetCalenderForProcedure(ds, "Fahrtaufträge", "spATVToCalendar", {ds.GetNewParameter("@atvberid", atvBereich)})
				Dim serializer As New Ical.Net.Serialization.CalendarSerializer(New Ical.Net.Serialization.SerializationContext())
				Dim calString As String = serializer.SerializeToString(cal)
				Return New WebApiBase.TORTERIOWebResponse("text/calendar", System.Text.Encoding.UTF8, calString, System.Net.HttpStatusCode.OK)
			End If
			Return Nothing
		End Function

	End Class
End Namespace
