Imports System.Data

' Registers, lists, changes and deletes drivers of company 1, printing what each call gives back.
Module Program
    ReadOnly chofer As New SentChoferes.Chofer()

    Sub Main()
        Console.WriteLine("Insertar 10: " & chofer.Insertar("10", "Ana Paz", 1, 1, "4123456"))
        Console.WriteLine("Insertar 20: " & chofer.Insertar("20", "Luis Sosa", 1, 1, "3987654"))
        Listar()
        Console.WriteLine("Modificar 10: " & chofer.Modificar("10", "Ana Paz Rey", 1, 1, "4123456"))
        ' Rows(1) is the second row DsRecorrerCodigo lists for company 1, so this deletes that
        ' driver; it throws if fewer than two rows come back.
        Dim codigo = chofer.DsRecorrerCodigo(1).Rows(1)(0)
        Console.WriteLine("Eliminar " & codigo & ": " & chofer.Eliminar(codigo))
        Listar()
    End Sub

    Sub Listar()
        For Each fila As DataRow In chofer.DsRecorrerCodigo(1).Rows
            ' Prints each key, then every column of the first row read for that key, joined by
            ' bars.
            Console.WriteLine(fila(0) & ": " & String.Join(" | ", chofer.DsRecorrerDescripcion(fila(0), 1).Rows(0).ItemArray))
        Next
    End Sub
End Module
