' Stand-in for SQL Server (SQLite-backed): the procedure an installation names in the setting DOXInv_WinAuthProcedure,
' deciding whether a Windows logon (@logonname) may see the devices of a personnel number (@pnr): Allowed when the user
' with that logon name has that personnel number (never for a web link, which has no logon), with the Reason.

Namespace SqlServerStandIn

    Partial Public Class StandInProcedures
        Private Shared ReadOnly spDoxInvWinAuth As Boolean = Register("spDOXInv_WinAuth",
            "select case when exists (select 1 from ixUser where LogonName = @logonname and PNR = @pnr) then 1 else 0 end as Allowed,
case when exists (select 1 from ixUser where LogonName = @logonname and PNR = @pnr) then '' else 'Anmeldung passt nicht zur Personalnummer' end as Reason")
    End Class

End Namespace
