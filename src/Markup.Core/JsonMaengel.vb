Namespace Global.Markup.Core
    ''' <summary>
    ''' Defects as the Baudoku clients send them and as a 360° photo documentation keeps them (maengel.json), by key.
    ''' </summary>
    Public Class JsonMaengel
        Public Property Maengel As New Dictionary(Of Guid, JsonMangel)
    End Class

    ''' <summary>
    ''' One defect: an empty UID stands for a defect the database has not yet given one; ATVStatus and ATVBearbeiter
    ''' are the status and handler of its order once the defect is closed.
    ''' </summary>
    Public Class JsonMangel
        Public Property UID As Guid
        Public Property RkvId As String
        Public Property Text As String
        Public Property State As MangelState
        Public Property ATVStatus As Integer
        Public Property ATVBearbeiter As Integer
    End Class

    Public Enum MangelState
        Offen = 0
        Geschlossen = 1
    End Enum

    ''' <summary>
    ''' The plan positions of defects (maengelPosition.json), by position UID.
    ''' </summary>
    Public Class JsonMaengelPosition
        Public Property Positions As New Dictionary(Of Guid, JsonMangelPosition)
    End Class

    ''' <summary>
    ''' A defect's position on a web plan: X and Y are plan coordinates when a view of the plan is known, else drawing
    ''' coordinates.
    ''' </summary>
    Public Class JsonMangelPosition
        Public Property MangelUID As Guid
        Public Property DwgPath As String
        Public Property DwgName As String
        Public Property DwfPath As String
        Public Property DwfName As String
        Public Property X As Double
        Public Property Y As Double
    End Class
End Namespace
