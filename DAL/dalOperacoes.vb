''' <summary>
''' What the logistics and operations data classes share: the addresses of dispatch orders and
''' pickups (table MoradasLogistica).
''' </summary>
Friend NotInheritable Class dalOperacoes
    Inherits dalBase

    Friend Shared Sub GravarMorada(Dono As Guid, Papel As String, umaMorada As clsMorada)
        ' The old row for this owner and role is always deleted first, so passing Nothing just
        ' removes it, and at most one row per owner and role is left.
        Executar("DELETE FROM MoradasLogistica WHERE Dono = @Dono AND Papel = @Papel", "Dono", Dono, "Papel", Papel)
        If umaMorada Is Nothing Then Return
        Executar("INSERT INTO MoradasLogistica (Dono, Papel, Nome, Contacto, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Telefone, Email) " &
                 "VALUES (@Dono, @Papel, @Nome, @Contacto, @Morada1, @Morada2, @CodigoPostal, @Cidade, @Pais, @Estado, @Telefone, @Email)", "Dono", Dono, "Papel", Papel, umaMorada)
    End Sub

    Friend Shared Function Morada(Dono As Guid, Papel As String) As clsMorada
        ' The owner and role pair selects the one address that GravarMorada keeps for them.
        Return FichaDe(Of clsMorada)("SELECT * FROM MoradasLogistica WHERE Dono = @Dono AND Papel = @Papel", "Dono", Dono, "Papel", Papel)
    End Function

End Class
