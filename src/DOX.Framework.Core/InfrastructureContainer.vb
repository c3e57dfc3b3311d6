Imports TORTERIO.XMLStructure

Namespace Global.DOX.Framework.Core
    ''' <summary>
    ''' The DOX app spaces of one user: those assigned to a group of the user (TORTERIO_DOX.SEC_ASSIGN: XID 1 user to
    ''' group, 2 command to group, 3 app space to group, 130 HID to group).
    ''' </summary>
    Public Class InfrastructureContainer
        Implements Secure.Interface.IDoxInfrastructureContainer

        Public ReadOnly Property AppSpaces As New Dictionary(Of Guid, ApplicationSpace)

        ''' <summary>
        ''' The container of a caller without user: no app spaces.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ds As TORTERIODataSource, userId As Integer)
            Dim rows = ds.RunQuery("select apps.*, assign.Id2 as GROUPID from TORTERIO_DOX.APPSPACES apps
inner join TORTERIO_DOX.SEC_ASSIGN assign on assign.XID = 3 and assign.Id1 = apps.APPSPACE_UID
inner join TORTERIO_DOX.SEC_ASSIGN usergroup on usergroup.XID = 1 and usergroup.Id2 = assign.Id2 and usergroup.Id1 = @uid", ds.GetNewParameter("@uid", userId.ToString()))
            For Each row As DataRow In rows.Rows
                Dim id = CType(row("APPSPACE_UID"), Guid)
                If Not AppSpaces.ContainsKey(id) Then AppSpaces.Add(id, New ApplicationSpace(ds, row))
                AppSpaces(id).SecurityProvider.Groups.Add(row("GROUPID").ToString())
            Next
        End Sub
    End Class

    Public Class ApplicationSpace
        Private ReadOnly m_DataSource As TORTERIODataSource

        Public ReadOnly Property Id As Guid
        Public ReadOnly Property Name As String
        Public ReadOnly Property SecurityProvider As ApplicationSpaceSecurity

        ''' <summary>
        ''' The symbol representation the app space's elements are drawn in on plans.
        ''' </summary>
        Public Property RepresentationId As Guid

        Private m_ObjectTypes As Dictionary(Of Guid, ObjectType)

        ''' <summary>
        ''' The object types of the app space (TORTERIO_DOX.TYPES), by TYPE_UID.
        ''' </summary>
        Public ReadOnly Property ObjectTypes As Dictionary(Of Guid, ObjectType)
            Get
                If m_ObjectTypes Is Nothing Then
                    m_ObjectTypes = m_DataSource.RunQuery("select TYPE_UID, NAME, TABLENAME from TORTERIO_DOX.TYPES where APPSPACE_UID = @id", m_DataSource.GetNewParameter("@id", Id)).
                        Rows.Cast(Of DataRow).ToDictionary(Function(r) CType(r("TYPE_UID"), Guid), Function(r) New ObjectType(r))
                End If
                Return m_ObjectTypes
            End Get
        End Property

        Public Sub New(ds As TORTERIODataSource, row As DataRow)
            m_DataSource = ds
            Id = CType(row("APPSPACE_UID"), Guid)
            Name = row("NAME").ToString()
            SecurityProvider = New ApplicationSpaceSecurity(ds)
        End Sub

        ''' <summary>
        ''' Whether a group of the user in this app space holds the command.
        ''' </summary>
        Public Function CanCommandExecute(command As String, context As Object) As Boolean
            Return SecurityProvider.Groups.Any(Function(g) m_DataSource.GetValue("select cmd.ID from TORTERIO_DOX.COMMAND cmd inner join TORTERIO_DOX.SEC_ASSIGN a on a.XID = 2 and a.Id1 = cmd.ID and a.Id2 = @group where cmd.NAME = @name",
                                                                                 m_DataSource.GetNewParameter("@group", g), m_DataSource.GetNewParameter("@name", command)) IsNot Nothing)
        End Function
    End Class

    Public Class ApplicationSpaceSecurity
        Private ReadOnly m_DataSource As TORTERIODataSource

        ''' <summary>
        ''' The groups of the user in the app space.
        ''' </summary>
        Public ReadOnly Property Groups As New List(Of String)

        Public Sub New(ds As TORTERIODataSource)
            m_DataSource = ds
        End Sub

        ''' <summary>
        ''' Whether the HID lies under a HID assigned to a group of the user in the app space.
        ''' </summary>
        Public Function IsHidAssigned(hid As String) As Boolean
            Return Groups.Any(Function(g) m_DataSource.RunQuery("select Id2 from TORTERIO_DOX.SEC_ASSIGN where XID = 130 and Id1 = @group", m_DataSource.GetNewParameter("@group", g)).Rows.Cast(Of DataRow).Any(Function(r) hid.StartsWith(r("Id2").ToString())))
        End Function
    End Class
End Namespace
