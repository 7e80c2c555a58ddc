' Ficha and Lista load DAL.DataBaseFichas.GetInstance into adp_aux and delegate to it, and Ficha
' first turns its string key into an integer.
Imports System.Data.SqlClient

Public Class DataBaseFichas

    Private Shared adp_aux As DAL.DataBaseFichas


    Public Shared Function Ficha(ByVal Filial As String) As Classes.DataBaseFicha
        adp_aux = DAL.DataBaseFichas.GetInstance
        ' CInt converts the branch code, so "12" becomes 12, while a non-numeric or empty string
        ' throws before the data layer is called.
        Return adp_aux.Ficha(CInt(Filial))
    End Function
    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.DataBaseFicha)
        adp_aux = DAL.DataBaseFichas.GetInstance
        Return adp_aux.Lista()
    End Function
End Class
