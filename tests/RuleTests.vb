''' <summary>
''' Checks the rules CreateStimFileName and CreateStimulus apply to settings and item values. Global
''' settings and the generation mode are checked before any row is read. Levels may reach but not
''' pass 0 dB FS, with the ILD split by experiment type. The tests also cover the trigger ear mode,
''' interval tags, values taken from the current item during an experiment run, a fixed repetition
''' index, the right-ear jitter command, and engine errors being passed back unchanged. Row 99 does
''' not exist, so any row read before a check would throw instead of returning the message.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub UnusableSettingsStopTheCallsBeforeAnyRowIsRead()
        Dim sz(3) As String

        ' there is no row 99: reading a row value would throw
        LoadExample()
        ' A zero sampling rate fails CheckVariables, and both calls return its message before
        ' touching the row.
        glSamplingRate = 0
        Assert.Equal("Sampling Rate not valid!", CreateStimFileName(99, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("Sampling Rate not valid!", CreateStimulus(99, sz(0), sz(1), sz(2), sz(3)))

        LoadExample()
        gstLeft.sTimeBase = 0.0#
        Assert.Equal("Time Base not valid!", CreateStimFileName(99, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("Time Base not valid!", CreateStimulus(99, sz(0), sz(1), sz(2), sz(3)))

        LoadExample()
        ' Only creating refuses electrical generation; it too returns before reading row 99.
        STIM.GenerationMode = STIM.GENMODE.genElectrical
        Assert.Equal("Electrical stimulation not implemented!", CreateStimulus(99, sz(0), sz(1), sz(2), sz(3)))
    End Sub

    <Fact>
    Public Sub LevelsAboveZeroDbFsAreRefusedAndTheIldIsSplitByType()
        Dim sz(3) As String
        Dim szLevel As String

        ' mean -2 and ILD 8 over 4: left exactly 0 dB FS, right -4
        LoadExample()
        ' Left level = mean + ILD / 4 = -2 + 8 / 4 = 0, and right = -2 - 2 = -4. Exactly 0 dB FS
        ' is accepted.
        ItemList.Item(0, "MEAN AMPLITUDE") = "-2"
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Contains("TrA0TrEM", sz(0))
        Assert.Contains("TrA-4TrEM", sz(1))
        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
        ' and with ILD -8 the right level is exactly 0 dB FS
        ItemList.Item(0, "ILD") = "-8"
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))

        ' Left = -2 + 12 / 4 = 1 dB FS, which is refused. The message names the ear and the level,
        ' and both calls give it.
        ItemList.Item(0, "ILD") = "12"
        Assert.Equal("Amplitude Left too high! (1 dB FS)", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("Amplitude Left too high! (1 dB FS)", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
        ' Right = -2 - (-12) / 4 = 1 dB FS, refused in the same way.
        ItemList.Item(0, "ILD") = "-12"
        Assert.Equal("Amplitude Right too high! (1 dB FS)", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("Amplitude Right too high! (1 dB FS)", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))

        ' mean -20 and ILD 4: the left level is -18 over 2, -19 over 4
        ItemList.Item(0, "MEAN AMPLITUDE") = "-20"
        ItemList.Item(0, "ILD") = "4"
        ' Types 8 and 18 divide the ILD by 2, giving -20 + 2 = -18. Types 7 and 19 divide by 4,
        ' giving -19.
        For Each lType In {7, 8, 18, 19}
            glExpType = lType
            szLevel = IIf(lType = 8 Or lType = 18, "-18", "-19")
            Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
            Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
            Assert.Contains("TrA" & szLevel, sz(0))
            ' The fourth argument of the saved CreateSignal call, index 3, is the left level.
            Assert.Equal(szLevel, Split(Saved(sz(0)), ",")(3))
        Next
    End Sub

    <Fact>
    Public Sub TriggerEarModeTurnsOneSideOffAndRefusesOtherValues()
        Dim sz(3) As String
        Dim szLeft As String

        LoadExample()
        ' Only 0 and 1 are accepted as trigger ear modes; 3 is refused by both calls.
        ItemList.Item(0, "TRIGGER EAR MODE") = "3"
        Assert.Equal("Trigger Ear Mode not valid!", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("Trigger Ear Mode not valid!", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))

        ' "0" sets the right trigger mode to 0, "1" the left
        For Each szMode In {"0", "1"}
            LoadExample()
            ItemList.Item(0, "TRIGGER EAR MODE") = szMode
            ' The ear that is not set to 0 keeps mode 1. So mode 0 gives left 1 and right 0, and
            ' mode 1 gives left 0 and right 1.
            szLeft = IIf(szMode = "1", "0", "1")
            Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
            Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
            Assert.Contains("TrEM" & szLeft, sz(0))
            Assert.Contains("TrEM" & szMode, sz(1))
            ' Index 5 of the saved call is the ear's trigger mode.
            Assert.Equal(szLeft, Split(Saved(sz(0)), ",")(5))
            Assert.Equal(szMode, Split(Saved(sz(1)), ",")(5))
        Next
    End Sub

    <Fact>
    Public Sub TypesFourToSevenTagTheLevelsOfTheTwoIntervals()
        Dim sz(3) As String
        Dim szTag0 As String
        Dim szTag1 As String

        LoadExample()
        ' With ILD 0, every level equals the mean of -20, so the only difference between names is
        ' the tag.
        ItemList.Item(0, "ILD") = "0"
        For Each lType In {3, 4, 7, 8}
            glExpType = lType
            ' Types 4 to 7 tag interval 0 levels with (0) and interval 1 levels with (1); types 3
            ' and 8 add no tag.
            szTag0 = IIf(lType >= 4 And lType <= 7, "(0)", "")
            szTag1 = IIf(lType >= 4 And lType <= 7, "(1)", "")
            Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
            Assert.Contains("TrA-20" & szTag0 & "TrEM", sz(0))
            Assert.Contains("TrA-20" & szTag0 & "TrEM", sz(1))
            Assert.Contains("TrA-20" & szTag1 & "TrEM", sz(2))
            Assert.Contains("TrA-20" & szTag1 & "TrEM", sz(3))
        Next
    End Sub

    <Fact>
    Public Sub ExperimentRunsTakeTheLastEntryOfTheCurrentItem()
        Dim sz(3) As String

        ' row 0 has ITD 500 and ILD 8; the current item, row 1, ends ALL ITDS with 600 and ALL ILDS with 10
        LoadExample()
        ' Row 0 is named, but in an experiment run its ITD and ILD come from the last entries of
        ' the current item, row 1.
        ItemList.ItemIndex = 1
        FWintern.gblnExperiment = True
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
        ' The right file carries half the ITD: 600 / 2 = 300 µs, or 300 × 48000 / 1000000 = 14.4
        ' samples, which is not rounded.
        Assert.Contains("ITD300TrA", sz(1))
        Assert.Equal("14.4", Split(Saved(sz(1)), ",")(2))

        ' Type 6 with ILD 10 gives -20 + 10 / 4 = -17.5, tagged (0).
        glExpType = 6
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Contains("TrA-17.5(0)", sz(0))
        Assert.Equal("-17.5", Split(Saved(sz(0)), ",")(3))

        ' Outside a run, row 0's own ILD 8 applies: -20 + 8 / 4 = -18.
        FWintern.gblnExperiment = False
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Contains("TrA-18(0)", sz(0))
        Assert.Equal("-18", Split(Saved(sz(0)), ",")(3))

        glExpType = 2
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        ' Type 2 outside a run uses row 0's ITD of 500, halved to 250.
        Assert.Contains("ITD250TrA", sz(1))
    End Sub

    <Fact>
    Public Sub NumericRepIndexIsUsedAsItStands()
        Dim sz(3) As String

        LoadExample()
        ' A numeric REP INDEX is used as it is, with no search for a free repetition.
        ItemList.Item(0, "REP INDEX") = "7"
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.All(sz, Sub(szName) Assert.EndsWith("#7", szName))
    End Sub

    <Fact>
    Public Sub RightPulsesAreJitteredAloneOnlyForNegativeJiBelowType8AndEngineErrorsComeBack()
        Dim sz(3) As String
        Dim twConsole As TextWriter = Console.Out
        Dim swEngine As StringWriter

        ' Type 7 with a negative JI gives the right pulses their own BinAdapJitter command. Type 8
        ' with a negative JI, and type 2 with a positive one, copy the left pulse vector.
        For Each varCase In {(7, "-100", "PPvecR=BinAdapJitter(300,48,5);"), (8, "-100", "PPvecR=PPvecL"), (2, "100", "PPvecR=PPvecL")}
            LoadExample()
            glExpType = varCase.Item1
            ItemList.Item(0, "JI") = varCase.Item2
            Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
            swEngine = New StringWriter
            Console.SetOut(swEngine)
            Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
            ' The console is restored before the assert.
            Console.SetOut(twConsole)
            ' CR is stripped and the command is wrapped in LF, so it must match a whole command
            ' line.
            Assert.Contains(vbLf & varCase.Item3 & vbLf, swEngine.ToString.Replace(vbCr, ""))
        Next

        LoadExample()
        ' The value goes into the engine command unquoted. Naming accepts it, but the engine
        ' answers undefined variable, and CreateStimulus returns that text as it stands.
        ItemList.Item(0, "TRIGGER MODE") = "x"
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("??? Undefined function or variable 'x'.", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
    End Sub

End Class
