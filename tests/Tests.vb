Imports Xunit

Public Class Tests
    ''' <summary>
    ''' Runs once before any test: it points ABD's connection string at the stub server and starts
    ''' that server with schema.sql and data.sql, so every test reads the same seeded data.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("BD_CONNECTIONSTRING", "Server=127.0.0.1;User ID=any;Password=any")
        SqlServer.Serve({"schema.sql", "data.sql"})
    End Sub

    Private s As New sentCircuitoVisitas.sentCircuitoVisitas()

    Private Shared Function Column(t As DataTable, name As String) As Object()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub DsRecorrerCodigo_ListsOnlyTheCompanysCodesInNumberOrder()
        ' The expected order 11, 10, 12 is not ascending by code, so the rows are ordered by
        ' another column.
        Assert.Equal(New Object() {11L, 10L, 12L}, Column(s.DsRecorrerCodigo(1), "CODCIRCUITO"))
    End Sub

    <Fact>
    Public Sub SecondCallReplacesTheRowsOfTheSameTable()
        Dim first = s.DsRecorrerCodigo(1)
        ' Each call returns the same DataTable with its rows replaced, so an earlier result
        ' changes: after the company-2 call it holds only code 20.
        Assert.Same(first, s.DsRecorrerCodigo(2))
        Assert.Equal(New Object() {20L}, Column(first, "CODCIRCUITO"))
        Dim visitas = s.CargarVisitas(10, 1)
        Assert.Same(visitas, s.CargarVisitas(20, 1))
        Assert.Empty(visitas.Rows)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_GivesTrimmedNumberAndDescription()
        Dim t = s.DsRecorrerDescripcion(10, 1)
        Assert.Equal(New Object() {"2"}, Column(t, "NUMCIRCUITO"))
        Assert.Equal(New Object() {"Centro"}, Column(t, "DESCIRCUITO"))
        ' Circuit 10 has no description row under company 2.
        Assert.Empty(s.DsRecorrerDescripcion(10, 2).Rows)
    End Sub

    <Fact>
    Public Sub ExisteVisitas_TellsWhetherTheCircuitHasVisits()
        Assert.True(s.ExisteVisitas(10, 1))
        ' Circuit 12 is listed for company 1 but has no visits.
        Assert.False(s.ExisteVisitas(12, 1))
    End Sub

    <Fact>
    Public Sub ExisteDetalleVisitas_IsNarrowedToTheDay()
        Assert.True(s.ExisteDetalleVisitas(10, 1, 1))
        Assert.False(s.ExisteDetalleVisitas(10, 2, 1))
    End Sub

    <Fact>
    Public Sub CargarVisitas_DropsVisitsWithoutDayAndTrimsTheDay()
        Dim t = s.CargarVisitas(10, 1)
        ' CODDIAS comes back as a Long, but NUMDIAS comes back as the string "1".
        Assert.Equal(New Object() {1L}, Column(t, "CODDIAS"))
        Assert.Equal(New Object() {"1"}, Column(t, "NUMDIAS"))
        Assert.Equal(New Object() {"Lunes"}, Column(t, "DESDIAS"))
    End Sub
End Class
