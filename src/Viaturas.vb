' Static methods for vehicles, refuelling records, vehicle-use records, fuel stations and
' maintenance types. Each method gets the DAL.Viaturas object through GetInstance and passes its
' arguments on to it, holding no state between calls. Most methods forward the call directly. The
' three registration methods first check every record and throw a plain Exception with a
' Portuguese message at the first field that fails. They reach the DAL call only when all checks
' pass.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.Sql
Imports Classes
Imports DAL

Public Class Viaturas

    Public Shared Sub Gravar(umaEntidade As Classes.Viatura)
        DAL.Viaturas.GetInstance().Gravar(umaEntidade)
    End Sub

    Public Shared Sub Eliminar(Matricula As String)
        DAL.Viaturas.GetInstance().Eliminar(Matricula)
    End Sub

    Public Shared Function Ficha(Matricula As String) As Classes.Viatura
        Return DAL.Viaturas.GetInstance().Ficha(Matricula)
    End Function

    ''' <summary>
    ''' With no argument, SoOperacionais defaults to True. A Boolean argument selects this overload
    ''' and a String argument selects the Filial overload, so Lista() and Lista(False) both come
    ''' here.
    ''' </summary>
    Public Shared Function Lista(Optional SoOperacionais As Boolean = True) As List(Of Classes.Viatura)
        Return DAL.Viaturas.GetInstance().Lista(SoOperacionais)
    End Function

    Public Shared Function Lista(Filial As String) As List(Of Classes.Viatura)
        Return DAL.Viaturas.GetInstance().Lista(Filial)
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and stop at the first failure. Operador and Viatura must be
    ''' non-empty, and KMs, Valor, Litros and Posto must be strictly positive, while the AdBlue
    ''' amounts may be zero. For example, Litros 40 with ValorAdBlue 0 passes, but Litros 0 throws.
    ''' </summary>
    Public Shared Sub RegistarAbastecimento(registo As Abastecimento)

        ' This check must come first, because every later check reads a field of registo.
        If registo Is Nothing Then
            Throw New Exception("Registo de abastecimento inválido")
        End If

        If String.IsNullOrEmpty(registo.Operador) Then
            Throw New Exception("Operador do abastecimento inválido")
        End If

        If String.IsNullOrEmpty(registo.Viatura) Then
            Throw New Exception("Viatura do abastecimento inválida")
        End If

        If registo.KMs <= 0 Then
            Throw New Exception("Kms do abastecimento inválidos")
        End If

        If registo.Valor <= 0 Then
            Throw New Exception("Valor do abastecimento inválido")
        End If

        If registo.Litros <= 0 Then
            Throw New Exception("Litros do abastecimento inválido")
        End If

        ' The AdBlue fields use < 0 rather than <= 0, so a refuel with no AdBlue, where both
        ' values are 0, is accepted.
        If registo.ValorAdBlue < 0 Then
            Throw New Exception("Valor AdBlue do abastecimento inválido")
        End If

        If registo.LitrosAdBlue < 0 Then
            Throw New Exception("Litros AdBlue do abastecimento inválido")
        End If

        If registo.Posto <= 0 Then
            Throw New Exception("Posto inválido")
        End If

        DAL.Viaturas.GetInstance().RegistarAbastecimento(registo)

    End Sub

    ''' <summary>
    ''' A Nothing or empty list is rejected. Every record is checked before the single DAL call, so
    ''' one bad entry anywhere rejects the whole batch before anything is passed on. The message
    ''' does not say which entry failed.
    ''' </summary>
    Public Shared Sub RegistarAbastecimentos(lista As List(Of Abastecimento))

        If lista Is Nothing OrElse lista.Count = 0 Then
            Throw New Exception("Não existem registos para inserir")
        End If

        ' An exception thrown inside the lambda leaves ForEach immediately, so records after the
        ' failing one are not checked. The rules match RegistarAbastecimento.
        lista.ForEach(Sub(registo)
                          If registo Is Nothing Then
                              Throw New Exception("Registo de abastecimento inválido")
                          End If
                          If String.IsNullOrEmpty(registo.Operador) Then
                              Throw New Exception("Operador do abastecimento inválido")
                          End If
                          If String.IsNullOrEmpty(registo.Viatura) Then
                              Throw New Exception("Viatura do abastecimento inválida")
                          End If
                          If registo.KMs <= 0 Then
                              Throw New Exception("Kms do abastecimento inválidos")
                          End If
                          If registo.Valor <= 0 Then
                              Throw New Exception("Valor do abastecimento inválido")
                          End If
                          If registo.Litros <= 0 Then
                              Throw New Exception("Litros do abastecimento inválido")
                          End If
                          If registo.ValorAdBlue < 0 Then
                              Throw New Exception("Valor AdBlue do abastecimento inválido")
                          End If
                          If registo.LitrosAdBlue < 0 Then
                              Throw New Exception("Litros AdBlue do abastecimento inválido")
                          End If
                          If registo.Posto <= 0 Then
                              Throw New Exception("Posto inválido")
                          End If
                      End Sub)

        ' This line is reached only when every record in the list has passed.
        DAL.Viaturas.GetInstance().RegistarAbastecimentos(lista)

    End Sub

    Public Shared Function ListaPostosAbastecimento() As List(Of PostoAbastecimento)
        Return DAL.Viaturas.GetInstance().ListaPostosAbastecimento()
    End Function

    ''' <summary>
    ''' Usage records are checked only for presence, Operador, Viatura and KMs &gt; 0. There are no
    ''' fuel, value or station checks, and the messages reuse the refuelling wording.
    ''' </summary>
    Public Shared Sub RegistarUsoViaturas(lista As List(Of RegistoUsoViatura))

        If lista Is Nothing OrElse lista.Count = 0 Then
            Throw New Exception("Não existem registos para inserir")
        End If

        lista.ForEach(Sub(registo)
                          If registo Is Nothing Then
                              Throw New Exception("Registo de abastecimento inválido")
                          End If
                          If String.IsNullOrEmpty(registo.Operador) Then
                              Throw New Exception("Operador do abastecimento inválido")
                          End If
                          If String.IsNullOrEmpty(registo.Viatura) Then
                              Throw New Exception("Viatura do abastecimento inválida")
                          End If
                          If registo.KMs <= 0 Then
                              Throw New Exception("Kms do abastecimento inválidos")
                          End If
                      End Sub)

        ' The whole list goes to the DAL in one call after every record passes.
        DAL.Viaturas.GetInstance().RegistarUsoViaturas(lista)

    End Sub

    ''' <summary>
    ''' Viatura and both dates are passed on unchanged. This layer does not compare DataIncial with
    ''' DataFinal.
    ''' </summary>
    Public Shared Function ListaAbastecimentosViatura(Viatura As String, DataIncial As Date, DataFinal As Date) As List(Of Abastecimento)
        Return DAL.Viaturas.GetInstance().ListaAbastecimentosViatura(Viatura, DataIncial, DataFinal)
    End Function

    ''' <summary>
    ''' The same date range as ListaAbastecimentosViatura, but the records are selected by Estafeta
    ''' instead of by vehicle.
    ''' </summary>
    Public Shared Function ListaAbastecimentosViaturasEstafeta(Estafeta As String, DataIncial As Date, DataFinal As Date) As List(Of Abastecimento)
        Return DAL.Viaturas.GetInstance().ListaAbastecimentosViaturasEstafeta(Estafeta, DataIncial, DataFinal)
    End Function

    Public Shared Function ListaRegistarUsoViatura(Viatura As String, DataIncial As Date, DataFinal As Date) As List(Of RegistoUsoViatura)
        Return DAL.Viaturas.GetInstance().ListaRegistarUsoViatura(Viatura, DataIncial, DataFinal)
    End Function

    ''' <summary>
    ''' This is the vehicle-use counterpart of ListaAbastecimentosViaturasEstafeta and selects
    ''' RegistoUsoViatura records by Estafeta.
    ''' </summary>
    Public Shared Function ListaUsoViaturasEstafeta(Estafeta As String, DataIncial As Date, DataFinal As Date) As List(Of RegistoUsoViatura)
        Return DAL.Viaturas.GetInstance().ListaUsoViaturasEstafeta(Estafeta, DataIncial, DataFinal)
    End Function

    Public Shared Function getTiposManutencao() As List(Of String)
        Return DAL.Viaturas.GetInstance().getTiposManutencao()
    End Function

End Class
