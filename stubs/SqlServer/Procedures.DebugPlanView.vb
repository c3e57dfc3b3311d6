' Stand-in for SQL Server (SQLite-backed): the Debug_PlanView_* stored procedures, each listing one kind of plan data
' of a project (@ProjectID): the project, its web plans, and through the current web plan's drawing the areas, plan
' elements, take-over descriptions and definitions, 360° cameras, and the defect pins placed on its DWF.

Namespace SqlServerStandIn

    Partial Public Class StandInProcedures
        Private Const CurrentPlan As String = " inner join fmsProjectWebPlan wp on wp.DWG_NAME = x.DWG_NAME where wp.PROJECT_ID = @ProjectID and wp.END_DATE is null"

        Private Shared ReadOnly spFmsProject As Boolean = Register("Debug_PlanView_FmsProject", "select * from fmsProject where Id = @ProjectID")
        Private Shared ReadOnly spWebplan As Boolean = Register("Debug_PlanView_Webplan", "select * from fmsProjectWebPlan where PROJECT_ID = @ProjectID")
        Private Shared ReadOnly spAreas As Boolean = Register("Debug_PlanView_Areas", "select x.* from rkv.T_ITEMS_AREA x" & CurrentPlan & " and x.END_DATE is null")
        Private Shared ReadOnly spGeoms As Boolean = Register("Debug_PlanView_Geoms", "select x.* from rkv.qrr_geom x" & CurrentPlan & " and x.END_DATE is null")
        Private Shared ReadOnly spUebernahmeBeschreib As Boolean = Register("Debug_PlanView_UebernahmeBeschreib", "select x.* from rkv.T_UEBERNAHME_BESCHREIB x" & CurrentPlan)
        Private Shared ReadOnly spUebernahmeDefinition As Boolean = Register("Debug_PlanView_UebernahmeDefinition",
            "select * from rkv.T_UEBERNAHME_DEFINITION where GEWERK_ID in (select x.GEWERK_ID from rkv.T_UEBERNAHME_BESCHREIB x" & CurrentPlan & ")")
        Private Shared ReadOnly spKameras As Boolean = Register("Debug_PlanView_Kameras", "select x.* from QRR_360CAMS x" & CurrentPlan & " and x.END_DATE is null")
        Private Shared ReadOnly spPins As Boolean = Register("Debug_PlanView_Pins",
            "select p.* from T_FM_BAUDOKU_POSITION p inner join fmsProjectWebPlan wp on p.DWF_PATH + '\' + p.DWF_NAME = wp.DWF_NAME where wp.PROJECT_ID = @ProjectID and wp.END_DATE is null")
    End Class

End Namespace
