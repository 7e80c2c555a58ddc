''' <summary>
''' Keeps fuel surcharge rates in sets. Each set is identified by a date row in
''' TaxasCombustivelDatas, which also holds the reference diesel price, and has one rate per service
''' in TaxasCombustivel. Reads pick a set through one of two subqueries, the latest set or the one
''' in force at a given date, and ComReferencia joins the date row with its rates. Inserir and
''' Eliminar change a set's rates and its date row together in one transaction.
''' </summary>
Public Class TaxasCombustivel
    Inherits dalBase

    Private Shared ReadOnly Instancia As New TaxasCombustivel

    Public Shared Function GetInstance() As TaxasCombustivel
        Return Instancia
    End Function

    Private Const Ultima = "(SELECT MAX(Data) FROM TaxasCombustivelDatas)"
    ''' <summary>
    ''' With sets dated day 1 and day 10, a Data on day 5 picks day 1's set; a Data before every set
    ''' gives NULL, so no rates and no reference come back.
    ''' </summary>
    Private Const EmVigor = "(SELECT MAX(Data) FROM TaxasCombustivelDatas WHERE Data <= @Data)"

    Public Function Lista() As List(Of TaxaCombustivel)
        Return ListaDe(Of TaxaCombustivel)("SELECT * FROM TaxasCombustivel ORDER BY Data, Servico")
    End Function

    Private Shared Function Taxas(Conjunto As String, ParamArray args As Object()) As List(Of TaxaCombustivel)
        ' Conjunto is pasted into the SQL as a subquery, and args are passed on so that its @Data,
        ' if any, gets bound.
        Return ListaDe(Of TaxaCombustivel)("SELECT * FROM TaxasCombustivel WHERE Data = " & Conjunto & " ORDER BY Servico", args)
    End Function

    Public Function getUltimasTaxasCombustivelData() As List(Of TaxaCombustivel)
        Return Taxas(Ultima)
    End Function

    ''' <summary>The set in force at Data: the latest one dated on or before it.</summary>
    Public Function getTaxasCombustivelData(Data As Date) As List(Of TaxaCombustivel)
        Return Taxas(EmVigor, "Data", Data)
    End Function

    Public Function getTaxasCombustivelDatas() As List(Of TaxaCombustivelData)
        Return ListaDe(Of TaxaCombustivelData)("SELECT Data FROM TaxasCombustivelDatas ORDER BY Data DESC")
    End Function

    Public Sub Eliminar(Data As Date, Operador As String)
        EmTransacao(Sub()
                        Executar("DELETE FROM TaxasCombustivel WHERE Data = @Data", "Data", Data)
                        Executar("DELETE FROM TaxasCombustivelDatas WHERE Data = @Data", "Data", Data)
                        Logs.Registar(Operador, $"Eliminou as taxas de combustível de {Data:yyyy-MM-dd}")
                    End Sub)
    End Sub

    ''' <summary>Stores the set of rates dated Data, replacing any set of that date.</summary>
    Public Sub Inserir(Data As Date, Taxas As List(Of TaxaCombustivel), Operador As String, ValorGasoleoReferencia As Decimal)
        EmTransacao(Sub()
                        ' Deleting first makes the new list replace the old one outright, so
                        ' services left out of it lose their rate.
                        Executar("DELETE FROM TaxasCombustivel WHERE Data = @Data", "Data", Data)
                        Executar("INSERT OR REPLACE INTO TaxasCombustivelDatas (Data, ValorGasoleoReferencia, Operador) VALUES (@Data, @Valor, @Operador)",
                                 "Data", Data, "Valor", ValorGasoleoReferencia, "Operador", Operador)
                        For Each t In Taxas
                            ' The named Data is matched before any property of t, so every rate
                            ' takes the set's date; Servico and Taxa come from t.
                            Executar("INSERT INTO TaxasCombustivel (Data, Servico, Taxa) VALUES (@Data, @Servico, @Taxa)", "Data", Data, t)
                        Next
                        Logs.Registar(Operador, $"Inseriu as taxas de combustível de {Data:yyyy-MM-dd}")
                    End Sub)
    End Sub

    Private Shared Function ComReferencia(Conjunto As String, ParamArray args As Object()) As TaxasCombustivelGasoleoReferencia
        Dim ficha = FichaDe(Of TaxasCombustivelGasoleoReferencia)("SELECT Data, ValorGasoleoReferencia FROM TaxasCombustivelDatas WHERE Data = " & Conjunto, args)
        ' The rates are read with the same subquery and arguments, so they belong to the same set
        ' as the reference price.
        If ficha IsNot Nothing Then ficha.Taxas = Taxas(Conjunto, args)
        Return ficha
    End Function

    Public Function getTaxasCombustiveleReferenciaGasoleoData(Data As Date) As TaxasCombustivelGasoleoReferencia
        Return ComReferencia(EmVigor, "Data", Data)
    End Function

    Public Function getUltimasTaxasCombustiveleReferenciaGasoleoData() As TaxasCombustivelGasoleoReferencia
        Return ComReferencia(Ultima)
    End Function

End Class
