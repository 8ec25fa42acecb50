' Prints what each job of sentCircuitoVisitas returns for: company circuit day.
Module Program
    Sub Main(args As String())
        ' Expects company, circuit and day in that order as whole numbers; with fewer than three
        ' arguments, or a non-numeric one, it throws before any query runs.
        Dim empresa = CLng(args(0)), circuito = CLng(args(1)), dia = CLng(args(2))
        Dim s As New sentCircuitoVisitas.sentCircuitoVisitas()
        ' Only the first column of each returned row is printed, joined by commas.
        Console.WriteLine("DsRecorrerCodigo: " & String.Join(", ", s.DsRecorrerCodigo(empresa).Rows.Cast(Of Data.DataRow).Select(Function(r) r(0))))
        For Each r As Data.DataRow In s.DsRecorrerDescripcion(circuito, empresa).Rows
            Console.WriteLine("DsRecorrerDescripcion: " & String.Join(" | ", r.ItemArray))
        Next
        Console.WriteLine("ExisteVisitas: " & s.ExisteVisitas(circuito, empresa))
        ' The day argument is used only by this check.
        Console.WriteLine("ExisteDetalleVisitas: " & s.ExisteDetalleVisitas(circuito, dia, empresa))
        For Each r As Data.DataRow In s.CargarVisitas(circuito, empresa).Rows
            Console.WriteLine("CargarVisitas: " & String.Join(" | ", r.ItemArray))
        Next
    End Sub
End Module
