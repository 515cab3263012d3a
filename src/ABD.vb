Imports System.Data.SqlClient

Namespace Global.BD
    ''' <summary>Opens and closes the connections to the database named by the setting BD_CONEXION.</summary>
    Public Class ABD

        ''' <summary>Opens the connection it is handed, or a new one, and returns it.</summary>
        Public Function Abrir(Optional ByVal cnn As SqlConnection = Nothing) As SqlConnection
            If cnn Is Nothing Then cnn = New SqlConnection()
            cnn.ConnectionString = Environment.GetEnvironmentVariable("BD_CONEXION")
            cnn.Open()
            Return cnn
        End Function

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
