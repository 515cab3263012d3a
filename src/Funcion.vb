Imports System.Data.SqlClient

Namespace Global.Funcion
    Public Class Funcion

        ''' <summary>The greatest value of a column of a table, 0 when the table is empty, locked until the transaction of cms ends.</summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String, ByVal cms As SqlCommand) As Long
            cms.CommandText = "SELECT COALESCE(MAX(" & campo & "), 0) FROM " & tabla & " WITH (UPDLOCK, HOLDLOCK)"
            Return CLng(cms.ExecuteScalar())
        End Function
    End Class
End Namespace
