' Turns pasted genotype text into a plain-text Hardy-Weinberg report or a probability check, shown
' in txtOutput. Each analysis button discards mData, builds a fresh CGenotypeList from
' txtGenotypes, and stops if it holds no genotypes. The check button pulls a global P value,
' counts and expected heterozygosity from that list and lays them out in fixed-width columns with
' notes. The simulate button puts simulated genotype probabilities beside theoretical ones. Clear
' empties both boxes and drops mData.
Option Strict On

Public Class frmHWCheck

    ''' <summary>
    ''' Holds the list from the most recent run; each analysis handler replaces it before reading,
    ''' so no state carries over between runs.
    ''' </summary>
    Public mData As New CGenotypeList

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub frmHWCheck_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Make it so that txtGenotypes has the focus when app started
        Me.ActiveControl = txtGenotypes

    End Sub

    Private Sub buttonHWTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCheck.Click

        Dim strInput As String

        strInput = txtGenotypes.Text
        ' Empty input returns at once, leaving the earlier output and mData untouched.
        If txtGenotypes.Text = "" Then Exit Sub

        'Clear past results
        mData = Nothing
        mData = New CGenotypeList

        'Read in data.  Only include complete genotypes in the analysis
        mData.ReadGenotypeList(strInput)
        ' With no genotypes left after reading, the handler returns; mData has already been
        ' replaced, but txtOutput still shows the earlier report.
        If mData.NGenotypes = 0 Then Exit Sub

        txtOutput.Text = "Running... Please wait."
        ' Forces a repaint so the waiting message appears before the long P value call below
        ' blocks the UI thread.
        Me.Update()

        Dim Hexp As Double
        Dim NHets As Integer
        Dim Homexp As Double
        Dim N2 As Integer
        Dim P As Double

        ' The global P value is computed first, with 17000 as its only argument, before any counts
        ' are read from the list.
        P = mData.HWTestPValueNHets(17000)

        NHets = mData.NHeterosObs
        N2 = mData.NGenotypes - NHets

        'Expected values are based on the allele frequencies without FIS adjustment
        Hexp = mData.HexpLevene * mData.NGenotypes
        ' Expected counts come from HexpLevene times the sample size, e.g. 50 genotypes and
        ' HexpLevene 0.6 give Hexp 30.0 and Homexp 20.0.
        Homexp = mData.NGenotypes - Hexp

        Dim strOutput As String

        strOutput = ""

        strOutput += "SUMMARY" & vbCrLf
        strOutput += "Sample size: " & mData.NGenotypes & vbCrLf
        strOutput += "N alleles:   " & mData.NAlleles & vbCrLf
        strOutput += "Hobs:        " & Format(mData.Hobs, "0.00") & vbCrLf
        strOutput += "Hexp:        " & Format(mData.HexpLevene, "0.00") & vbCrLf
        strOutput += vbCrLf

        strOutput += mData.AllelefrequenciesToString

        strOutput = strOutput & vbCrLf
        strOutput = strOutput & "GLOBAL TEST".PadRight(16)
        strOutput = strOutput & "OBS".PadRight(7) & "EXP".PadRight(7) & "SIGN".PadRight(7) & "P VALUE" & vbCrLf

        ' Columns are padded to 16, 7 and 7 characters so values sit under the header; with 25
        ' homozygotes against 20.0 expected, this row gets ">" and the heterozygote row gets "<".
        strOutput = strOutput & "Homozygotes".PadRight(16) & N2.ToString.PadRight(7) & Format(Homexp, "0.0").PadRight(7)
        If N2 < Homexp Then strOutput = strOutput & "<"
        If N2 > Homexp Then strOutput = strOutput & ">"
        If N2 = Homexp Then strOutput = strOutput & "="
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & "Heterozygotes".PadRight(16) & NHets.ToString.PadRight(7) & Format(Hexp, "0.0").PadRight(7)
        If NHets < Hexp Then strOutput = strOutput & "<"
        If NHets > Hexp Then strOutput = strOutput & ">"
        If NHets = Hexp Then strOutput = strOutput & "="
        strOutput = strOutput & vbCrLf

        ' Blank cells totalling 37 characters push the P value under the "P VALUE" header.
        strOutput = strOutput & " ".PadRight(16) & " ".PadRight(7) & " ".PadRight(7) & " ".PadRight(7)

        If P > 0.05 Then strOutput = strOutput & Format(P, "0.00") & vbCrLf
        ' A P of 0.2 prints as "0.20", but 0.03 prints as "0.0300" so small values keep their
        ' digits.
        If P <= 0.05 Then strOutput = strOutput & Format(P, "0.0000") & vbCrLf

        strOutput = strOutput & vbCrLf
        ' The per-genotype comparison text from the list is appended after the global test.
        strOutput = strOutput + mData.HW_CompareObsExp()
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & vbCrLf
        strOutput = strOutput & "NOTES" & vbCrLf
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & "1. P-values reported above are for one tailed tests." & vbCrLf
        strOutput = strOutput & "   For example, if there is an excess of homozygotes, " & vbCrLf
        strOutput = strOutput & "   the P-value is the one tailed probability of observing this number" & vbCrLf
        strOutput = strOutput & "   (or more) homozygotes (conditional on the alleles counts observed" & vbCrLf
        strOutput = strOutput & "   in the sample). If there is a deficiency of homozygotes, the P-value" & vbCrLf
        strOutput = strOutput & "   is the one tailed probability of observing this few homozgyotes." & vbCrLf
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & "2. P-value for two tailed tests can be obtained by doubling the" & vbCrLf
        strOutput = strOutput & "   P-values reported here." & vbCrLf
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & "3. 'ns' indicates that a P value is > 0.10." & vbCrLf
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & "4. Only complete genotypes are included in the analysis. Genotypes missing" & vbCrLf
        strOutput = strOutput & "   data for one allele are not included." & vbCrLf
        strOutput = strOutput & vbCrLf

        strOutput = strOutput & "5. The P-value for the global test is obtained via a randomization test," & vbCrLf
        strOutput = strOutput & "   and, therefore, will be slightly different each time it is calculated." & vbCrLf
        strOutput = strOutput & "   All the other P-values are calculated analytically."

        txtOutput.Text = strOutput

    End Sub

    Private Sub buttonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonClear.Click

        txtGenotypes.Text = ""
        txtOutput.Text = ""
        ' Both analysis handlers create a new list before use, so clearing mData here does not
        ' affect later runs.
        mData = Nothing
        Me.ActiveControl = buttonCheck

    End Sub

    Private Sub ButtonCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCopy.Click

        'Put the contents of txtOutput in the clipboard
        System.Windows.Forms.Clipboard.SetDataObject(txtOutput.Text)

    End Sub


    ''' <summary>
    ''' Unlike the check button, this handler does not test for empty text before reading.
    ''' </summary>
    Private Sub CheckProbabilitiesBySimulation(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonSimulate.Click

        'Checks the theoretical genotype probabilities by simulation

        'Get user-specified data
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim strInput As String
        Dim strOutput As String
        Dim p As Double
        Dim PSim(,) As Double 'Simulated probabilities

        strInput = txtGenotypes.Text

        'Clear past results
        mData = Nothing
        mData = New CGenotypeList

        'Read in data.  Only include complete genotypes in the analysis
        mData.ReadGenotypeList(strInput)
        If mData.NGenotypes = 0 Then Exit Sub


        'Simulate genotype probabilities

        'First simulate them
        PSim = mData.PGenotypes_Simulation

        'Then compare results with theoretical values
        strOutput = ""
        ' j starts at i so each unordered allele pair appears once, i = j being the homozygote; 3
        ' alleles give 6 rows.
        For i = 0 To mData.NAlleles - 1
            For j = i To mData.NAlleles - 1

                ' Each row is the allele pair, then the simulated probability, then the
                ' theoretical one, separated by tabs.
                strOutput += mData.AlleleIDs(i) & "/" & mData.AlleleIDs(j) & vbTab
                strOutput += Format(PSim(i, j), "0.0000") & vbTab

                'Find the theoretical probability
                n = mData.NObs(i, j)
                If i = j Then p = mData.PNHomos(n, i)
                If i <> j Then p = mData.PNHeteros(n, i, j)

                'Output the theoretical probability
                strOutput += Format(p, "0.0000") & vbCrLf

            Next j
        Next i

        txtOutput.Text = strOutput

    End Sub


End Class
