' Holds one workflow event as a serializable value object. FromRow fills it from a data row, and
' LoadMails can add its mails. Only the Mails setter raises PropertyChanged; the other properties
' are plain fields. The mail list and the event's subscribers are excluded from serialization, so
' a deserialized event carries no mails until LoadMails runs again.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
<Serializable()>
Public Class PMEvent
	Implements System.ComponentModel.INotifyPropertyChanged

       Private _ID As Integer
       Private _Bereich As String
       Private _SubBereich As String
       Private _EventSenderId As String
       Private _EventSenderId2 As String
       Private _EventId As String
       Private _WFId As Guid
       Private _StatusNum As WorkflowStates
       Private _IsInCriticalSection As CriticalSections
       Private _Param As String
       Private _ParamType As String
       Private _CRDat As Date
       Private _CRUid As Integer
       Private _CHDat As Date
       Private _CHUid As Integer
       ''' <summary>
       ''' Nothing until LoadMails is called, and again after deserialization.
       ''' </summary>
       <NonSerialized()>
       Private m_Mails As IEnumerable(Of PMEmailEntry)


	''' <summary>
	''' Leaves every field at its default; FromRow is what fills an event from stored data.
	''' </summary>
	Public Sub New()
	End Sub
	Public Property ID As Integer
		Get
			Return Me._ID
		End Get
		Set(ByVal value As Integer)
			Me._ID = value
		End Set
	End Property

	Public Property Bereich As String
		Get
			Return Me._Bereich
		End Get
		Set(ByVal value As String)
			Me._Bereich = value
		End Set
	End Property

	Public Property SubBereich As String
		Get
			Return Me._SubBereich
		End Get
		Set(ByVal value As String)
			Me._SubBereich = value
		End Set
	End Property

	Public Property EventSenderId As String
		Get
			Return Me._EventSenderId
		End Get
		Set(ByVal value As String)
			Me._EventSenderId = value
		End Set
	End Property

	Public Property EventSenderId2 As String
		Get
			Return Me._EventSenderId2
		End Get
		Set(ByVal value As String)
			Me._EventSenderId2 = value
		End Set
	End Property

	Public Property EventId As String
		Get
			Return Me._EventId
		End Get
		Set(ByVal value As String)
			Me._EventId = value
		End Set
	End Property

	Public Property WFId As Guid
		Get
			Return Me._WFId
		End Get
		Set(ByVal value As Guid)
			Me._WFId = value
		End Set
	End Property

	Public Property StatusNum As WorkflowStates
		Get
			Return Me._StatusNum
		End Get
		Set(ByVal value As WorkflowStates)
			Me._StatusNum = value
		End Set
	End Property

	Public Property IsInCriticalSection As CriticalSections
		Get
			Return Me._IsInCriticalSection
		End Get
		Set(ByVal value As CriticalSections)
			Me._IsInCriticalSection = value
		End Set
	End Property

	Public Property Param As String
		Get
			Return Me._Param
		End Get
		Set(ByVal value As String)
			Me._Param = value
		End Set
	End Property

	Public Property ParamType As String
		Get
			Return Me._ParamType
		End Get
		Set(ByVal value As String)
			Me._ParamType = value
		End Set
	End Property

	Public Property CRDat As Date
		Get
			Return Me._CRDat
		End Get
		Set(ByVal value As Date)
			Me._CRDat = value
		End Set
	End Property

	Public Property CRUid As Integer
		Get
			Return Me._CRUid
		End Get
		Set(ByVal value As Integer)
			Me._CRUid = value
		End Set
	End Property

	Public Property CHDat As Date
		Get
			Return Me._CHDat
		End Get
		Set(ByVal value As Date)
			Me._CHDat = value
		End Set
	End Property

	Public Property CHUid As Integer
		Get
			Return Me._CHUid
		End Get
		Set(ByVal value As Integer)
			Me._CHUid = value
		End Set
	End Property

       ''' <summary>
       ''' Maps one event row column by column; mails are not loaded here. Columns read with CType
       ''' must not be DBNull or the cast throws. EventSenderId2, Params and ParamType are appended
       ''' to an empty string, which turns DBNull into an empty string. The column Params feeds the
       ''' property Param.
       ''' </summary>
       Public Shared Function FromRow(ByVal dr As DataRow) As PMEvent
		Dim Myself As New PMEvent
		With Myself
			' ID also keys the mail lookup in LoadMails.
			.ID = CType(dr("ID"), Integer)
			.Bereich = CType(dr("Bereich"), String)
			.SubBereich = CType(dr("SubBereich"), String)
			.EventSenderId = CType(dr("EventSenderId"), String)
			.EventSenderId2 = dr("EventSenderId2") & ""
			.EventId = CType(dr("EventId"), String)
			' A null WFId becomes Guid.Empty, and below a null IsInCriticalSection becomes
			' CriticalSections.NonCriticalSection.
			.WFId = If(IsDBNull(dr("WFId")), Guid.Empty, dr("WFId"))
               .StatusNum = CType(dr("StatusNum"), WorkflowStates)
			.IsInCriticalSection = If(IsDBNull(dr("IsInCriticalSection")), CriticalSections.NonCriticalSection, dr("IsInCriticalSection"))
			.Param = dr("Params") & ""
			.ParamType = dr("ParamType") & ""
			.CRDat = CType(dr("CRDat"), Date)
			.CRUid = CType(dr("CRUid"), Integer)
			' CHDat is the change date PMEntry sorts events by to find the latest one.
			.CHDat = CType(dr("CHDat"), Date)
			.CHUid = CType(dr("CHUid"), Integer)

		End With

		Return Myself
	End Function



	Public Property Mails As IEnumerable(Of PMEmailEntry)
		Get
			Return m_Mails
		End Get
		Set(ByVal value As IEnumerable(Of PMEmailEntry))
			m_Mails = value
			OnPropertyChanged("Mails")
		End Set
	End Property

	''' <summary>
	''' Loads the connected mail items.
	''' </summary>
	Public Sub LoadMails(ByVal ds As TORTERIODataSource)
		' ID must already be set, for example through FromRow, since it selects the mails;
		' assigning Mails notifies bound views.
		Dim daten As IEnumerable(Of PMEmailEntry) = PMClient.GetEventMails(ds, Me.ID)
		Me.Mails = daten
	End Sub

#Region "INotifyPropertyChanged Members"
	''' <summary>
	''' Keeps the event's subscribers, such as bound views, out of the serialized data.
	''' </summary>
	<NonSerialized()>
	Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	Private Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
	End Sub
#End Region
End Class
