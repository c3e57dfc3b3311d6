Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' The event management's data: courses (EM_Kurs), their dates (EM_Termin) with the single days of a date
    ''' (EM_Termin_Tage), the participants of a date (EM_Teilnehmer) and the participant statuses (EM_Status).
    ''' </summary>
    Public Class FMEventmanagement

        Public Shared Function GetKursByKursAutoid(ds As TORTERIODataSource, kursId As Integer) As DataRow
            Return ds.GetFirstRow("select * from EM_Kurs where AutoID = @kursId", ds.GetNewParameter("@kursId", kursId))
        End Function

        ''' <summary>
        ''' The dates of a course (of all courses for kursId &lt;= 0) that end no more than monate months ago, by start.
        ''' With mitTagen a date with days gives one row per day (tage_AutoID, tage_Datum); these are NULL otherwise.
        ''' </summary>
        Public Shared Function GetTermineByKursIDTage(ds As TORTERIODataSource, kursId As Integer, mitTagen As Boolean, monate As Integer) As DataTable
            Return ds.RunQuery("select t.*, tg.AutoID as tage_AutoID, tg.Datum as tage_Datum
                from EM_Termin t
                left join EM_Termin_Tage tg on @mitTagen = 1 and tg.TerminID = t.AutoID
                where (t.KursID = @kursId or @kursId <= 0) and t.TerminBis >= @ab
                order by t.TerminVon, tg.Datum",
                ds.GetNewParameter("@kursId", kursId), ds.GetNewParameter("@mitTagen", mitTagen), ds.GetNewParameter("@ab", Date.Today.AddMonths(-monate)))
        End Function

        ''' <summary>The participant statuses whose name starts with filter ("" for all), by StatusID.</summary>
        Public Shared Function GetStatusAlle(ds As TORTERIODataSource, filter As String) As DataTable
            Return ds.RunQuery("select StatusID, Statusbez from EM_Status where Statusbez like @filter + '%' order by StatusID",
                ds.GetNewParameter("@filter", filter))
        End Function

        ''' <summary>The participants of a course date; personId 0 for all of them.</summary>
        Public Shared Function GetTeilnehmerAlle(ds As TORTERIODataSource, terminId As Integer, personId As Integer) As DataTable
            Return ds.RunQuery("select * from EM_Teilnehmer where TerminID = @terminId and (@personId = 0 or PersonID = @personId)",
                ds.GetNewParameter("@terminId", terminId), ds.GetNewParameter("@personId", personId))
        End Function
    End Class
End Namespace
