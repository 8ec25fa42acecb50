Imports System.Data.SqlClient

Namespace Global.BD
    ''' <summary>
    ''' The program's database helper: opens and closes the connections of its classes. The
    ''' connection string comes from the environment variable BD_CONNECTIONSTRING.
    ''' </summary>
    Public Class ABD
        Public Sub Abrir(ByVal cn As SqlConnection)
            cn.ConnectionString = Environment.GetEnvironmentVariable("BD_CONNECTIONSTRING")
            cn.Open()
        End Sub
        Public Sub Cerrar(ByVal cn As SqlConnection)
            cn.Close()
        End Sub
    End Class
End Namespace
