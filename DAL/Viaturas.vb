''' <summary>
''' Vehicles, their refuellings (ViaturasAbastecimentos) and use in km (ViaturasUso). A record
''' without a date is dated when stored; the courier of a record is its Operador.
''' </summary>
Public Class Viaturas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Viaturas

    Public Shared Function GetInstance() As Viaturas
        Return Instancia
    End Function

    Public Sub Gravar(umaEntidade As Viatura)
        ' A vehicle is keyed by Matricula: saving a known plate overwrites its description, branch
        ' and operational flag.
        Executar("INSERT INTO Viaturas (Matricula, Descricao, Filial, Operacional) VALUES (@Matricula, @Descricao, @Filial, @Operacional) " &
                 "ON CONFLICT (Matricula) DO UPDATE SET Descricao = @Descricao, Filial = @Filial, Operacional = @Operacional", umaEntidade)
    End Sub

    Public Sub Eliminar(Matricula As String)
        Executar("DELETE FROM Viaturas WHERE Matricula = @Matricula", "Matricula", Matricula)
    End Sub

    Public Function Ficha(Matricula As String) As Viatura
        Return FichaDe(Of Viatura)("SELECT * FROM Viaturas WHERE Matricula = @Matricula", "Matricula", Matricula)
    End Function

    Public Function Lista(SoOperacionais As Boolean) As List(Of Viatura)
        ' SoOperacionais is bound as 1 or 0; with False, "@SoOperacionais = 0" holds for every
        ' row, so all vehicles are listed.
        Return ListaDe(Of Viatura)("SELECT * FROM Viaturas WHERE Operacional = 1 OR @SoOperacionais = 0 ORDER BY Matricula", "SoOperacionais", SoOperacionais)
    End Function

    Public Function Lista(Filial As String) As List(Of Viatura)
        Return ListaDe(Of Viatura)("SELECT * FROM Viaturas WHERE Filial = @Filial ORDER BY Matricula", "Filial", Filial)
    End Function

    Public Sub RegistarAbastecimento(registo As Abastecimento)
        ' IFNULL(@Data, @Agora) keeps the record's own date and falls back to the current time
        ' only when Data is Nothing.
        Executar("INSERT INTO ViaturasAbastecimentos (Viatura, Operador, Data, KMs, Valor, Litros, ValorAdBlue, LitrosAdBlue, Posto) " &
                 "VALUES (@Viatura, @Operador, IFNULL(@Data, @Agora), @KMs, @Valor, @Litros, @ValorAdBlue, @LitrosAdBlue, @Posto)", "Agora", Now, registo)
    End Sub

    Public Sub RegistarAbastecimentos(lista As List(Of Abastecimento))
        ' Each refuelling is stored through RegistarAbastecimento inside one transaction, so one
        ' failure leaves none of the list stored.
        EmTransacao(Sub() lista.ForEach(AddressOf RegistarAbastecimento))
    End Sub

    Public Function ListaPostosAbastecimento() As List(Of PostoAbastecimento)
        Return ListaDe(Of PostoAbastecimento)("SELECT * FROM PostosAbastecimento ORDER BY Nome")
    End Function

    Public Sub RegistarUsoViaturas(lista As List(Of RegistoUsoViatura))
        ' Same pattern for use records: one transaction, and a missing Data becomes the current
        ' time.
        EmTransacao(Sub() lista.ForEach(Sub(registo) Executar("INSERT INTO ViaturasUso (Viatura, Operador, Data, KMs) VALUES (@Viatura, @Operador, IFNULL(@Data, @Agora), @KMs)",
                                                              "Agora", Now, registo)))
    End Sub

    Private Const Periodo As String = " = @Chave AND date(Data) BETWEEN date(@DataIncial) AND date(@DataFinal) ORDER BY Data, ID"

    Public Function ListaAbastecimentosViatura(Viatura As String, DataIncial As Date, DataFinal As Date) As List(Of Abastecimento)
        Return ListaDe(Of Abastecimento)("SELECT * FROM ViaturasAbastecimentos WHERE Viatura" & Periodo, "Chave", Viatura, "DataIncial", DataIncial, "DataFinal", DataFinal)
    End Function

    Public Function ListaAbastecimentosViaturasEstafeta(Estafeta As String, DataIncial As Date, DataFinal As Date) As List(Of Abastecimento)
        ' The courier is matched against the record's Operador column.
        Return ListaDe(Of Abastecimento)("SELECT * FROM ViaturasAbastecimentos WHERE Operador" & Periodo, "Chave", Estafeta, "DataIncial", DataIncial, "DataFinal", DataFinal)
    End Function

    Public Function ListaRegistarUsoViatura(Viatura As String, DataIncial As Date, DataFinal As Date) As List(Of RegistoUsoViatura)
        Return ListaDe(Of RegistoUsoViatura)("SELECT * FROM ViaturasUso WHERE Viatura" & Periodo, "Chave", Viatura, "DataIncial", DataIncial, "DataFinal", DataFinal)
    End Function

    Public Function ListaUsoViaturasEstafeta(Estafeta As String, DataIncial As Date, DataFinal As Date) As List(Of RegistoUsoViatura)
        Return ListaDe(Of RegistoUsoViatura)("SELECT * FROM ViaturasUso WHERE Operador" & Periodo, "Chave", Estafeta, "DataIncial", DataIncial, "DataFinal", DataFinal)
    End Function

    Public Function getTiposManutencao() As List(Of String)
        Return Textos("SELECT Tipo FROM ViaturasTiposManutencao ORDER BY Tipo")
    End Function

End Class
