''' <summary>
''' Stand-in for the interactive VB message box, which throws PlatformNotSupportedException on .NET under
''' Linux. Compiled into BLL (namespace BLL), so the BLL's MsgBox calls bind to it before the runtime's:
''' it writes the message to standard error and answers OK.
''' </summary>
Public Module MensagemStandIn
    Public Function MsgBox(Prompt As Object, Optional Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional Title As Object = Nothing) As MsgBoxResult
        Console.Error.WriteLine(If(Title Is Nothing, "", Title.ToString() & ": ") & Convert.ToString(Prompt))
        Return MsgBoxResult.Ok
    End Function
End Module
