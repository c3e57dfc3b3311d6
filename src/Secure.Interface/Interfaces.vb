Namespace Global.Secure.[Interface]
    Public Interface IUser
        ReadOnly Property ID As Integer
        ReadOnly Property Name As String
        ReadOnly Property PNR As String
        ''' <summary>
        ''' The logon name.
        ''' </summary>
        ReadOnly Property User As String
    End Interface

    Public Interface ISecurityPolicy
        ReadOnly Property AllowRead As Boolean
        ReadOnly Property AllowWrite As Boolean
        ''' <summary>
        ''' The lower, the more rights: 100 and below sees everything of the area.
        ''' </summary>
        ReadOnly Property GroupLevel As Integer
    End Interface

    ''' <summary>
    ''' SecurityProviderBase answers these from T_FM_SEC_POLICY and ixUser for the one user it was
    ''' built with.
    ''' </summary>
    Public Interface ISecurityProvider
        ReadOnly Property CurrentUser As IUser
        ReadOnly Property IsUserSGAdmin As Boolean
        Function GetInheritedSecPolicy(providedName As String) As ISecurityPolicy
        ''' <summary>
        ''' In SecurityProviderBase, rkvKey picks the policy of a project area by prefix, and
        ''' GetInheritedSecPolicy is the same lookup with no key.
        ''' </summary>
        Function GetInheritedSecPolicyProjectDependend(providedName As String, rkvKey As String) As ISecurityPolicy
    End Interface

    ''' <summary>
    ''' It has no members and only marks a type, such as InfrastructureContainer, as a DOX
    ''' infrastructure container.
    ''' </summary>
    Public Interface IDoxInfrastructureContainer
    End Interface
End Namespace
