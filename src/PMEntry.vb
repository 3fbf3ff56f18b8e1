' Presents one Bereich/SubBereich row for data binding, together with the workflow events loaded
' for that pair. LoadEvents fetches the events through PMClient and keeps them ordered by change
' date, newest first. LastEvent and LastState read the first of them, so both are Nothing until
' LoadEvents has run or when no events exist.
Imports System.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

Public Class PMEntry
	Implements INotifyPropertyChanged

	Private m_OriginDataRow As DataRow
	Private m_Events As IOrderedEnumerable(Of PMEvent)

	Public Property Bereich As String
		Get
			' A DBNull column reads as an empty string through ToString.
			Return Me.m_OriginDataRow("Bereich").ToString
		End Get
		Set(ByVal value As String)
			Me.m_OriginDataRow("Bereich") = value
			OnPropertyChanged("Bereich")
		End Set
	End Property

	Public Property SubBereich As String
		Get
			Return Me.m_OriginDataRow("SubBereich").ToString
		End Get
		Set(ByVal value As String)
			Me.m_OriginDataRow("SubBereich") = value
			OnPropertyChanged("SubBereich")
		End Set
	End Property

	Public ReadOnly Property LastEvent As Nullable(Of DateTime)
		Get
			Return Me.GetLastEvent?.CHDat
		End Get
	End Property

	Public ReadOnly Property LastState As String
		Get
			Dim LastEvent = Me.GetLastEvent
			If LastEvent Is Nothing Then
				Return Nothing
			Else
				Return LastEvent.StatusNum.ToString
			End If
		End Get
	End Property


	Public Property OriginDataRow As DataRow
		Get
			Return Me.m_OriginDataRow
		End Get
		Set(ByVal value As DataRow)
			Me.m_OriginDataRow = value
			OnPropertyChanged("OriginDataRow")
		End Set
	End Property

	#Region "Events"    
	Public Property Events As IOrderedEnumerable(Of PMEvent)
		Get
			Return Me.m_Events
		End Get
		Set(ByVal value As IOrderedEnumerable(Of PMEvent))
			Me.m_Events = value
			OnPropertyChanged("Events")
		End Set
	End Property

	Public Sub LoadEvents(ByVal ds As TORTERIODataSource)
		Dim Daten As IEnumerable(Of PMEvent) = PMClient.GetEvents(ds, Me.Bereich, Me.SubBereich)
		' OrderByDescending is deferred, so the sort runs again each time Events is enumerated. It
		' is stable, so events with equal CHDat keep the order from GetEvents.
		Me.Events = Daten.OrderByDescending(Function(evt As PMEvent) evt.CHDat)
	End Sub
	Private Function GetLastEvent() As PMEvent
           Dim Events = Me.Events
           If Events Is Nothing Then
               Return Nothing
           Else
               ' On the descending order this yields the event with the latest CHDat, or Nothing
               ' for an empty list.
               Return Events.FirstOrDefault
           End If
	End Function
	#End Region



	Public Sub New(ByVal row As DataRow)
		Me.OriginDataRow = row
	End Sub

	#Region "INotifyPropertyChanged Members"
	Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	Private Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
	End Sub
	#End Region

End Class
