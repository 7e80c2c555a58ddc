''' <summary>
''' Keeps the program settings as name and value rows in Configuracao and maps them to and from the
''' properties of clsParametros by reflection. Saving the parameter set upserts one row per property
''' inside one transaction. Reading it builds a new clsParametros and assigns each row whose name
''' matches a property, after converting the stored value to that property's type. The other methods
''' handle single rows directly.
''' </summary>
Public Class dalConfiguracao
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalConfiguracao

    Public Shared Function GetInstance() As dalConfiguracao
        Return Instancia
    End Function

    ''' <summary>Stores each property of the parameter set as the configuration row of that name.</summary>
    Public Sub Inserir(Parametros As clsParametros)
        EmTransacao(Sub()
                        For Each p In GetType(clsParametros).GetProperties()
                            ' ON CONFLICT(Propriedade) needs a uniqueness constraint on
                            ' Propriedade in SQLite. With it, an existing row gets the new value
                            ' instead of a duplicate.
                            Executar("INSERT INTO Configuracao (Propriedade, Valor) VALUES (@Propriedade, @Valor) ON CONFLICT(Propriedade) DO UPDATE SET Valor = @Valor",
                                     "Propriedade", p.Name, "Valor", p.GetValue(Parametros))
                        Next
                    End Sub)
    End Sub

    Public Sub Inserir(umConfiguracao As clsConfiguracao)
        ' Unlike the other overload, this is a plain insert, so a name that already exists is not
        ' overwritten.
        Executar("INSERT INTO Configuracao (Propriedade, Valor) VALUES (@Propriedade, @Valor)", umConfiguracao)
    End Sub

    Public Sub Eliminar(Propriedade As String)
        Executar("DELETE FROM Configuracao WHERE Propriedade = @Propriedade", "Propriedade", Propriedade)
    End Sub

    Public Sub Alterar(umConfiguracao As clsConfiguracao)
        Executar("UPDATE Configuracao SET Valor = @Valor WHERE Propriedade = @Propriedade", umConfiguracao)
    End Sub

    Public Function Lista() As List(Of clsConfiguracao)
        Return ListaDe(Of clsConfiguracao)("SELECT * FROM Configuracao ORDER BY Propriedade")
    End Function

    ''' <summary>The parameter set: each property takes the value of the configuration row of its name.</summary>
    Public Function Parametros() As clsParametros
        Dim umParametros As New clsParametros
        For Each c In Lista()
            ' Rows whose name matches no property are skipped, and properties with no row keep the
            ' value New gave them.
            Dim p = GetType(clsParametros).GetProperty(c.Propriedade)
            If p IsNot Nothing Then p.SetValue(umParametros, Converter(c.Valor, p.PropertyType))
        Next
        Return umParametros
    End Function

    Public Function Ficha(Propriedade As String) As clsConfiguracao
        Return FichaDe(Of clsConfiguracao)("SELECT * FROM Configuracao WHERE Propriedade = @Propriedade", "Propriedade", Propriedade)
    End Function

End Class
