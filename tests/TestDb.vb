Imports TORTERIO.XMLStructure
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The database that stubs/start-db.sh starts, opened from the connection setting. Each test
''' names its own areas with Unique, so tests sharing the database do not see each other's rows.
''' </summary>
Public Module TestDb
    Public Function Open() As TORTERIODataSource
        Return New TORTERIODataSource(If(Environment.GetEnvironmentVariable("PM_CONNECTION_STRING"),
                                         "Host=localhost;Username=postgres;Password=postgres;Database=pm_runtime"))
    End Function

    Public Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Runs SQL whose values are @p0, @p1, … in order.</summary>
    Public Function Rows(ByVal ds As TORTERIODataSource, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Return ds.RunQuery(sql, values.Select(Function(v, i) ds.GetNewParameter("@p" & i, v)).ToArray())
    End Function
End Module
