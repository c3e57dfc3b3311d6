Imports TORTERIO.XMLStructure

Namespace Global.Secure.[Interface]
    ''' <summary>
    ''' The rights of one user, read from T_FM_SEC_POLICY: per ProvidedName, and per RKV key prefix where a policy
    ''' names one (the longest prefix wins; without one the general policy of the area counts).
    ''' </summary>
    Public Class SecurityProviderBase
        Implements ISecurityProvider

        Private ReadOnly m_DataSource As TORTERIODataSource
        ''' <summary>
        ''' May be Nothing; then IsUserSGAdmin is False and every policy lookup denies read and
        ''' write.
        ''' </summary>
        Private ReadOnly m_User As IUser

        Public Sub New(ds As TORTERIODataSource, user As IUser)
            m_DataSource = ds
            m_User = user
        End Sub

        Public ReadOnly Property CurrentUser As IUser Implements ISecurityProvider.CurrentUser
            Get
                Return m_User
            End Get
        End Property

        Public ReadOnly Property IsUserSGAdmin As Boolean Implements ISecurityProvider.IsUserSGAdmin
            Get
                ' If the user has no ixUser row, GetValue gives Nothing, which becomes False, so
                ' that user counts as no SG admin.
                Return m_User IsNot Nothing AndAlso CBool(If(m_DataSource.GetValue("select SGAdmin from ixUser where Id = @id", m_DataSource.GetNewParameter("@id", m_User.ID)), False))
            End Get
        End Property

        Public Function GetInheritedSecPolicy(providedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
            ' With no key, @key is "", so only rows whose RkvKey is NULL or empty match, which is
            ' the area's general policy.
            Return GetInheritedSecPolicyProjectDependend(providedName, Nothing)
        End Function

        Public Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvKey As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
            If m_User IsNot Nothing Then
                ' RkvKey must be NULL or a prefix of the key, and ordering by its length (NULL
                ' counting as 0) picks the longest prefix. Example: for key "P1.B2", policies with
                ' RkvKey NULL, "P1" and "P1.B2" all match and "P1.B2" wins; for key "P9" only the
                ' NULL one is left.
                Dim row = m_DataSource.GetFirstRow("select top 1 AllowRead, AllowWrite, GroupLevel from T_FM_SEC_POLICY where UserId = @uid and ProvidedName = @name and (RkvKey is null or @key like RkvKey + '%') order by len(isnull(RkvKey, '')) desc",
                                                   m_DataSource.GetNewParameter("@uid", m_User.ID), m_DataSource.GetNewParameter("@name", providedName), m_DataSource.GetNewParameter("@key", If(rkvKey, "")))
                ' The flags and level are taken as stored, and only the first, most specific row
                ' counts.
                If row IsNot Nothing Then Return New SecurityPolicy(CBool(row("AllowRead")), CBool(row("AllowWrite")), CInt(row("GroupLevel")))
            End If
            ' With no user or no matching policy nothing is allowed, and NoGroupLevel 1000 lies
            ' far above the 100 that sees everything.
            Return New SecurityPolicy(False, False, SecurityPolicy.NoGroupLevel)
        End Function
    End Class

    ''' <summary>
    ''' Read-only after construction: the constructor sets the three values once.
    ''' </summary>
    Public Class SecurityPolicy
        Implements ISecurityPolicy

        ''' <summary>
        ''' The level of a user the area does not know.
        ''' </summary>
        Public Const NoGroupLevel As Integer = 1000

        Public ReadOnly Property AllowRead As Boolean Implements ISecurityPolicy.AllowRead
        Public ReadOnly Property AllowWrite As Boolean Implements ISecurityPolicy.AllowWrite
        Public ReadOnly Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel

        Public Sub New(allowRead As Boolean, allowWrite As Boolean, groupLevel As Integer)
            Me.AllowRead = allowRead
            Me.AllowWrite = allowWrite
            Me.GroupLevel = groupLevel
        End Sub
    End Class
End Namespace
