''' <summary>
''' Builds binaural stimulus file names and stimulus files for one ItemList row, using the row's
''' trigger, period, jitter and level columns and global experiment settings. Both public functions
''' choose ITD and ILD the same way, split the ILD across the ears as mean ± ILD/nFak, refuse any
''' ear level above 0 dB FS and check the trigger ear mode. Each returns an error text, or an empty
''' string on success. CreateStimFileName encodes the parameters into a "0" and a "1" pair of
''' left/right names, each ending in a repetition index. CreateStimulus fills the MATLAB vectors
''' PPvecL and PPvecR through CreateJitter, then builds each named file that
''' STIM.CheckStimulationFile does not find, calling NewStimulus, CreateSignal, AssembleStimulus and
''' CloseStimulus in that order.
''' </summary>
Module Create

    ''' <summary>
    ''' Fills the four ByRef names and returns "" on success or an error message. On an early
    ''' return, names not yet assigned keep whatever the caller passed in. The row's REP INDEX cell
    ''' may be written back.
    ''' </summary>
    Public Function CreateStimFileName(ByVal lRow As Integer, ByRef szFn0L As String, ByRef szFn0R As String, ByRef szFn1L As String, ByRef szFn1R As String) As String

        Dim sAmpL As Double
        Dim sAmpR As Double

        Dim sOnsetL As String = ""
        Dim sOnsetR As String = ""

        Dim sITD As Double
        Dim sILD As Double

        Dim sITDzero As Double
        Dim sITDhalf As Double

        Dim szDummy As String


        ' CheckVariables reports a problem as non-empty text, and Len is used as a Boolean here,
        ' so any non-zero length means failure.
        szDummy = CheckVariables()
        If Len(szDummy) Then
            CreateStimFileName = szDummy
            Exit Function
        End If

        With ItemList

            ' Copy ITD and ILD POSSIBLY, after it it doesn't make any sence to disjoint ITD, ILD

            Select Case glExpType
                ' In experiment mode the ITD-varying types take the last space-separated entry of
                ' "ALL ITDS" of the current item (.ItemIndex), not of lRow. For example, "100 200
                ' 300" gives 300.
                Case 2, 3
                    If FWintern.gblnExperiment Then
                        Dim szDA() As String
                        szDA = Split(.Item(.ItemIndex, "ALL ITDS"))
                        sITD = Val(szDA(UBound(szDA)))
                    Else
                        sITD = Val(.Item(lRow, "ITD"))
                    End If
                    sILD = Val(.Item(lRow, "ILD"))
                ' The ILD-varying types apply the same rule to the last entry of "ALL ILDS"; the
                ' ITD then comes from the row.
                Case 6, 7, 10, 11, 14, 15, 18, 19
                    If FWintern.gblnExperiment Then
                        Dim szDA() As String
                        szDA = Split(.Item(.ItemIndex, "ALL ILDS"))
                        sILD = Val(szDA(UBound(szDA)))
                    Else
                        sILD = Val(.Item(lRow, "ILD"))
                    End If
                    sITD = Val(.Item(lRow, "ITD"))
                Case Else
                    sITD = Val(.Item(lRow, "ITD"))
                    sILD = Val(.Item(lRow, "ILD"))
            End Select


            Dim nFak As Integer
            nFak = 4
            ' nFak sets how the ILD is split between the ears. With 4, each ear moves by ILD/4, so
            ' the ears differ by ILD/2; with 2, each moves by ILD/2, so they differ by the full
            ' ILD.
            Select Case glExpType
                Case 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18
                    nFak = 2
                Case Else
                    nFak = 4
            End Select

            ' The left "0" file gets no delay and the right "0" file half the ITD; the ITD enters
            ' the name as given, without conversion to samples.
            sITDzero = 0.0#
            sITDhalf = sITD / 2.0#

            ' Worked example: MEAN AMPLITUDE -20, ILD 6 and nFak 4 give sAmpL -18.5 and sAmpR
            ' -21.5 dB FS.
            sAmpL = Val(.Item(lRow, "MEAN AMPLITUDE")) + (sILD) / nFak
            sAmpR = Val(.Item(lRow, "MEAN AMPLITUDE")) - (sILD) / nFak

            ' ###################################################################
            ' Amplitude in STIM and TDT is defined with (0.0 dB FS) = 1.0V
            ' TDT's maximum output amplitude = 10.0V = 20.0 dB FS
            ' The stair-case processor has a 15 bit output resolution = +- 32768
            ' ###################################################################

            If sAmpL > 0.0# Then
                ' Levels above 0 dB FS are refused; exactly 0 passes.
                CreateStimFileName = "Amplitude Left too high! (" & TStr(sAmpL) & " dB FS)"
                Exit Function
            End If

            If sAmpR > 0.0# Then
                CreateStimFileName = "Amplitude Right too high! (" & TStr(sAmpR) & " dB FS)"
                Exit Function
            End If

            Dim sTrigModeL As String
            Dim sTrigModeR As String

            ' Both ears trigger by default. Mode "0" turns the right trigger off, "1" turns the
            ' left off and "2" keeps both; any other value, including an empty cell, fails.
            sTrigModeL = "1"
            sTrigModeR = "1"
            Select Case .Item(lRow, "TRIGGER EAR MODE")
                Case "0"
                    sTrigModeR = "0"
                Case "1"
                    sTrigModeL = "0"
                Case "2"
                    ' nothing to do for binaural stimulation
                Case Else
                    CreateStimFileName = "Trigger Ear Mode not valid!"
                    Exit Function
            End Select

            ' Types 4 to 7 give the pairs distinct onset tags, "(0)" for the "0" pair and "(1)"
            ' for the "1" pair, appended after the amplitude. For other types both tags stay
            ' empty, so the pairs differ only by the swapped values.
            If (glExpType = 4) Or _
               (glExpType = 5) Or _
               (glExpType = 6) Or _
               (glExpType = 7) Then
                sOnsetL = "(0)"
                sOnsetR = "(1)"
            End If

            ' Each name is a fixed sequence of tag and value pieces. Changing the order or any
            ' value yields new names, so files already made would no longer be found and would be
            ' generated again. "TrNu" appears twice, once for TRIGGER NUMBER and once for
            ' gconstExp(2).
            szFn0L = "Exp" & glExpType & _
            "TrM" & .Item(lRow, "TRIGGER MODE") & _
            "TaPe" & .Item(lRow, "TARGET PERIOD") & _
            "ITD" & sITDzero & _
            "TrA" & sAmpL & sOnsetL & _
            "TrEM" & sTrigModeL & _
            "TrF" & .Item(lRow, "TRIGGER FREQUENCY LEFT") & _
            "TrCo" & .Item(lRow, "TRIGGER CORRELATION") & _
            "TrNu" & .Item(lRow, "TRIGGER NUMBER") & _
            "TrPe" & .Item(lRow, "TRIGGER PERIOD") & _
            "Offs" & glOffsetR & _
            "RaOnD" & gconstExp(0).varValue & _
            "RaOffD" & gconstExp(1).varValue & _
            "TrNu" & gconstExp(2).varValue & _
            "TrIn" & gconstExp(3).varValue & _
            "TrLe" & .Item(lRow, "TRAPEZOID LENGTH") & _
            "THR" & (gfreqParL(0).sTHR).ToString & _
            "JI" & .Item(lRow, "JI") & _
            "El" & glElectrodeL

            ' The right "0" name differs from the left in ITD, amplitude, trigger ear flag,
            ' trigger frequency, threshold and electrode. It uses sOnsetL, like its partner.
            szFn0R = "Exp" & glExpType & _
            "TrM" & .Item(lRow, "TRIGGER MODE") & _
            "TaPe" & .Item(lRow, "TARGET PERIOD") & _
            "ITD" & sITDhalf & _
            "TrA" & sAmpR & sOnsetL & _
            "TrEM" & sTrigModeR & _
            "TrF" & .Item(lRow, "TRIGGER FREQUENCY RIGHT") & _
            "TrCo" & .Item(lRow, "TRIGGER CORRELATION") & _
            "TrNu" & .Item(lRow, "TRIGGER NUMBER") & _
            "TrPe" & .Item(lRow, "TRIGGER PERIOD") & _
            "Offs" & glOffsetR & _
            "RaOnD" & gconstExp(0).varValue & _
            "RaOffD" & gconstExp(1).varValue & _
            "TrNu" & gconstExp(2).varValue & _
            "TrIn" & gconstExp(3).varValue & _
            "TrLe" & .Item(lRow, "TRAPEZOID LENGTH") & _
            "THR" & (gfreqParR(0).sTHR).ToString & _
            "JI" & .Item(lRow, "JI") & _
            "El" & glElectrodeR

            ' Same swap as in CreateStimulus: the "1" left name carries sITDhalf and sAmpR, and
            ' the "1" right name carries sITDzero and sAmpL.
            szFn1L = "Exp" & glExpType & _
            "TrM" & .Item(lRow, "TRIGGER MODE") & _
            "TaPe" & .Item(lRow, "TARGET PERIOD") & _
            "ITD" & sITDhalf & _
            "TrA" & sAmpR & sOnsetR & _
            "TrEM" & sTrigModeL & _
            "TrF" & .Item(lRow, "TRIGGER FREQUENCY LEFT") & _
            "TrCo" & .Item(lRow, "TRIGGER CORRELATION") & _
            "TrNu" & .Item(lRow, "TRIGGER NUMBER") & _
            "TrPe" & .Item(lRow, "TRIGGER PERIOD") & _
            "Offs" & glOffsetR & _
            "RaOnD" & gconstExp(0).varValue & _
            "RaOffD" & gconstExp(1).varValue & _
            "TrNu" & gconstExp(2).varValue & _
            "TrIn" & gconstExp(3).varValue & _
            "TrLe" & .Item(lRow, "TRAPEZOID LENGTH") & _
            "THR" & (gfreqParL(0).sTHR).ToString & _
            "JI" & .Item(lRow, "JI") & _
            "El" & glElectrodeL

            ' Right "1" name: zero ITD and the left-side level, with the right-side trigger flag,
            ' frequency, threshold and electrode.
            szFn1R = "Exp" & glExpType & _
            "TrM" & .Item(lRow, "TRIGGER MODE") & _
            "TaPe" & .Item(lRow, "TARGET PERIOD") & _
            "ITD" & sITDzero & _
            "TrA" & sAmpL & sOnsetR & _
            "TrEM" & sTrigModeR & _
            "TrF" & .Item(lRow, "TRIGGER FREQUENCY RIGHT") & _
            "TrCo" & .Item(lRow, "TRIGGER CORRELATION") & _
            "TrNu" & .Item(lRow, "TRIGGER NUMBER") & _
            "TrPe" & .Item(lRow, "TRIGGER PERIOD") & _
            "Offs" & glOffsetR & _
            "RaOnD" & gconstExp(0).varValue & _
            "RaOffD" & gconstExp(1).varValue & _
            "TrNu" & gconstExp(2).varValue & _
            "TrIn" & gconstExp(3).varValue & _
            "TrLe" & .Item(lRow, "TRAPEZOID LENGTH") & _
            "THR" & (gfreqParR(0).sTHR).ToString & _
            "JI" & .Item(lRow, "JI") & _
            "El" & glElectrodeR

            Dim szRow As String

            ' An empty or non-numeric REP INDEX means no repetition is assigned yet. One is found
            ' by probing for existing files and stored back into the row, so later calls for the
            ' same row reuse it.
            szRow = .Item(lRow, "REP INDEX")
            If Len(szRow) = 0 Or Not IsNumeric(szRow) Then
                Dim lIndex1 As Integer

                ' Starting at -1 makes the first probed index 0. The loop stops at the first index
                ' where at least one of the four files is missing. Example: if all four exist for
                ' #0 and #1 but not #2, the index becomes 2.
                lIndex1 = -1
                ' search the first index without a complete set of stimulation files
                Do
                    lIndex1 = lIndex1 + 1
                Loop While STIM.CheckStimulationFile(szFn0L & "#" & lIndex1) And _
                           STIM.CheckStimulationFile(szFn0R & "#" & lIndex1) And _
                           STIM.CheckStimulationFile(szFn1L & "#" & lIndex1) And _
                           STIM.CheckStimulationFile(szFn1R & "#" & lIndex1)
                .Item(lRow, "REP INDEX") = lIndex1.ToString
            End If

            ' The suffix is appended only after the probe, so the returned names always end in "#"
            ' plus the row's REP INDEX.
            szFn0L = szFn0L & "#" & .Item(lRow, "REP INDEX")
            szFn0R = szFn0R & "#" & .Item(lRow, "REP INDEX")
            szFn1L = szFn1L & "#" & .Item(lRow, "REP INDEX")
            szFn1R = szFn1R & "#" & .Item(lRow, "REP INDEX")

        End With

        ' Reaching this point means success, which is signalled by an empty string.
        CreateStimFileName = ""
    End Function

    ''' <summary>
    ''' Builds the pulse-period vectors in the MATLAB workspace: PPvecL always, and PPvecR as either
    ''' a separate draw or a copy of PPvecL. Returns the MATLAB error text, or "". The ByRef
    ''' parameters are only read.
    ''' </summary>
    Private Function CreateJitter(ByRef lLen As Integer, ByRef sPP As Double, ByRef sJI As Double) As String

        Dim sSSize As Integer
        Dim szTmp As String

        ' Number of periods that fit in the length. CType rounds to the nearest integer, with
        ' halves going to even, so 500 / 120 = 4.17 gives 4.
        sSSize = CType(lLen / sPP, Integer)
        ' Period and jitter are passed in steps of the left channel's time base, both rounded, and
        ' the jitter by magnitude only. Example: a period of 1000 with time base 20 gives 50
        ' steps.
        szTmp = STIM.Matlab("PPvecL=BinAdapJitter(" & TStr(sSSize) & "," & TStr(Math.Round(sPP / gstLeft.sTimeBase)) & "," & TStr(Math.Round(Math.Abs(sJI) / gstLeft.sTimeBase)) & ");")
        If Not szTmp = "" Then
            CreateJitter = szTmp
            Exit Function
        End If

        ' A separate right-ear sequence is drawn only when JI is negative and the type is below 8;
        ' otherwise the right ear shares the left sequence.
        If sJI < 0.0# And glExpType < 8 Then
            szTmp = STIM.Matlab("PPvecR=BinAdapJitter(" & TStr(sSSize) & "," & TStr(Math.Round(sPP / gstLeft.sTimeBase)) & "," & TStr(Math.Round(Math.Abs(sJI) / gstLeft.sTimeBase)) & ");")
        Else
            ' The result of this copy is not checked, so this branch returns the empty text left
            ' by the PPvecL call.
            STIM.Matlab("PPvecR=PPvecL")
        End If

        CreateJitter = szTmp
    End Function

    ''' <summary>
    ''' Generates each of the four given files that does not yet exist, and returns "" or an error
    ''' text. The ITD/ILD choice mirrors CreateStimFileName, but the overall level is roved at
    ''' random, so the 0 dB FS check uses the roved level rather than the row mean.
    ''' </summary>
    Public Function CreateStimulus(ByVal lRow As Integer, ByRef szFn0L As String, ByRef szFn0R As String, ByRef szFn1L As String, ByRef szFn1R As String) As String

        Dim sAmpL As Double
        Dim sAmpR As Double

        Dim sITD As Double
        Dim sILD As Double

        Dim sITDzero As Double
        Dim sITDhalf As Double

        Dim sMeanAmplitude As Double
        Dim sMAShigh As Double
        Dim sMASlow As Double
        Dim sAmp1L As Double
        Dim sAmp1R As Double

        Dim szDummy As String


        szDummy = ""
        ' Only acoustical generation is handled; any other STIM mode returns an error at once.
        If STIM.GenerationMode <> STIM.GENMODE.genAcoustical Then
            szDummy = "Electrical stimulation not implemented!"
        End If

        If Len(szDummy) Then
            CreateStimulus = szDummy
            Exit Function
        End If

        szDummy = CheckVariables()
        If Len(szDummy) Then
            CreateStimulus = szDummy
            Exit Function
        End If

        With ItemList

            ' Copy ITD and ILD POSSIBLY, after it it doesn't make any sence to disjoint ITD, ILD

            Select Case glExpType
                ' Same source selection as in CreateStimFileName.
                Case 2, 3
                    If FWintern.gblnExperiment Then
                        Dim szDA() As String
                        szDA = Split(.Item(.ItemIndex, "ALL ITDS"))
                        sITD = Val(szDA(UBound(szDA)))
                    Else
                        sITD = Val(.Item(lRow, "ITD"))
                    End If
                    sILD = Val(.Item(lRow, "ILD"))
                Case 6, 7, 10, 11, 14, 15, 18, 19
                    sITD = Val(.Item(lRow, "ITD"))
                    If FWintern.gblnExperiment Then
                        Dim szDA() As String
                        szDA = Split(.Item(.ItemIndex, "ALL ILDS"))
                        sILD = Val(szDA(UBound(szDA)))
                    Else
                        sILD = Val(.Item(lRow, "ILD"))
                    End If
                Case Else
                    sITD = Val(.Item(lRow, "ITD"))
                    sILD = Val(.Item(lRow, "ILD"))
            End Select

            ' The roving range is MEAN AMPLITUDE ± gconstExp(4)/2, scaled by 100 so that Int can
            ' draw whole 0.01 dB steps.
            sMAShigh = 100.0# * (Val(.Item(lRow, "MEAN AMPLITUDE")) + Val(gconstExp(4).varValue) / 2.0#)
            sMASlow = 100.0# * (Val(.Item(lRow, "MEAN AMPLITUDE")) - Val(gconstExp(4).varValue) / 2.0#)
            ' Randomize with no argument reseeds from the system timer, so each call draws a new
            ' level.
            Randomize()
            ' Random overall level in steps of 0.01 dB, uniform over [sMASlow, sMAShigh] in
            ' hundredths. Example: mean -20 and gconstExp(4) = 4 give -2200 to -1800, so a level
            ' from -22.00 to -18.00 dB FS. Int floors, so the +1 keeps the top value reachable.
            sMeanAmplitude = CInt(Int((((sMAShigh - sMASlow) + 1.0#) * Rnd()) + sMASlow)) / 100.0#

            Dim nFak As Integer
            nFak = 4
            Select Case glExpType
                Case 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18
                    nFak = 2
                Case Else
                    nFak = 4
            End Select

            ' center ITD and ILD at 0 (50% rule)
            sITDzero = 0.0#
            ' Half the ITD is scaled by glSamplingRate/1e6, which converts microseconds to samples
            ' when the rate is in Hz. Example: ITD 500 at 48000 gives 250 * 0.048 = 12.
            sITDhalf = sITD / 2.0# * glSamplingRate / 1e6

            ' Because the level is roved, a row that passed the check in CreateStimFileName can
            ' still fail here. For example, mean -1 with gconstExp(4) = 4 allows a draw up to
            ' +1.00 dB FS, which is refused.
            sAmpL = sMeanAmplitude + (sILD) / nFak
            sAmpR = sMeanAmplitude - (sILD) / nFak

            ' ###################################################################
            ' Amplitude in STIM and TDT is defined with (0.0 dB FS) = 1.0V
            ' TDT's maximum output amplitude = 10.0V = 20.0 dB FS
            ' The stair-case processor has a 15 bit output resolution = +- 32768
            ' ###################################################################

            If sAmpL > 0.0# Then
                CreateStimulus = "Amplitude Left too high! (" & TStr(sAmpL) & " dB FS)"
                Exit Function
            End If

            If sAmpR > 0.0# Then
                CreateStimulus = "Amplitude Right too high! (" & TStr(sAmpR) & " dB FS)"
                Exit Function
            End If

            ' Types 4 to 7 draw a second, independent level for the "1" pair from the same range;
            ' all other types reuse the "0" pair's levels.
            If (glExpType = 4) Or _
               (glExpType = 5) Or _
               (glExpType = 6) Or _
               (glExpType = 7) Then
                sMeanAmplitude = CInt(Int((((sMAShigh - sMASlow) + 1.0#) * Rnd()) + sMASlow)) / 100.0#
                sAmp1L = sMeanAmplitude + (sILD) / nFak
                sAmp1R = sMeanAmplitude - (sILD) / nFak
            Else
                sAmp1L = sAmpL
                sAmp1R = sAmpR
            End If

            ' limitation by INT16 converter (-32768 to 32767)
            If sAmp1L > 0.0# Then
                ' The second draw is not checked above, so it is clipped to 0 dB FS here instead
                ' of being refused.
                sAmp1L = 0.0#
            End If
            If sAmp1R > 0.0# Then
                sAmp1R = 0.0#
            End If

            ' This must run before any CreateSignal call, because those calls read PPvecL and
            ' PPvecR from the MATLAB workspace. The vectors are built even when every file already
            ' exists.
            CreateStimulus = CreateJitter(Val(.Item(lRow, "TRAPEZOID LENGTH")), Val(.Item(lRow, "Target Period")), Val(.Item(lRow, "JI")))
            If Len(CreateStimulus) Then
                Exit Function
            End If

            ' Same ear-mode rule as in CreateStimFileName, held as integers for the MATLAB call.
            Dim sTrigModeL As Integer
            Dim sTrigModeR As Integer

            sTrigModeL = 1
            sTrigModeR = 1
            Select Case .Item(lRow, "TRIGGER EAR MODE")
                Case "0"
                    sTrigModeR = 0
                Case "1"
                    sTrigModeL = 0
                Case "2"
                    ' nothing to do for binaural stimulation
                Case Else
                    CreateStimulus = "Trigger Ear Mode not valid!"
                    Exit Function
            End Select

            Dim aTrapL As Double
            Dim tJitterL As Double

            Dim tTrigL As Double
            Dim tOffL As Double
            Dim tOnsR As Double
            Dim xTrigL As Double
            Dim tOffset As Double

            ' These times use the same glSamplingRate/1e6 scaling as the ITD; only the jitter
            ' vectors work in time-base steps.
            aTrapL = Val(.Item(lRow, "TRAPEZOID LENGTH")) * glSamplingRate / 1e6

            tJitterL = Val(.Item(lRow, "JI")) * glSamplingRate / 1e6

            tTrigL = Val(.Item(lRow, "TRIGGER PERIOD")) * glSamplingRate / 1e6

            tOnsR = Val(gconstExp(0).varValue) * glSamplingRate / 1e6

            tOffL = Val(gconstExp(1).varValue) * glSamplingRate / 1e6

            xTrigL = Val(gconstExp(3).varValue) * glSamplingRate / 1e6

            tOffset = glOffsetR * glSamplingRate / 1e6

            ' Each of the four blocks is skipped when its file already exists, so repeated calls
            ' fill in only the missing files. An error return leaves a block after the output
            ' status was set to 1, without CloseStimulus or the reset to 0.
            If Not STIM.CheckStimulationFile(szFn0L) Then

                ' Both output status flags are 1 while a file is built and go back to 0
                ' afterwards. DoEvents lets the form process pending messages before the MATLAB
                ' work starts.
                frmMain.SetOutputStatus(0, 1)
                frmMain.SetOutputStatus(1, 1)
                Application.DoEvents()

                ' tell the system what we want to do with it
                gstLeft.szStimFile = szFn0L
                ' gstLeft carries the file name and the left frequency parameters into
                ' NewStimulus. The left "1" block reuses it and overwrites the name.
                gstLeft.freqPar = gfreqParL
                CreateStimulus = STIM.NewStimulus(gstLeft)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                ' The left "0" signal uses PPvecL, no delay and sAmpL. Trigger period, offset,
                ' ramps and trapezoid length are identical across all four files.
                CreateStimulus = STIM.MatlabStimulus("CreateSignal", _
                                   .Item(lRow, "TRIGGER MODE"), _
                                   "[PPvecL]", _
                                   sITDzero, _
                                   sAmpL, _
                                   Val(.Item(lRow, "TRIGGER AMPLITUDE")), _
                                   sTrigModeL, _
                                   Val(.Item(lRow, "TRIGGER FREQUENCY LEFT")), _
                                   .Item(lRow, "TRIGGER CORRELATION"), _
                                   Val(.Item(lRow, "TRIGGER NUMBER")), _
                                   tTrigL, _
                                   tOffset, _
                                   tOnsR, _
                                   tOffL, _
                                   Val(gconstExp(2).varValue), _
                                   xTrigL, _
                                   aTrapL, _
                                   gfreqParL(0).sTHR, _
                                   tJitterL, _
                                   glExpType, _
                                   Int(glElectrodeL))
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                CreateStimulus = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                Call STIM.CloseStimulus()

                frmMain.SetOutputStatus(0, 0)
                frmMain.SetOutputStatus(1, 0)

            End If

            If Not STIM.CheckStimulationFile(szFn0R) Then

                frmMain.SetOutputStatus(0, 1)
                frmMain.SetOutputStatus(1, 1)

                ' tell the system what we want to do with it
                gstRight.szStimFile = szFn0R
                gstRight.freqPar = gfreqParR
                CreateStimulus = STIM.NewStimulus(gstRight)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                ' Right "0" signal: PPvecR, half the ITD and sAmpR, with the right trigger flag,
                ' frequency, threshold and electrode.
                CreateStimulus = STIM.MatlabStimulus("CreateSignal", _
                                   .Item(lRow, "TRIGGER MODE"), _
                                   "[PPvecR]", _
                                   sITDhalf, _
                                   sAmpR, _
                                   Val(.Item(lRow, "TRIGGER AMPLITUDE")), _
                                   sTrigModeR, _
                                   Val(.Item(lRow, "TRIGGER FREQUENCY RIGHT")), _
                                   .Item(lRow, "TRIGGER CORRELATION"), _
                                   Val(.Item(lRow, "TRIGGER NUMBER")), _
                                   tTrigL, _
                                   tOffset, _
                                   tOnsR, _
                                   tOffL, _
                                   Val(gconstExp(2).varValue), _
                                   xTrigL, _
                                   aTrapL, _
                                   gfreqParR(0).sTHR, _
                                   tJitterL, _
                                   glExpType, _
                                   Int(glElectrodeR))
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                CreateStimulus = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                Call STIM.CloseStimulus()

                frmMain.SetOutputStatus(0, 0)
                frmMain.SetOutputStatus(1, 0)

            End If

            If Not STIM.CheckStimulationFile(szFn1L) Then

                frmMain.SetOutputStatus(0, 1)
                frmMain.SetOutputStatus(1, 1)
                Application.DoEvents()

                ' tell the system what we want to do with it
                gstLeft.szStimFile = szFn1L
                gstLeft.freqPar = gfreqParL
                CreateStimulus = STIM.NewStimulus(gstLeft)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                ' The "1" pair swaps sides relative to the "0" pair. The left file gets sITDhalf
                ' and the right-side level, and the right file gets sITDzero and the left-side
                ' level. The names from CreateStimFileName follow the same swap.
                CreateStimulus = STIM.MatlabStimulus("CreateSignal", _
                                   .Item(lRow, "TRIGGER MODE"), _
                                   "[PPvecL]", _
                                   sITDhalf, _
                                   sAmp1R, _
                                   Val(.Item(lRow, "TRIGGER AMPLITUDE")), _
                                   sTrigModeL, _
                                   Val(.Item(lRow, "TRIGGER FREQUENCY LEFT")), _
                                   .Item(lRow, "TRIGGER CORRELATION"), _
                                   Val(.Item(lRow, "TRIGGER NUMBER")), _
                                   tTrigL, _
                                   tOffset, _
                                   tOnsR, _
                                   tOffL, _
                                   Val(gconstExp(2).varValue), _
                                   xTrigL, _
                                   aTrapL, _
                                   gfreqParL(0).sTHR, _
                                   tJitterL, _
                                   glExpType, _
                                   Int(glElectrodeL))
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                CreateStimulus = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                Call STIM.CloseStimulus()

                frmMain.SetOutputStatus(0, 0)
                frmMain.SetOutputStatus(1, 0)

            End If

            If Not STIM.CheckStimulationFile(szFn1R) Then

                frmMain.SetOutputStatus(0, 1)
                frmMain.SetOutputStatus(1, 1)

                ' tell the system what we want to do with it
                gstRight.szStimFile = szFn1R
                gstRight.freqPar = gfreqParR
                CreateStimulus = STIM.NewStimulus(gstRight)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                ' Right "1" signal: PPvecR with zero delay and the left-side "1" level, mirroring
                ' the left "1" file.
                CreateStimulus = STIM.MatlabStimulus("CreateSignal", _
                                   .Item(lRow, "TRIGGER MODE"), _
                                   "[PPvecR]", _
                                   sITDzero, _
                                   sAmp1L, _
                                   Val(.Item(lRow, "TRIGGER AMPLITUDE")), _
                                   sTrigModeR, _
                                   Val(.Item(lRow, "TRIGGER FREQUENCY RIGHT")), _
                                   .Item(lRow, "TRIGGER CORRELATION"), _
                                   Val(.Item(lRow, "TRIGGER NUMBER")), _
                                   tTrigL, _
                                   tOffset, _
                                   tOnsR, _
                                   tOffL, _
                                   Val(gconstExp(2).varValue), _
                                   xTrigL, _
                                   aTrapL, _
                                   gfreqParR(0).sTHR, _
                                   tJitterL, _
                                   glExpType, _
                                   Int(glElectrodeR))
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                CreateStimulus = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(CreateStimulus) Then
                    Exit Function
                End If

                Call STIM.CloseStimulus()

                ' No later assignment follows, so on success the result stays as the empty text
                ' from the last step, either CreateJitter or AssembleStimulus.
                frmMain.SetOutputStatus(0, 0)
                frmMain.SetOutputStatus(1, 0)

            End If

        End With

    End Function

End Module
