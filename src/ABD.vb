Namespace BD
    ' Acceso a datos del programa: abre y cierra la conexion a la base de datos
    ' que nombra el archivo de configuracion del programa que llama (connectionStrings, "BD").
    Public Class ABD
        Public Function Abrir() As SqlClient.SqlConnection
            Dim cnn As New SqlClient.SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Sub Abrir(ByVal cnn As SqlClient.SqlConnection)
            If cnn.State <> ConnectionState.Open Then cnn.Open()
        End Sub

        Public Sub Cerrar(ByVal cnn As SqlClient.SqlConnection)
            If cnn IsNot Nothing Then cnn.Close()
        End Sub
    End Class
End Namespace
