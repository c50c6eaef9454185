Module Globals

    ''' <summary>Parameters of one frequency channel.</summary>
    Public Structure FrequencyParameters
        Public sTHR As Double
    End Structure

    ''' <summary>Stimulus settings of one ear. sTimeBase is in µs.</summary>
    Public Structure StimulusParameters
        Public sTimeBase As Double
        Public szStimFile As String
        Public freqPar() As FrequencyParameters
    End Structure

    ''' <summary>A constant of the experiment, kept as the settings file gives it.</summary>
    Public Structure ExpConstant
        Public varValue As Object
    End Structure

    Public glExpType As Integer
    Public glSamplingRate As Integer
    ' right-ear offset, µs
    Public glOffsetR As Integer
    Public glElectrodeL As Integer
    Public glElectrodeR As Integer
    Public gfreqParL(0) As FrequencyParameters
    Public gfreqParR(0) As FrequencyParameters
    Public gstLeft As StimulusParameters
    Public gstRight As StimulusParameters
    ' 0 ramp on duration (µs), 1 ramp off duration (µs), 2 TrNu, 3 interval (µs), 4 level roving range (dB)
    Public gconstExp(4) As ExpConstant
    ' where the stimulation files are kept
    Public gszStimFolder As String = ""

    Public ItemList As New clsItemList

    ''' <summary>
    ''' The start: loads the settings file and the item list file given as the two arguments and
    ''' shows the main window.
    ''' </summary>
    <STAThread()>
    Public Sub Main(ByVal szArgs() As String)

        Dim szDummy As String

        If UBound(szArgs) < 1 Then
            MsgBox("Usage: ExpSuite settings-file item-list-file")
            Exit Sub
        End If

        szDummy = LoadSettings(szArgs(0))
        If Len(szDummy) = 0 Then
            szDummy = ItemList.Load(szArgs(1))
        End If
        If Len(szDummy) Then
            MsgBox(szDummy)
            Exit Sub
        End If

        Application.Run(frmMain)
    End Sub

    ''' <summary>
    ''' Reads the settings file: lines NAME=value, names regardless of case; a name not listed is
    ''' ignored. Returns "" on success, or a message.
    ''' </summary>
    Public Function LoadSettings(ByVal szFile As String) As String

        Dim szLine As String
        Dim lPos As Integer
        Dim szName As String
        Dim szValue As String

        If Not File.Exists(szFile) Then
            LoadSettings = "Settings file not found: " & szFile
            Exit Function
        End If

        For Each szLine In File.ReadAllLines(szFile)
            lPos = InStr(szLine, "=")
            If lPos Then
                szName = UCase(Trim(Left(szLine, lPos - 1)))
                szValue = Trim(Mid(szLine, lPos + 1))
                Select Case szName
                    Case "EXPERIMENT TYPE"
                        glExpType = Val(szValue)
                    Case "SAMPLING RATE"
                        glSamplingRate = Val(szValue)
                    Case "OFFSET RIGHT"
                        glOffsetR = Val(szValue)
                    Case "ELECTRODE LEFT"
                        glElectrodeL = Val(szValue)
                    Case "ELECTRODE RIGHT"
                        glElectrodeR = Val(szValue)
                    Case "THR LEFT"
                        gfreqParL(0).sTHR = Val(szValue)
                    Case "THR RIGHT"
                        gfreqParR(0).sTHR = Val(szValue)
                    Case "TIME BASE"
                        gstLeft.sTimeBase = Val(szValue)
                        gstRight.sTimeBase = gstLeft.sTimeBase
                    Case "CONSTANT 0", "CONSTANT 1", "CONSTANT 2", "CONSTANT 3", "CONSTANT 4"
                        gconstExp(Val(Mid(szName, 10))).varValue = szValue
                    Case "GENERATION MODE"
                        STIM.GenerationMode = Val(szValue)
                    Case "STIMULUS FOLDER"
                        gszStimFolder = szValue
                End Select
            End If
        Next

        LoadSettings = ""
    End Function

    ''' <summary>
    ''' Checks the global settings that naming and creating compute with. Returns "", or a message
    ''' for the first unusable one.
    ''' </summary>
    Public Function CheckVariables() As String

        If glSamplingRate <= 0 Then
            CheckVariables = "Sampling Rate not valid!"
            Exit Function
        End If

        If gstLeft.sTimeBase <= 0.0# Then
            CheckVariables = "Time Base not valid!"
            Exit Function
        End If

        CheckVariables = ""
    End Function

    ''' <summary>A number as text with a "." decimal point and no leading blank.</summary>
    Public Function TStr(ByVal sValue As Double) As String
        TStr = Trim(Str(sValue))
    End Function

End Module

Module FWintern

    ' an experiment is running
    Public gblnExperiment As Boolean
    ' show each stimulus once it is assembled
    Public gblnShowStimulus As Boolean

End Module
