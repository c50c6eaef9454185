''' <summary>
''' The main window: the item list, the output indicators, the run options, the Create Stimulus
''' button for the current item and the status line.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' The grid shows no empty new-item row, so each grid row stands for a row of ItemList.Table.
    ''' </summary>
    Friend WithEvents grdItems As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
    ''' <summary>
    ''' Left and right output indicators; SetOutputStatus colours them.
    ''' </summary>
    Friend lblLeft As New Label With {.Text = "Left", .AutoSize = True}
    Friend lblRight As New Label With {.Text = "Right", .AutoSize = True}
    Friend WithEvents chkExperiment As New CheckBox With {.Text = "Experiment", .AutoSize = True}
    Friend WithEvents chkShowStimulus As New CheckBox With {.Text = "Show stimulus", .AutoSize = True}
    Friend WithEvents cmdCreate As New Button With {.Text = "Create Stimulus", .AutoSize = True}
    ''' <summary>
    ''' Shows either the first message of the naming and creating steps or the four file names, one
    ''' per line.
    ''' </summary>
    Friend txtStatus As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .ReadOnly = True, .Height = 80}

    Public Sub New()

        Dim pnlTop As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}

        pnlTop.Controls.AddRange(New Control() {lblLeft, lblRight, chkExperiment, chkShowStimulus, cmdCreate})
        ' Docked controls are laid out from the end of the collection. The top panel and the
        ' status box take their edges first, and the Fill grid, added first, gets the space that
        ' remains.
        Controls.AddRange(New Control() {grdItems, pnlTop, txtStatus})
        Text = "ExpSuite"
        Width = 1000
        Height = 450
        ' Both indicators start idle, shown in light green.
        SetOutputStatus(0, 0)
        SetOutputStatus(1, 0)
    End Sub

    ''' <summary>Shows output channel lChannel (0 left, 1 right) busy (1) or idle (0).</summary>
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)

        Dim lblOutput As Label

        ' Any channel other than 0 picks the right label, and any status other than 1 shows idle.
        lblOutput = IIf(lChannel = 0, lblLeft, lblRight)
        lblOutput.BackColor = IIf(lStatus = 1, Color.Red, Color.LightGreen)
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The grid is bound at Load, after Main has filled the item list. ItemList.Load swaps in a
        ' new DataTable, so a later load would leave the grid on the old table.
        grdItems.DataSource = ItemList.Table
    End Sub

    Private Sub grdItems_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdItems.CurrentCellChanged
        If grdItems.CurrentRow IsNot Nothing Then
            ' The index comes from the bound DataRow, not from the grid position, so it stays
            ' correct when the grid is sorted.
            ItemList.ItemIndex = ItemList.Table.Rows.IndexOf(grdItems.CurrentRow.DataBoundItem.Row)
        End If
    End Sub

    Private Sub chkExperiment_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkExperiment.CheckedChanged
        ' Naming reads this flag; during a run it takes ITD and ILD from the current item.
        FWintern.gblnExperiment = chkExperiment.Checked
    End Sub

    Private Sub chkShowStimulus_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkShowStimulus.CheckedChanged
        FWintern.gblnShowStimulus = chkShowStimulus.Checked
    End Sub

    Private Sub cmdCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCreate.Click

        Dim szFn0L As String = ""
        Dim szFn0R As String = ""
        Dim szFn1L As String = ""
        Dim szFn1R As String = ""
        Dim szDummy As String

        ' Naming fills the four ByRef strings, interval 0 left and right and then interval 1 left
        ' and right, and creation receives the same strings. A non-empty message stops the chain
        ' and is shown instead.
        szDummy = CreateStimFileName(ItemList.ItemIndex, szFn0L, szFn0R, szFn1L, szFn1R)
        If Len(szDummy) = 0 Then
            szDummy = CreateStimulus(ItemList.ItemIndex, szFn0L, szFn0R, szFn1L, szFn1R)
        End If
        If Len(szDummy) = 0 Then
            szDummy = szFn0L & vbCrLf & szFn0R & vbCrLf & szFn1L & vbCrLf & szFn1R
        End If
        txtStatus.Text = szDummy
    End Sub

End Class
