''' <summary>
''' Stores client sign-ups in Registo_Clientes through a shared instance, and the Colunas list feeds
''' both the INSERT and the UPDATE. Convertido marks a sign-up as handled.
''' </summary>
Public Class dalRegisto_Clientes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalRegisto_Clientes

    Public Shared Function GetInstance() As dalRegisto_Clientes
        Return Instancia
    End Function

    ''' <summary>
    ''' A column added here goes into both statements, with a parameter of the same name.
    ''' </summary>
    Private Const Colunas As String = "Nome, NIF, Contacto, Telefone, Email, Morada, Codigo_Postal, Localidade, Pais, Particular"

    ''' <summary>Inserts the sign-up; one without an ID gets a new Guid as its ID.</summary>
    Public Sub Inserir(umRegisto_Cliente As clsRegisto_Clientes)
        If String.IsNullOrEmpty(umRegisto_Cliente.ID) Then umRegisto_Cliente.ID = Guid.NewGuid().ToString()
        ' A sign-up without a date is stamped with the local time.
        If umRegisto_Cliente.Data Is Nothing Then umRegisto_Cliente.Data = Now
        ' Replace turns 'Nome, NIF' into 'Nome, @NIF', and with the leading @ every column gets
        ' its own parameter.
        Executar("INSERT INTO Registo_Clientes (ID, Data, " & Colunas & ") VALUES (@ID, @Data, @" & Colunas.Replace(", ", ", @") & ")", umRegisto_Cliente)
    End Sub

    Public Sub Alterar(umRegisto_Cliente As clsRegisto_Clientes)
        ' Each entry is trimmed, so ' NIF' becomes 'NIF = @NIF'. Convertido is written only here,
        ' not on insert, and ID and Data are never updated.
        Executar("UPDATE Registo_Clientes SET " & String.Join(", ", Colunas.Split(","c).Select(Function(c) c.Trim() & " = @" & c.Trim())) &
                 ", Convertido = @Convertido WHERE ID = @ID", umRegisto_Cliente)
    End Sub

    Public Sub Eliminar(ID As String)
        Executar("DELETE FROM Registo_Clientes WHERE ID = @ID", "ID", ID)
    End Sub

    Public Function Lista() As List(Of clsRegisto_Clientes)
        Return ListaDe(Of clsRegisto_Clientes)("SELECT * FROM Registo_Clientes ORDER BY Data")
    End Function

    Public Function Ficha(ID As String) As clsRegisto_Clientes
        Return FichaDe(Of clsRegisto_Clientes)("SELECT * FROM Registo_Clientes WHERE ID = @ID", "ID", ID)
    End Function

    ''' <summary>Whether any sign-up is still waiting to be converted.</summary>
    Public Function Existe_Registos() As Boolean
        Return Escalar("SELECT 1 FROM Registo_Clientes WHERE Convertido = 0") IsNot Nothing
    End Function

End Class
