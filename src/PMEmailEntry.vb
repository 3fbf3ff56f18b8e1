' Wraps one stored mail row for data binding. ID reads and writes the row's ID column directly,
' and LoadParams uses that id to fetch the mail's parameter table through PMClient into Params.
' Only OriginDataRow and Params raise PropertyChanged.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

Public Class PMEmailEntry
    Implements System.ComponentModel.INotifyPropertyChanged

    Private m_OriginDataRow As DataRow
    Private m_Params As DataTable

    Public Property OriginDataRow As DataRow
        Get
            Return Me.m_OriginDataRow
        End Get
        Set(ByVal value As DataRow)
            Me.m_OriginDataRow = value
            OnPropertyChanged("OriginDataRow")
        End Set
    End Property

    Public Sub New(ByVal row As DataRow)
        Me.OriginDataRow = row
    End Sub

#Region "Properties"
    Public Property ID As Integer
        Get
            ' The column is cast directly, so a DBNull ID raises an InvalidCastException.
            Return CType(Me.m_OriginDataRow("ID"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.m_OriginDataRow("ID") = value
        End Set
    End Property

    Public Property Params As DataTable
        Get
            Return Me.m_Params
        End Get
        Set(value As DataTable)
            Me.m_Params = value
            OnPropertyChanged("Params")
        End Set
    End Property
#End Region

#Region "Load Data"
    ''' <summary>
    ''' Params stays Nothing until this runs; each call replaces the whole table and notifies bound
    ''' views.
    ''' </summary>
    Public Sub LoadParams(ByVal ds As TORTERIODataSource)
        Me.Params = PMClient.GetMailParams(ds, ID)
    End Sub
#End Region

#Region "INotifyPropertyChanged Members"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
