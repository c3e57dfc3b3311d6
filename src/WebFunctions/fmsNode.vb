Namespace WebFunctions
''' <summary>
''' Node of a tree of named entries. Every value is set once by the constructor, except HasWebplan,
''' which stays writable. Children are added by callers through the ChildNodes list.
''' </summary>
Public Class fmsNode

#Region "Private Variables"
   Private m_ID As Int32
   Private m_PID As Int32
   Private m_Name As String
   Private m_Tooltip As String
   Private m_NameSort As String
   Private m_RKVKey As String
   Private m_ClassId As String
   Private m_DWFName As String
   Private m_HasWebplan As Boolean = False
   Private m_WebPlanDate As Date?
   ''' <summary>
   ''' Each node creates its own empty list. ChildNodes returns this same instance, so additions
   ''' made through the property change the node.
   ''' </summary>
   Private m_ChildNodes As New List(Of fmsNode)
#End Region

#Region "Public Properties"
   Public ReadOnly Property ID As Int32
      Get
         Return m_ID
      End Get
   End Property
   Public ReadOnly Property PID As Int32
      Get
         Return m_PID
      End Get
   End Property
   Public ReadOnly Property Name As String
      Get
         Return m_Name
      End Get
   End Property
   Public ReadOnly Property Tooltip As String
      Get
         Return m_Tooltip
      End Get
   End Property
   Public ReadOnly Property NameSort As String
      Get
         Return m_NameSort
      End Get
   End Property
   Public ReadOnly Property RKVKey As String
      Get
         Return m_RKVKey
      End Get
   End Property
   Public ReadOnly Property ClassId As String
      Get
         Return m_ClassId
      End Get
   End Property
   ''' <summary>
   ''' This is the only property that can be changed after construction.
   ''' </summary>
   Public Property HasWebplan As Boolean
      Get
         Return m_HasWebplan
      End Get
      Set(ByVal value As Boolean)
         m_HasWebplan = value
      End Set
   End Property
   Public ReadOnly Property WebPlanDate As Date?
      Get
         Return m_WebPlanDate
      End Get
   End Property
   Public ReadOnly Property ChildNodes As List(Of fmsNode)
      Get
         Return m_ChildNodes
      End Get
   End Property
#End Region

#Region "Constructor"
   ''' <summary>
   ''' The constructor only copies the given values into the fields. ChildNodes starts empty and
   ''' must be filled afterwards.
   ''' </summary>
   Public Sub New(ByVal Id As Int32, ByVal PId As Int32, ByVal Name As String, ByVal Tooltip As String, ByVal NameSort As String, ByVal RKVkey As String, ByVal ClassId As String, ByVal dwfName As String, ByVal hasWebPlan As Boolean, ByVal webPlanDate As Date?)
      m_ID = Id
      m_PID = PId
      m_Name = Name
      m_Tooltip = Tooltip
      m_NameSort = NameSort
      m_RKVKey = RKVkey
      m_ClassId = ClassId
      m_DWFName = dwfName
      m_HasWebplan = hasWebPlan
      m_WebPlanDate = webPlanDate
   End Sub
#End Region

End Class

End Namespace
