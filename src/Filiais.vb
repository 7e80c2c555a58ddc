' Branch records pass through Valida before Inserir and Alterar reach DAL.Filiais, while Eliminar,
' Ficha and Lista go straight to the data layer. Each method reloads adp_aux from GetInstance
' before use, so no call relies on an earlier one.
Imports System.Data.SqlClient

Public Class Filiais
    Inherits bllBase

    Private Shared adp_aux As DAL.Filiais

    ''' <summary>
    ''' Each missing field adds one line, and then a single Exception carries all of them, so an
    ''' empty Filial and Nome give two lines. It never returns False, so the callers' If either
    ''' proceeds or is cut short by the throw.
    ''' </summary>
    Public Shared Function Valida(ByVal registo As Classes.Filial) As Boolean
        Dim erro As String = ""


        If String.IsNullOrEmpty(registo.Filial) Then erro &= "Tem de preencher o código da filial." & vbCrLf

        If String.IsNullOrEmpty(registo.Nome) Then erro &= "Tem de preencher o nome da filial." & vbCrLf

        If erro <> "" Then Throw New Exception(erro)

        Return True

    End Function

    Public Shared Sub Inserir(ByVal registo As Classes.Filial)
        If Valida(registo) Then
            adp_aux = DAL.Filiais.GetInstance
            adp_aux.Inserir(registo)
        End If
    End Sub

    ''' <summary>
    ''' Deletion does no validation or existence check at this level.
    ''' </summary>
    Public Shared Sub Eliminar(ByVal Filial As String)
        adp_aux = DAL.Filiais.GetInstance
        adp_aux.Eliminar(Filial)
    End Sub

    Public Shared Sub Alterar(ByVal registo As Classes.Filial)
        If Valida(registo) Then
            adp_aux = DAL.Filiais.GetInstance
            adp_aux.Alterar(registo)
        End If
    End Sub


    Public Shared Function Ficha(ByVal Filial As String) As Classes.Filial
        adp_aux = DAL.Filiais.GetInstance
        Return adp_aux.Ficha(Filial)
    End Function
    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.Filial)
        Return DAL.Filiais.GetInstance.Lista()
    End Function

End Class
