Imports System.Configuration
Imports System.Data.SqlClient

Namespace BD
    Public Class ABD

        Public Sub Abrir(ByVal cn As SqlConnection)
            cn.ConnectionString = ConfigurationManager.ConnectionStrings("BD").ConnectionString
            cn.Open()
        End Sub

        Public Sub Cerrar(ByVal cn As SqlConnection)
            cn.Close()
        End Sub

    End Class
End Namespace
