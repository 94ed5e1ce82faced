Imports System.Windows.Forms
Imports Xunit

' The form and the shared random generator are not used from two tests at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormTests

    ''' <summary>
    ''' Eight genotypes over three alleles: 12 has 7 copies, 14 has 5 and 16 has 4 (16 in all), with
    ''' 4 homozygotes and 4 heterozygotes, which gives the "Hobs: 0.50" and "12 0.44" (7/16) rows
    ''' checked below.
    ''' </summary>
    Public Const List As String = "12 14" & vbCrLf & "12 12" & vbCrLf & "14 16" & vbCrLf & "16 16" & vbCrLf &
        "12 16" & vbCrLf & "14 14" & vbCrLf & "12 14" & vbCrLf & "12 12" & vbCrLf

    ''' <summary>
    ''' The form is shown before the text is set, so its controls exist and focus has been placed by
    ''' the time a test reads ActiveControl; each test then disposes the form through its Using
    ''' block.
    ''' </summary>
    Private Shared Function ShownForm(ByVal input As String) As frmHWCheck
        Dim form As New frmHWCheck
        form.Show()
        form.txtGenotypes.Text = input
        Return form
    End Function

    <Fact>
    Public Sub Start_FocusesInput()
        Using form = ShownForm("")
            Assert.Same(form.txtGenotypes, form.ActiveControl)
        End Using
    End Sub

    <Fact>
    Public Sub HWTest_WritesReport_AndKeepsItForEmptyOrIncompleteInput()
        Using form = ShownForm(List)
            form.buttonCheck.PerformClick()
            Dim report As String = form.txtOutput.Text
            ' The expected counts follow n(n-1)/(2(2N-1)) for a homozygote, e.g. 12/12 gives
            ' 7·6/30 = 1.4, and 2·n·m/(2(2N-1)) for a heterozygote, e.g. 12/14 gives 2·7·5/30 =
            ' 2.3; the homozygote total 1.4+0.67+0.4 rounds to 2.5, leaving 5.5 heterozygotes.
            For Each row As String In New String() {"Sample size: 8", "N alleles:   3", "Hobs:        0.50", "Hexp:        0.69",
                    "12     0.44", "GLOBAL TEST", "Homozygotes     4      2.5    >", "Heterozygotes   4      5.5    <",
                    "12/12           2      1.4    +      ns", "12/14           2      2.3    -      ns", "NOTES"}
                Assert.Contains(row, report)
            Next

            ' An empty list, and a list in which every line has a "0" or "?" allele, must leave
            ' the earlier report untouched.
            For Each input As String In New String() {"", "0 12" & vbCrLf & "? 14"}
                form.txtGenotypes.Text = input
                form.buttonCheck.PerformClick()
                Assert.Equal(report, form.txtOutput.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Simulate_ListsSimulatedBesideExactProbability()
        Using form = ShownForm(List)
            form.buttonSimulate.PerformClick()
            ' RemoveEmptyEntries drops the empty piece after the final line break, so the six
            ' lines are the three homozygotes and three heterozygotes.
            Dim lines = form.txtOutput.Text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(6, lines.Length)
            Assert.StartsWith("12/12" & vbTab, lines(0))
            Assert.EndsWith(vbTab & "0.3916", lines(0))
            For Each line As String In lines
                Dim cells = line.Split(CChar(vbTab))
                ' The second and third tab-separated cells must agree to within 0.02.
                Assert.Equal(CDbl(cells(2)), CDbl(cells(1)), 0.02)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Copy_PutsOutputOnClipboard()
        Using form = ShownForm(List)
            form.txtOutput.Text = "SUMMARY" & vbCrLf & "Sample size: 8"
            form.buttonCopy.PerformClick()
            Assert.Equal(form.txtOutput.Text, Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub Clear_EmptiesBothBoxes()
        Using form = ShownForm(List)
            form.txtOutput.Text = "SUMMARY"
            form.buttonClear.PerformClick()
            Assert.Equal("", form.txtGenotypes.Text)
            Assert.Equal("", form.txtOutput.Text)
        End Using
    End Sub

End Class
