' Stand-in for SQL Server (SQLite-backed): dbo.spATVToCalendar, the orders of one order area (@atvberid) as calendar
' entries in the columns CalenderTermin.GetCalenderForProcedure reads. An order with an end date gives an entry for
' every day up to it; one without is a single entry.

Namespace SqlServerStandIn

    Partial Public Class StandInProcedures
        Private Shared ReadOnly spATVToCalendar As Boolean = Register("spATVToCalendar", "
            select concat(a.Auftragsnummer, ' ', a.Kurztitel) as Summary,
                   isnull(a.Langtitel, '') as Description,
                   '' as Location,
                   '' as Categories,
                   a.Startdatum as StartDate,
                   a.Endedatum as EndDate,
                   case when a.Endedatum is null then 1 else 0 end as SingleTermin
            from ATV_Auftrag a
            where a.Bereich = @atvberid
            order by a.Startdatum")
    End Class

End Namespace
