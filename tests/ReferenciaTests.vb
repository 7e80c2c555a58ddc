Public Class ReferenciaTests
    Inherits BaseDados

    <Fact>
    Public Sub R29_MaintainStaffRoles()
        bllCargos.Inserir(New clsCargos With {.Cargo = "EST", .Descricao = "Estafeta"})
        bllCargos.Inserir(New clsCargos With {.Cargo = "ADM", .Descricao = "Administrativo"})
        Assert.Equal({"ADM", "EST"}, bllCargos.Lista().Select(Function(c) c.Cargo).ToArray())

        bllCargos.Alterar(New clsCargos With {.Cargo = "EST", .Descricao = "Motorista"})
        Assert.Equal("Motorista", bllCargos.Ficha("EST").Descricao)

        bllCargos.Eliminar("ADM")
        Assert.Nothing(bllCargos.Ficha("ADM"))
        Assert.Single(bllCargos.Lista())
    End Sub

End Class
