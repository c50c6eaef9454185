Public Class JobTests

    <Fact>
    Public Sub CreateStimulusButtonMakesTheFilesOfTheCurrentItemAndShowsTheirNames()
        LoadExample()
        MainForm.Show()
        ' Setting the current cell raises CurrentCellChanged, which sets ItemList.ItemIndex to 1;
        ' the button works on that item, not on row 0.
        MainForm.grdItems.CurrentCell = MainForm.grdItems.Rows(1).Cells(0)
        MainForm.cmdCreate.PerformClick()
        Dim szNames() As String = Split(MainForm.txtStatus.Text, vbCrLf)
        MainForm.Close()

        ' The status box joins the four names with CRLF, so a successful click always splits into
        ' exactly four parts.
        Assert.Equal(4, szNames.Length)
        For Each szName In szNames
            ' TaPe2000 comes from row 1, where row 0 gives TaPe1000, so this proves the names
            ' follow the selected row.
            Assert.StartsWith("Exp2TrM1TaPe2000", szName)
            Assert.True(File.Exists(Path.Combine(gszStimFolder, szName & ".mat")))
        Next
    End Sub

    <Fact>
    Public Sub NamingWritesBackTheFirstRepetitionWithoutAllFourFiles()
        LoadExample()
        Dim sz(3) As String

        ' Interval 0 pairs ITD 0 and level -18 on the left (THR100, El3) with ITD 250 and -22 on
        ' the right (THR110, El5). Interval 1 swaps these values between the ears but keeps each
        ' ear's threshold and electrode.
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("Exp2TrM1TaPe1000ITD0TrA-18TrEM1TrF4000TrCo1TrNu1TrPe5000Offs0RaOnD2500RaOffD2500TrNu1TrIn0TrLe300000THR100JI0El3#0", sz(0))
        Assert.Equal("Exp2TrM1TaPe1000ITD250TrA-22TrEM1TrF4000TrCo1TrNu1TrPe5000Offs0RaOnD2500RaOffD2500TrNu1TrIn0TrLe300000THR110JI0El5#0", sz(1))
        Assert.Equal("Exp2TrM1TaPe1000ITD250TrA-22TrEM1TrF4000TrCo1TrNu1TrPe5000Offs0RaOnD2500RaOffD2500TrNu1TrIn0TrLe300000THR100JI0El3#0", sz(2))
        Assert.Equal("Exp2TrM1TaPe1000ITD0TrA-18TrEM1TrF4000TrCo1TrNu1TrPe5000Offs0RaOnD2500RaOffD2500TrNu1TrIn0TrLe300000THR110JI0El5#0", sz(3))
        ' Naming writes the repetition it settled on back into the item's REP INDEX column.
        Assert.Equal("0", ItemList.Item(0, "REP INDEX"))

        ' three of the four "#0" files keep "#0"; the fourth moves the search on to "#1"
        For lI = 0 To 3
            ' An empty REP INDEX makes naming search for a free repetition instead of reusing the
            ' stored number.
            ItemList.Item(0, "REP INDEX") = ""
            Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
            Assert.EndsWith("#0", sz(lI))
            ' Existence is judged by a .mat file of that name in gszStimFolder; the contents do
            ' not matter.
            File.WriteAllText(Path.Combine(gszStimFolder, sz(lI) & ".mat"), "")
        Next
        ItemList.Item(0, "REP INDEX") = ""
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        ' Once all four #0 files exist, every name moves to #1 and 1 is written back.
        Assert.All(sz, Sub(szName) Assert.EndsWith("#1", szName))
        Assert.Equal("1", ItemList.Item(0, "REP INDEX"))
    End Sub

    <Fact>
    Public Sub CreatingMakesEachAbsentFileThroughTheEngineAndEndsIdle()
        LoadExample()
        Dim sz(3) As String
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        ' A file that already exists must survive creation untouched, because only absent files
        ' are made.
        File.WriteAllText(Path.Combine(gszStimFolder, sz(1) & ".mat"), "kept")
        ' Both indicators are set busy so the test can show that creation leaves them idle again.
        MainForm.SetOutputStatus(0, 1)
        MainForm.SetOutputStatus(1, 1)

        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))
        ' ITD and times in samples at 48000 Hz, levels in dB FS
        Assert.Equal("CreateSignal(1,[PPvecL],0,-18,-10,1,4000,1,1,240,0,120,120,1,0,14400,100,0,2,3)", Saved(sz(0)))
        Assert.Equal("kept", Saved(sz(1)))
        ' ITD 250 µs at 48000 Hz becomes 250 × 48000 / 1000000 = 12 samples in the third argument.
        ' In the same way 5000 µs gives 240, 2500 µs gives 120 and 300000 µs gives 14400.
        Assert.StartsWith("CreateSignal(1,[PPvecL],12,-22,-10,1,4000,", Saved(sz(2)))
        Assert.Equal("CreateSignal(1,[PPvecR],0,-18,-10,1,4000,1,1,240,0,120,120,1,0,14400,110,0,2,5)", Saved(sz(3)))
        Assert.Equal(Color.LightGreen, MainForm.lblLeft.BackColor)
        Assert.Equal(Color.LightGreen, MainForm.lblRight.BackColor)
    End Sub

    <Fact>
    Public Sub LeftFileOfTheSecondIntervalIsMadeForTheLeftElectrode()
        LoadExample()
        Dim sz(3) As String
        Assert.Equal("", CreateStimFileName(0, sz(0), sz(1), sz(2), sz(3)))
        Assert.Equal("", CreateStimulus(0, sz(0), sz(1), sz(2), sz(3)))

        Assert.EndsWith("El3#0", sz(2))
        ' The call ends with electrode 3, the left electrode, even though this file belongs to
        ' interval 1.
        Assert.EndsWith(",2,3)", Saved(sz(2)))
    End Sub

End Class
