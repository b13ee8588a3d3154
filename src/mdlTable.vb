' Builds, joins and measures ASP.NET Table controls, taking each row's height to be the smallest
' row span among its cells. JoinTable uses that height to keep two tables aligned side by side.
' TableRows and TableRowRowSpanToMin rely on the same rule, under which an unset or zero span
' counts as one row.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Friend Module mdlTable
    ''' <summary>
    ''' emRow stacks t2's rows below t1's. Otherwise the tables go side by side: each output row
    ''' takes the next row from whichever table has covered fewer rows so far, or from the other one
    ''' once that table has run out, counting each row by its smallest row span. Example: t1 with one row of span 2 and t2 with two rows of span 1
    ''' give two output rows, the first holding cells of both.
    ''' </summary>
    Public Function JoinTable(ByVal t1 As Table, ByVal t2 As Table, ByVal JoinType As EnumJoinType) As Table
        Dim t As New Table
        Dim tc() As TableCell
        If JoinType = EnumJoinType.emRow Then
            Dim tr() As TableRow
            If t1.Rows.Count > 0 Then
                ReDim tr(t1.Rows.Count - 1)
                t1.Rows.CopyTo(tr, 0)
                t.Rows.AddRange(tr)
            End If

            If t2.Rows.Count > 0 Then
                ReDim tr(t2.Rows.Count - 1)
                t2.Rows.CopyTo(tr, 0)
                t.Rows.AddRange(tr)
            End If
        Else
            Dim i1 As Integer = 0
            Dim i2 As Integer = 0
            Dim mH1 As Integer = 0
            Dim mH2 As Integer = 0
            ' mH1 and mH2 count the rows each side has covered so far. The side that is behind
            ' gets the next output row, so cells spanning several rows stay aligned.
            Do While i1 < t1.Rows.Count Or i2 < t2.Rows.Count
                t.Rows.Add(New TableRow)
                ' When both sides have covered the same number of rows, one output row takes a row
                ' from each table, with t1's cells first.
                If mH1 = mH2 Then
                    If i1 < t1.Rows.Count Then
                        ReDim tc(t1.Rows(i1).Cells.Count - 1)
                        t1.Rows(i1).Cells.CopyTo(tc, 0)
                        mH1 += TableRowMinRowSpan(t1.Rows(i1))
                        t.Rows(t.Rows.Count - 1).Cells.AddRange(tc)
                        i1 += 1
                    End If

                    If i2 < t2.Rows.Count Then
                        ReDim tc(t2.Rows(i2).Cells.Count - 1)
                        t2.Rows(i2).Cells.CopyTo(tc, 0)
                        mH2 += TableRowMinRowSpan(t2.Rows(i2))
                        t.Rows(t.Rows.Count - 1).Cells.AddRange(tc)
                        i2 += 1
                    End If

                ElseIf (mH1 < mH2 And i1 < t1.Rows.Count) Or i2 >= t2.Rows.Count Then
                    ReDim tc(t1.Rows(i1).Cells.Count - 1)
                    t1.Rows(i1).Cells.CopyTo(tc, 0)
                    mH1 += TableRowMinRowSpan(t1.Rows(i1))
                    t.Rows(t.Rows.Count - 1).Cells.AddRange(tc)
                    i1 += 1
                Else
                    ReDim tc(t2.Rows(i2).Cells.Count - 1)
                    t2.Rows(i2).Cells.CopyTo(tc, 0)
                    mH2 += TableRowMinRowSpan(t2.Rows(i2))
                    t.Rows(t.Rows.Count - 1).Cells.AddRange(tc)
                    i2 += 1
                End If
            Loop
        End If

        Return t
    End Function

    ''' <summary>
    ''' Counts columns from the first row only, treating a ColumnSpan of 0 as 1. For example, spans
    ''' of 0, 2 and 3 give 6, and an empty table gives 0.
    ''' </summary>
    Public Function TableColumns(ByRef t As Table) As Integer
        Dim mCols As Integer = 0
        If t.Rows.Count > 0 Then
            For Each tc As TableCell In t.Rows(0).Cells
                If tc.ColumnSpan = 0 Then
                    mCols += 1
                Else
                    mCols += tc.ColumnSpan
                End If
            Next
        End If
        Return mCols
    End Function

    ''' <summary>
    ''' Adds up each row's minimum span; rows with minimums of 2 and 1 give 3.
    ''' </summary>
    Public Function TableRows(ByRef t As Table) As Integer
        Dim mRows As Integer = 0
        For Each tr As TableRow In t.Rows
            mRows += TableRowMinRowSpan(tr)
        Next
        Return mRows
    End Function

    Public Function TableRowMinRowSpan(ByRef tr As TableRow) As Integer
        ' Starts above any realistic span so that the first cell sets the minimum.
        Dim mRowSpan As Integer = 2000000000
        For Each tc As TableCell In tr.Cells
            If tc.RowSpan < mRowSpan Then
                mRowSpan = tc.RowSpan
            End If
        Next
        ' A span of 0 is the unset default and counts as 1; a row with no cells also counts as 1.
        If mRowSpan = 0 Or tr.Cells.Count = 0 Then
            Return 1
        Else
            Return mRowSpan
        End If
    End Function

    Public Sub DeleteNullRow(ByRef t As Table)
        ' Walks backwards so that RemoveAt does not shift rows that are still to be checked.
        For i As Integer = t.Rows.Count - 1 To 0 Step -1
            If t.Rows(i).Cells.Count = 0 Then
                t.Rows.RemoveAt(i)
            End If
        Next
    End Sub

    Public Function CreateTable(ByVal rows As Integer, ByVal cols As Integer, Optional ByVal CssClass As String = "") As Table
        Dim t As New Table
        For i1 As Integer = 0 To rows - 1
            t.Rows.Add(New TableRow)
            For i2 As Integer = 0 To cols - 1
                t.Rows(i1).Cells.Add(New TableCell)
                t.Rows(i1).Cells(i2).CssClass = CssClass
            Next
        Next
        Return t
    End Function

    ''' <summary>
    ''' Lowers every cell's span by min−1 so that the shortest cell spans one row; spans of 3 and 5
    ''' become 1 and 3. Rows whose minimum is 1 are left unchanged.
    ''' </summary>
    Public Sub TableRowRowSpanToMin(ByRef tr As TableRow)
        Dim mMin As Integer = TableRowMinRowSpan(tr)
        If mMin > 1 Then
            For Each tc As TableCell In tr.Cells
                tc.RowSpan -= mMin - 1
            Next
        End If
    End Sub
End Module
