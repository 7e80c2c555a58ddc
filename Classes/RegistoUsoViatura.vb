''' <summary>
''' Records an operator's use of a vehicle, with an optional date and the odometer KMs.
''' </summary>
Public Class RegistoUsoViatura
    Public Property Viatura As String
    Public Property Operador As String
    Public Property Data As Date?
    Public Property KMs As Integer
End Class
