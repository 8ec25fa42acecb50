' Reads a company's circuits and their visit days from SQL Server, returning either DataTables or
' yes/no answers. Each query method opens the shared connection through the database helper,
' builds SQL by concatenating its numeric arguments, and closes the connection in a Finally block.
' The connection, command, adapter, reader and SQL string are instance fields reused by every
' call, so one instance must not run two queries at the same time. Each table-returning method
' refills its own field table, so repeated calls hand back the same object with new rows.
Imports System.Data.SqlClient
Imports System.Management
Imports BD.ABD


Public Class sentCircuitoVisitas
    Private funcion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    Private ser As New BD.ABD
    Private sqlc As SqlConnection
    Private cmd As SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub
    ''' <summary>
    ''' Walks every WMI network adapter configuration and returns the first MacAddress that is not
    ''' Nothing. Adapters without an address are skipped, and the result is an empty string if none
    ''' has one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String

        Const WMI_CLASS As String = "Win32_NetworkAdapterConfiguration"
        Const WMI_PROPERTY As String = "MacAddress"

        Dim objClass As System.Management.ManagementClass
        objClass = New System.Management.ManagementClass(WMI_CLASS)

        Dim colData As System.Management.ManagementObjectCollection
        colData = objClass.GetInstances()

        For Each objItem As System.Management.ManagementObject In colData

            Dim strMac As String
            strMac = CType(objItem(WMI_PROPERTY), String)

            If strMac IsNot Nothing Then
                Return strMac
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Returns the same table object on every call. Its rows are cleared first, so an earlier
    ''' result held by the caller is replaced.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal CodEmpresa As Long) As DataTable
        ' Rows are cleared before the connection is opened, so if opening fails the caller's
        ' earlier table is already empty.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The Long argument concatenates as digits only. The rows are ordered by NUMCIRCUITO even
        ' though only CODCIRCUITO is returned.
        sql = "SELECT CODCIRCUITO FROM CIRCUITO WHERE CODEMPRESA = " & CodEmpresa & " ORDER BY NUMCIRCUITO "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            ' This assigns the class-level adapter field declared further down; a field's position
            ' in the class does not limit where it can be used.
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch error1 As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    Public Function DsRecorrerDescripcion(ByVal codbusqueda As Long, ByVal empcodigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' RTRIM removes the trailing spaces that fixed-width character columns keep. Both the
        ' circuit code and the company must match for a row to be returned.
        sql = " SELECT  C.CODCIRCUITO  AS CODCIRCUITO, RTRIM(C.NUMCIRCUITO) AS NUMCIRCUITO, RTRIM(C.DESCIRCUITO)AS DESCIRCUITO " & _
                " FROM  CIRCUITO C  " & _
                " WHERE C.CODCIRCUITO = " & codbusqueda & _
                " AND C.CODEMPRESA = " & empcodigo & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch error1 As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private ds As DataSet
    Private dt As New DataTable("RESULTADO")
    ''' <summary>
    ''' The query always yields one row, holding 'False' for a count of zero or 'True' otherwise.
    ''' </summary>
    Public Function ExisteVisitas(ByVal CodCircuito As Long, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        ' COUNT(*) is never negative, so "<= 0" behaves as "= 0". Both subqueries are identical,
        ' which means the CASE always yields 'False' or 'True' and never NULL.
        sql = "select case when (SELECT count(*) as cantidad FROM CIRCUITOVISITAS where codempresa = " & CodEmpresa & " and codcircuito = " & CodCircuito & ") <= 0 " & _
                                " then 'False' when " & _
                                "(SELECT count(*) as cantidad FROM CIRCUITOVISITAS where codempresa = " & CodEmpresa & " and codcircuito = " & CodCircuito & ") > 0 " & _
                                " then 'True' end as Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' The Return runs the inner Finally first, which closes the reader, and then the
                ' outer Finally, which closes the connection. Only after both does the value reach
                ' the caller.
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Throw
            Finally
                ' The reader is closed before the outer Finally closes the connection, because an
                ' open reader keeps the connection busy.
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    Public Function ExisteDetalleVisitas(ByVal CodCircuito As Long, ByVal CodDias As Long, ByVal CodEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        ' This works like ExisteVisitas but is narrowed to one day code. For example, three visits
        ' with CODDIAS = 2 give a count of 3, which is greater than 0, so the result is 'True'.
        sql = "SELECT CASE WHEN " & _
              "(SELECT COUNT(*) AS CANTIDAD FROM CIRCUITOVISITAS WHERE CODEMPRESA = " & CodEmpresa & " AND CODDIAS = " & CodDias & " AND CODCIRCUITO = " & CodCircuito & ") <= 0 " & _
              " THEN 'False' WHEN " & _
              "(SELECT COUNT(*) AS CANTIDAD FROM CIRCUITOVISITAS WHERE CODEMPRESA = " & CodEmpresa & " AND CODDIAS = " & CodDias & " AND CODCIRCUITO = " & CodCircuito & ") > 0 " & _
              " THEN 'True' END AS Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Throw
            Finally
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    Public Function CargarVisitas(ByVal codCircuito As Long, ByVal empcodigo As Long) As DataTable
        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The INNER JOIN drops any visit whose CODDIAS has no matching row in CIRCUITODIAS, so the
        ' result can contain fewer rows than CIRCUITOVISITAS holds for that circuit.
        sql = " SELECT V.CODCIRCUITO AS CODCIRCUITO, V.CODDIAS AS CODDIAS, RTRIM(D.NUMDIAS) AS NUMDIAS,  RTRIM(D.DESDIAS) AS DESDIAS  " & _
                " FROM CIRCUITOVISITAS V INNER JOIN CIRCUITODIAS D ON V.CODDIAS = D.CODDIAS " & _
                " WHERE V.CODCIRCUITO = " & codCircuito & _
                " AND V.CODEMPRESA = " & empcodigo & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch error1 As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function
End Class
