''' <summary>
''' The stimulus module: checks for stimulation files and makes them through the MATLAB engine.
''' </summary>
Module STIM

    Public Enum GENMODE
        genAcoustical = 0
        genElectrical = 1
    End Enum

    Public GenerationMode As GENMODE

    ' the engine, made at its first use
    Private mobjMatlab As Object
    ' the stimulus in work
    Private mstStimulus As StimulusParameters

    ''' <summary>Whether the stimulation file szName exists in the stimulus folder.</summary>
    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        CheckStimulationFile = File.Exists(Path.Combine(gszStimFolder, szName & ".mat"))
    End Function

    ''' <summary>Runs one command in the engine. Returns "", or the engine's error text.</summary>
    Public Function Matlab(ByVal szCommand As String) As String

        Dim szAnswer As String

        If mobjMatlab Is Nothing Then
            mobjMatlab = CreateObject("Matlab.Application")
        End If

        szAnswer = mobjMatlab.Execute(szCommand)
        ' MATLAB's error answers begin with "???"
        If Left(szAnswer, 3) = "???" Then
            Matlab = szAnswer
        Else
            Matlab = ""
        End If
    End Function

    ''' <summary>Takes st as the stimulus in work.</summary>
    Public Function NewStimulus(ByVal st As StimulusParameters) As String
        mstStimulus = st
        NewStimulus = ""
    End Function

    ''' <summary>
    ''' Runs signal=szFunction(p1,p2,...); in the engine, each String as it stands and each number
    ''' through TStr. Returns "", or the engine's error text.
    ''' </summary>
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal ParamArray varPar() As Object) As String

        Dim szCommand As String
        Dim lI As Integer

        szCommand = "signal=" & szFunction & "("
        For lI = 0 To UBound(varPar)
            If lI > 0 Then
                szCommand = szCommand & ","
            End If
            If TypeOf varPar(lI) Is String Then
                szCommand = szCommand & varPar(lI)
            Else
                szCommand = szCommand & TStr(varPar(lI))
            End If
        Next

        MatlabStimulus = Matlab(szCommand & ");")
    End Function

    ''' <summary>
    ''' Saves the signal to the file of the stimulus in work and, when blnShow, plots it. Returns
    ''' the first message, or "".
    ''' </summary>
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String

        AssembleStimulus = Matlab("save('" & Path.GetFullPath(Path.Combine(gszStimFolder, mstStimulus.szStimFile)) & ".mat','signal');")
        If Len(AssembleStimulus) = 0 And blnShow Then
            AssembleStimulus = Matlab("plot(signal);")
        End If
    End Function

    ''' <summary>Forgets the stimulus in work.</summary>
    Public Sub CloseStimulus()
        mstStimulus = Nothing
    End Sub

End Module
