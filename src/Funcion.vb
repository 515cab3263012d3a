Imports System.Data.SqlClient

Namespace Global.Funcion
    Public Class Funcion

        ''' <summary>The greatest value of a column of a table, 0 when the table is empty.</summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Dim ser As New BD.ABD()
            Dim cnn As SqlConnection = ser.Abrir()
            Try
                Return CLng(New SqlCommand("SELECT COALESCE(MAX(" & campo & "), 0) FROM " & tabla, cnn).ExecuteScalar())
            Finally
                ser.Cerrar(cnn)
            End Try
        End Function
    End Class
End Namespace
