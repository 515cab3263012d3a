Imports System.Data
Imports Xunit

' The tests share one database: each uses companies of its own.
Public Class ChoferTests
    ReadOnly chofer As New SentChoferes.Chofer()

    ''' <summary>
    ''' The company's keys, in the order DsRecorrerCodigo lists them, read from each row's first
    ''' column.
    ''' </summary>
    Function Codigos(empresa As Long) As Long()
        Return chofer.DsRecorrerCodigo(empresa).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray()
    End Function

    Function Descripcion(empresa As Long) As Object()
        ' Reads the first listed key's row; callers compare its whole ItemArray, so it must hold
        ' exactly three values.
        Return chofer.DsRecorrerDescripcion(Codigos(empresa)(0), empresa).Rows(0).ItemArray
    End Function

    <Fact>
    Sub DsRecorrerCodigoListsTheCompanysKeysInNumberOrder()
        chofer.Insertar("B", "Ana", 1, 201, "1")
        chofer.Insertar("A", "Luis", 1, 201, "2")
        chofer.Insertar("C", "Eva", 1, 202, "3")
        ' The test relies on the three inserts taking consecutive keys: if C got 53, B got 51 and
        ' A got 52, and the expected list is {52, 51}, the keys ordered by the first argument.
        Dim b = Codigos(202)(0) - 2
        Assert.Equal({b + 1, b}, Codigos(201))
    End Sub

    <Fact>
    Sub InsertarStoresTheDriverAndDsRecorrerDescripcionReadsItTrimmed()
        ' Trailing spaces in each text argument must be gone when read back.
        Assert.True(chofer.Insertar("9  ", "Ana Paz  ", 1, 301, "123 "))
        Assert.Equal({"9", "Ana Paz", "123"}, Descripcion(301))
    End Sub

    <Fact>
    Sub ModificarChangesTheNumberInThatCompanyAlone()
        chofer.Insertar("5", "Ana", 1, 401, "1")
        chofer.Insertar("5", "Eva", 1, 402, "2")
        ' Changing number 5 in company 401 must leave company 402's driver with the same number
        ' untouched.
        Assert.True(chofer.Modificar("5", "Luis", 2, 401, "9"))
        Assert.Equal({"5", "Luis", "9"}, Descripcion(401))
        Assert.Equal({"5", "Eva", "2"}, Descripcion(402))
    End Sub

    <Fact>
    Sub Eliminar()
        chofer.Insertar("1", "Ana", 1, 501, "1")
        Assert.True(chofer.Eliminar(Codigos(501)(0)))
        Assert.Empty(Codigos(501))
    End Sub

    <Fact>
    Sub InsertarTakesTheGreatestKeyPlusOneStoresNothingAsEmptyAndFailsWithNoRowLeft()
        chofer.Insertar("1", "Ana", 1, 601, "1")
        Assert.True(chofer.Insertar("1", Nothing, 1, 602, Nothing))
        ' Keys continue from the greatest in the table, whatever the company.
        Assert.Equal(Codigos(601)(0) + 1, Codigos(602)(0))
        Assert.Equal({"1", "", ""}, Descripcion(602))
        ' A second driver numbered 1 in company 602 must be refused, and Assert.Single checks that
        ' the failed call left no row behind.
        Assert.False(chofer.Insertar("1", "Eva", 1, 602, "2"))
        Assert.Single(Codigos(602))
    End Sub

    <Fact>
    Sub InsertarRunAtOnceTakeDistinctKeys()
        For i = 1 To 10
            ' Each pass runs 8 inserts at once on separate Chofer objects for company 701, and
            ' none may return False; with i = 3 the numbers are 30 to 37.
            Assert.DoesNotContain(False, Enumerable.Range(i * 10, 8).AsParallel().WithDegreeOfParallelism(8).Select(Function(n) New SentChoferes.Chofer().Insertar(n, "Ana", 1, 701, "1")))
        Next
    End Sub
End Class
