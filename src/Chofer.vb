' Writes and reads rows of the Choferes table through the BD.ABD helper, which opens and closes
' the connections. Insertar, Modificar and Eliminar each open their own connection, run one
' command inside a named ReadCommitted transaction and commit. They return True on success; on any
' exception they roll back and return False, and they always close the connection in Finally. The
' two read methods reuse one command, one connection and two DataTables built in the constructor,
' and refill them on every call.
Imports System.Data.SqlClient
Imports BD
Imports System.Data
Public Class Chofer

    Dim sql As String
    Dim ser As BD.ABD = New BD.ABD()
    Dim sentFuncion As Funcion.Funcion = New Funcion.Funcion()
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim CodChofer As Long
    Dim sqlc As SqlConnection
    Dim dtCodigo, dtDescripcion As DataTable

    Public Function Insertar(ByVal NUMChofer As String, ByVal DESChofer As String, ByVal CodUSU As Long, ByVal CodEmpresa As Long, ByVal NumCedula As String) As Boolean
        cnn = ser.Abrir()
        Dim cms As SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarChofer")
        cms.Connection = cnn
        cms.Transaction = myTrans


        Try
            ' The new code is the table maximum plus one, read on the transaction's own command
            ' before the insert; for example, a maximum of 41 gives 42.
            CodChofer = sentFuncion.Maximo("codChofer", "Choferes", cms) + 1
            sql = ""
            sql = "INSERT INTO Choferes (CODChofer, CodUsuario, CodEmpresa, NumChofer, DesChofer, FecGra, NUMCEDULA) VALUES ( " & CodChofer & ",  " & CodUSU & ", " & CodEmpresa & ", @NumChofer, @DesChofer, GETDATE(), @NumCedula)"
            cms.CommandText = sql
            ' If(..., String.Empty) stores a Nothing argument as an empty string rather than
            ' passing a null reference to AddWithValue.
            cms.Parameters.AddWithValue("@NumChofer", If(NUMChofer, String.Empty))
            cms.Parameters.AddWithValue("@DesChofer", If(DESChofer, String.Empty))
            cms.Parameters.AddWithValue("@NumCedula", If(NumCedula, String.Empty))
            cms.ExecuteNonQuery()
            myTrans.Commit()
            Insertar = True
        Catch ex As Exception
            Try
                ' The rollback uses the same name given to BeginTransaction; a SqlException raised
                ' by the rollback itself is caught here and not rethrown.
                myTrans.Rollback("InsertarChofer")
            Catch ex1 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Insertar = False
                End If
            End Try
            ' The result is False whether or not the rollback succeeded.
            Insertar = False

        Finally
            Call ser.Cerrar(cnn)
        End Try

    End Function

    Public Function Eliminar(ByVal codChofer As Long) As Boolean
        cnn = ser.Abrir()
        Dim cms As SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarChofer")
        cms.Connection = cnn
        cms.Transaction = myTrans
        Try
            sql = ""
            ' The code is concatenated as a number; a code that matches no row still commits and
            ' returns True.
            sql = "DELETE FROM Choferes WHERE codChofer = " & codChofer & ""
            cms.CommandText = sql
            cms.ExecuteNonQuery()
            myTrans.Commit()
            Eliminar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarChofer")
            Catch ex1 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Eliminar = False
                End If
            End Try
            Eliminar = False
        Finally
            Call ser.Cerrar(cnn)
        End Try
    End Function

    Public Function Modificar(ByVal NUMChofer As String, ByVal DESChofer As String, ByVal CodUSU As Long, ByVal Codigo_De_Empresa As Long, ByVal NumCedula As String) As Boolean
        cnn = ser.Abrir()
        Dim cms As SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarChofer")
        cms.Connection = cnn
        cms.Transaction = myTrans
        Try
            sql = ""
            ' Rows are matched by driver number and company rather than by code, so every row with
            ' that number in the company is updated and CodChofer never changes.
            sql = "UPDATE Choferes SET DESCHOFER = @DesChofer, CODUSUARIO = " & CodUSU & ", FECGRA = GETDATE (), " & _
            "NUMCEDULA = @NumCedula" & _
             "  WHERE NUMCHOFER = @NumChofer and CodEmpresa = " & Codigo_De_Empresa & " "
            cms.CommandText = sql
            cms.Parameters.AddWithValue("@DesChofer", If(DESChofer, String.Empty))
            cms.Parameters.AddWithValue("@NumCedula", If(NumCedula, String.Empty))
            cms.Parameters.AddWithValue("@NumChofer", If(NUMChofer, String.Empty))
            cms.ExecuteNonQuery()
            myTrans.Commit()
            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarChofer")
            Catch ex1 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Modificar = False
                End If
            End Try
            Modificar = False
        Finally
            Call ser.Cerrar(cnn)
        End Try
    End Function

    Public Function DsRecorrerCodigo(ByVal Codigo_De_Empresa As Long) As DataTable
        ' Clearing the shared table also empties any table a caller got from an earlier call,
        ' since the same instance is returned each time.
        dtCodigo.Rows.Clear()

        Call ser.Abrir(sqlc)
        ' Codes come back ordered by driver number, not by code.
        sql = "" : sql = "SELECT codChofer FROM Choferes WHERE CodEmpresa = " & Codigo_De_Empresa & " ORDER BY NumChofer"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' Fill creates the columns on the first call. Errors are swallowed, so a failed query
            ' returns the cleared, empty table.
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            Call ser.Cerrar(sqlc)
        End Try
        Return (dtCodigo)
    End Function

    Public Function DsRecorrerDescripcion(ByVal Codigo_De_Chofer As Long, ByVal CODEMPRESA As Long) As DataTable
        dtDescripcion.Rows.Clear()

        Call ser.Abrir(sqlc)
        ' RTRIM strips trailing padding from each text column.
        sql = "" : sql = "SELECT RTRIM(C.NUMCHOFER) AS NUMCHOFER, RTRIM(C.DESCHOFER) AS DESCHOFER, RTRIM(C.NUMCEDULA) AS NUMCEDULA " & _
                         " FROM CHOFERES C WHERE  C.CODCHOFER = " & Codigo_De_Chofer & " "
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' A code with no matching row yields an empty table rather than an error.
            da.Fill(dtDescripcion)
        Catch ex As Exception
        Finally
            Call ser.Cerrar(sqlc)
        End Try
        Return (dtDescripcion)
    End Function


    ''' <summary>
    ''' The tables, command and connection created here live for the whole instance and are reused
    ''' by both read methods; the connection is handed to ser.Abrir to be opened on each call.
    ''' </summary>
    Public Sub New()
        ser = New BD.ABD()
        dtCodigo = New DataTable("CODIGO")
        dtDescripcion = New DataTable("DESCRIPCION")
        cmd = New SqlClient.SqlCommand
        sqlc = New SqlClient.SqlConnection
    End Sub
End Class
