''' <summary>
''' Fuel surcharge rates are read and written per date through DAL.TaxasCombustivel, together with a
''' reference diesel value for each date. Reads come in a latest form and an explicit-date form.
''' Only getTaxasCombustivelData supplies a default when no date is given, and the other methods
''' pass their arguments unchanged.
''' </summary>
Public Class TaxasCombustivel

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.TaxaCombustivel)
        Return DAL.TaxasCombustivel.GetInstance.Lista
    End Function

    Public Shared Function getUltimasTaxasCombustivelData() As System.Collections.Generic.List(Of Classes.TaxaCombustivel)
        Return DAL.TaxasCombustivel.GetInstance.getUltimasTaxasCombustivelData
    End Function

    ''' <summary>
    ''' A null Data falls back to day 1 of the current month at midnight by the local clock, so a
    ''' call made on the 20th queries the 1st of that month.
    ''' </summary>
    Public Shared Function getTaxasCombustivelData(ByVal Data As Nullable(Of Date)) As System.Collections.Generic.List(Of Classes.TaxaCombustivel)
        Return DAL.TaxasCombustivel.GetInstance.getTaxasCombustivelData(If(Data, New Date(Now.Year, Now.Month, 1)))
    End Function

    Public Shared Function getTaxasCombustivelDatas() As System.Collections.Generic.List(Of Classes.TaxaCombustivelData)
        Return DAL.TaxasCombustivel.GetInstance.getTaxasCombustivelDatas
    End Function

    Public Shared Sub Eliminar(ByVal Data As Date, ByVal Operador As String)
        DAL.TaxasCombustivel.GetInstance.Eliminar(Data, Operador)
    End Sub

    ''' <summary>
    ''' The rate list, the operator and the reference diesel value for one date go to the data layer
    ''' in a single call.
    ''' </summary>
    Public Shared Sub Inserir(ByVal Data As Date, ByVal Taxas As System.Collections.Generic.List(Of Classes.TaxaCombustivel), ByVal Operador As String, ByVal ValorGasoleoReferencia As Decimal)
        DAL.TaxasCombustivel.GetInstance.Inserir(Data, Taxas, Operador, ValorGasoleoReferencia)
    End Sub

    Public Shared Function getTaxasCombustiveleReferenciaGasoleoData(ByVal Data As Date) As Classes.TaxasCombustivelGasoleoReferencia
        Return DAL.TaxasCombustivel.GetInstance.getTaxasCombustiveleReferenciaGasoleoData(Data)
    End Function

    Public Shared Function getUltimasTaxasCombustiveleReferenciaGasoleoData() As Classes.TaxasCombustivelGasoleoReferencia
        Return DAL.TaxasCombustivel.GetInstance.getUltimasTaxasCombustiveleReferenciaGasoleoData
    End Function
End Class
