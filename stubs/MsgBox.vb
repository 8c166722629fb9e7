' Stand-in for Visual Basic's MsgBox, which needs Windows Forms: the prompt goes to standard error.
Public Module MsgBoxStandIn
    Public Function MsgBox(ByVal Prompt As Object) As MsgBoxResult
        Console.Error.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function
End Module
