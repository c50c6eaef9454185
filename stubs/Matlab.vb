' Stand-in for MATLAB, the engine that STIM.Matlab drives. It computes no MATLAB function: it
' keeps what each command "name=expression" assigns as the expression's text, answers a name that
' is neither a kept variable nor a call with MATLAB's error, and writes a kept variable to a file
' on save('file','name'). Each command is also written to standard output.

<ProgId("Matlab.Application")>
Public Class Application

    Private mVariables As New Dictionary(Of String, String)

    Public Function Execute(ByVal szCommand As String) As String

        Dim mAssign As Match
        Dim mSave As Match
        Dim mName As Match
        Dim szExpression As String

        Console.WriteLine(szCommand)
        mAssign = Regex.Match(szCommand, "^\s*(\w+)\s*=(?!=)\s*(.*?)[\s;]*$")
        szExpression = If(mAssign.Success, mAssign.Groups(2).Value, szCommand)
        mSave = Regex.Match(szCommand, "^\s*save\s*\(\s*'([^']*)'\s*,\s*'(\w+)'\s*\)")
        If mSave.Success Then
            szExpression = mSave.Groups(2).Value
        End If

        ' names outside quotes that are not followed by "("
        For Each mName In Regex.Matches(Regex.Replace(szExpression, "'[^']*'", "''"), "\b[A-Za-z_]\w*\b(?!\s*\()")
            If Not mVariables.ContainsKey(mName.Value) Then
                Execute = "??? Undefined function or variable '" & mName.Value & "'."
                Exit Function
            End If
        Next

        If mAssign.Success Then
            mVariables(mAssign.Groups(1).Value) = szExpression
        ElseIf mSave.Success Then
            File.WriteAllText(mSave.Groups(1).Value, mVariables(szExpression))
        End If
        Execute = ""
    End Function

End Class
