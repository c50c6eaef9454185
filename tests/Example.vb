<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Example

    ''' <summary>
    ''' Loads the example files through the program's readers, with no level roving so that levels
    ''' are known, and points the stimulus folder at a new empty folder.
    ''' </summary>
    Public Sub LoadExample()
        Assert.Equal("", LoadSettings(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example", "settings.txt")))
        Assert.Equal("", ItemList.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example", "items.csv")))
        gconstExp(4).varValue = "0"
        FWintern.gblnExperiment = False
        gszStimFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(gszStimFolder)
    End Sub

    ''' <summary>The program's default instance of frmMain, which Create.vb reports to.</summary>
    Public Function MainForm() As frmMain
        MainForm = ExpSuite.My.MyProject.Forms.frmMain
    End Function

    ''' <summary>What the engine saved to the stimulation file szName.</summary>
    Public Function Saved(ByVal szName As String) As String
        Saved = File.ReadAllText(Path.Combine(gszStimFolder, szName & ".mat"))
    End Function

End Module
