''' <summary>
''' Validates zones before inserting or changing them and passes deletes and listings to the zone
''' data layer. Valida either returns True or throws, so Inserir and Alterar reach the data layer
''' only on success, while Eliminar and Lista are never validated.
''' </summary>
Public Class Zonas
    Inherits BLL.bllBase

    Dim Shared adp_aux As DAL.Zonas

    ''' <summary>
    ''' Both checks run before throwing, so a zone with no code and no description reports two lines
    ''' in one exception.
    ''' </summary>
    Public Shared Function Valida(ByVal registo As Classes.Zona) As Boolean

        Dim msgerro As String = ""

        If String.IsNullOrEmpty(registo.Zona) Then
            msgerro = msgerro & "Tem de preencher o código da zona." & vbNewLine
        End If

        If String.IsNullOrEmpty(registo.Descricao) Then
            msgerro = msgerro & "Tem de preencher o nome da zona." & vbNewLine
        End If

        If msgerro <> "" Then
            Throw New Exception(msgerro)
        End If

        Return True

    End Function


    Public Shared Sub Inserir(ByVal registo As Classes.Zona)
        If Valida(registo) = True Then
            adp_aux = DAL.Zonas.GetInstance()
            adp_aux.Inserir(registo)
        End If
    End Sub

    Public Shared Sub Eliminar(ByVal Zona As String)

        adp_aux = DAL.Zonas.GetInstance()
        adp_aux.Eliminar(Zona)

    End Sub

    Public Shared Sub Alterar(ByVal registo As Classes.Zona)

        If Valida(registo) = True Then
            adp_aux = DAL.Zonas.GetInstance()
            adp_aux.Alterar(registo)
        End If

    End Sub

    Public Shared Function Lista() As List(Of Classes.Zona)
        Return DAL.Zonas.GetInstance.Lista()
    End Function


End Class
