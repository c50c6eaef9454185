''' <summary>
''' The item list of an experiment: one row an item, rows from 0, column names looked up
''' regardless of case.
''' </summary>
Public Class clsItemList

    Public Table As New DataTable
    ' the current item
    Public ItemIndex As Integer

    ''' <summary>The value of column szName in row lRow.</summary>
    Public Property Item(ByVal lRow As Integer, ByVal szName As String) As String
        Get
            Item = Table.Rows(lRow)(szName).ToString
        End Get
        Set(ByVal szValue As String)
            Table.Rows(lRow)(szName) = szValue
        End Set
    End Property

    ''' <summary>
    ''' Reads a CSV file: the first line holds the column names, each further line one item, values
    ''' separated by commas. Returns "" on success, or a message.
    ''' </summary>
    Public Function Load(ByVal szFile As String) As String

        Dim szLines() As String
        Dim szName As String
        Dim lRow As Integer

        If Not File.Exists(szFile) Then
            Load = "Item list not found: " & szFile
            Exit Function
        End If

        szLines = File.ReadAllLines(szFile)
        Table = New DataTable
        For Each szName In Split(szLines(0), ",")
            Table.Columns.Add(Trim(szName), GetType(String))
        Next
        For lRow = 1 To UBound(szLines)
            If Len(Trim(szLines(lRow))) Then
                Table.Rows.Add(Split(szLines(lRow), ","))
            End If
        Next
        ItemIndex = 0

        Load = ""
    End Function

End Class
