' Reads sellers, seller history and overlapping validity periods from SQL Server through one
' shared command and connection that every method reconnects and points at its own query.
' ser.Abrir opens the connection before each query and ser.Cerrar closes it in Finally. The
' DataTable fields are cleared and refilled on each call, so every call returns the same instance
' and a caller's earlier result changes too.
Imports System.Data.SqlClient
Imports System.Management

Public Class HistoricoVendedor

    Private funcion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria

    Private ser As New BD.ABD
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private cmd As New SqlClient.SqlCommand
    Private sqlc As New SqlClient.SqlConnection
    Private myTrans As SqlTransaction
    Private sql As String
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    ''' <summary>
    ''' Asks WMI for IP-enabled network adapters and returns the first non-null MacAddress, or an
    ''' empty string when no adapter reports one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim sqlMAC As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Dim mac As String
        For Each queryObj As ManagementObject In New ManagementObjectSearcher(sqlMAC).Get()
            mac = CStr(queryObj.Item("MacAddress"))
            If mac IsNot Nothing Then

                Return mac

            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Loads the sellers of company codigo into dtCodigo. Any exception is discarded, so a failed
    ''' query returns an empty table.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable

        dtCodigo.Rows.Clear() 'limpiamos antes de actualiza los resultados

        ser.Abrir(sqlc)

        'determinar el origen de los datos
        sql = ""

        sql = "SELECT E.CODVENDEDOR, E.NUMVENDEDOR, LTRIM(DESVENDEDOR) AS VENDEDOR " & vbCrLf _
                & " FROM VENDEDOR E " & vbCrLf _
               & "WHERE E.CODEMPRESA = " & codigo & " "

        Try

            cmd.Connection = sqlc

            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)

            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        DsRecorrerCodigo = dtCodigo

    End Function

    ''' <summary>
    ''' Returns one seller's history joined with its seller type, oldest start date first. Style 103
    ''' renders dates as dd/mm/yyyy, and a missing end date becomes an empty string. The inner join
    ''' leaves out history rows with no matching type.
    ''' </summary>
    Public Function DsRecorrerHistoricoSucursal(ByVal adicional As Integer, ByVal codigo As Long) As DataTable

        dtDescripcion.Rows.Clear() 'limpiamos antes de actualiza los resultados

        ser.Abrir(sqlc)

        sql = "" 'determinar el origen de los datos

        sql = " SELECT H.CODHISTORICO AS CODIGO, " & vbCrLf _
& " CONVERT(VARCHAR(10),H.FECHAVIGENCIADESDE, 103) AS FECHAVIGENCIADESDE, " & vbCrLf _
& " ISNULL(CONVERT(VARCHAR(10), H.FECHAVIGENCIAHASTA, 103), '') AS FECHAVIGENCIAHASTA  " & vbCrLf _
& " ,H.TIPO AS TIPO, ISNULL(RTRIM(S.NUMTIPOVENDEDOR), '') AS NUMTIPOVENDEDOR," & vbCrLf _
& " S.CODTIPOVENDEDOR AS CODTIPOVENDEDOR," _
& "ISNULL(RTRIM(S.DESTIPOVENDEDOR), '') AS DESTIPOVENDEDOR  " & vbCrLf _
& " FROM HISTORICOVENDEDOR H  " & vbCrLf _
& " INNER JOIN TIPOVENDEDOR S ON S.CODTIPOVENDEDOR =H.CODTIPOVENDEDOR  " & vbCrLf _
& " WHERE H.CODVENDEDOR= " & codigo & "  ORDER BY H.FECHAVIGENCIADESDE"

        Try

            cmd.Connection = sqlc

            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)

            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        DsRecorrerHistoricoSucursal = dtDescripcion

    End Function

    Public Function validarfechaingresada(ByVal codigo As Long, ByVal desde As String, ByVal hasta As String, ByVal codempresa As Long) As Boolean

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "VerificarSalarios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = " SELECT FECHAVIGENCIADESDE, FECHAVIGENCIAHASTA " & _
                  " FROM HISTORICOVENDEDOR " & _
                  " WHERE(CODVENDEDOR = " & codigo & ") " & _
                  " AND ((@desde >= FECHAVIGENCIADESDE AND  @hasta <= FECHAVIGENCIAHASTA) " & _
                  " OR(@desde BETWEEN FECHAVIGENCIADESDE AND FECHAVIGENCIAHASTA) /* FECHAINICIO*/ " & _
                  " OR(@hasta BETWEEN FECHAVIGENCIADESDE AND FECHAVIGENCIAHASTA)/* FECHAFIN*/ " & _
                  " OR(FECHAVIGENCIADESDE BETWEEN @desde AND @hasta) " & _
                  " OR(FECHAVIGENCIAHASTA BETWEEN @desde AND @hasta)) " & _
                  " AND CODEMPRESA = " & codempresa & " "

            ' cmd is shared, so parameters from a previous call must be removed before these names
            ' are added again.
            cmd.Parameters.Clear()
            ' Nothing is sent as an empty string instead of failing to bind.
            cmd.Parameters.Add("@desde", SqlDbType.VarChar).Value = If(desde, "")
            cmd.Parameters.Add("@hasta", SqlDbType.VarChar).Value = If(hasta, "")

            cmd.CommandText = sql

            cmd.ExecuteNonQuery()

            dr = cmd.ExecuteReader()

            ' Only whether a row exists matters; no values are read.
            If dr.HasRows Then

                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Runs before either Return in the Try completes, so the connection is closed on every
            ' path.
            ser.Cerrar(sqlc)
        End Try

        ' Reached only after an exception: a failed check is not taken as free of overlaps.
        Return True

    End Function

End Class
