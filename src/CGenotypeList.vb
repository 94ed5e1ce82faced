' Reads a list of single-locus genotypes from text, maps the allele identifiers to sorted indices,
' and tests the genotype counts against Hardy-Weinberg proportions. ReadGenotypeList must run
' first, because it fills the allele IDs, the genotype index pairs, the allele counts, the
' frequencies and the two counters that every other method reads. The exact tests (PNHomos,
' PNHeteros and their tail sums) give Levene-style probabilities of genotype counts given fixed
' allele counts, with all untested alleles pooled into one class. The simulation methods instead
' shuffle the pooled allele list and pair up neighbours. HW_CompareObsExp and
' AllelefrequenciesToString turn the results into fixed-width text tables.
Imports VB = Microsoft.VisualBasic

Public Class CGenotypeList

    '------------------------------------------------------------------------------------------
    ' General variables defining the class
    '------------------------------------------------------------------------------------------
    Private mNAlleles As Integer  ' Number of alleles
    ''' <summary>
    ''' After reading, this is sorted as strings, so an allele's index is its rank in string order,
    ''' not numeric order: "105", "12", "9" get indices 0, 1, 2.
    ''' </summary>
    Private mAlleleIDs() As String    ' Identifiers for alleles (e.g. allele numbers for genotypes)
    ''' <summary>
    ''' A homozygote adds 2 to a single entry and a heterozygote adds 1 to each of two entries, so
    ''' the entries sum to 2 * mNGenotypes.
    ''' </summary>
    Private mAlleleCounts() As Integer    ' Observed allele counts (index is alleleindex)
    ''' <summary>
    ''' Each entry is the allele count divided by 2 * mNGenotypes, the number of allele copies read.
    ''' </summary>
    Private mAlleleFrequencies() As Double
    Private mNGenotypes As Integer        ' Number of genotypes
    ''' <summary>
    ''' Holds indices into the sorted mAlleleIDs, with column 0 never greater than column 1. Each
    ''' genotype therefore has one stored form, which NObs, the simulations and the heterozygote
    ''' loop in HW_CompareObsExp rely on.
    ''' </summary>
    Private mGenotypes(,) As Integer      ' First index is genotype index, second 0 is first allele and 1 is second allele

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writing this changes the same counter that ReadGenotypeList extends and that sizes the
    ''' arrays and loops in the other methods.
    ''' </summary>
    Public Property NAlleles() As Integer
        Get
            Return mNAlleles
        End Get
        Set(ByVal Value As Integer)
            mNAlleles = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the array itself, not a copy, so changes made by a caller are seen by this object.
    ''' </summary>
    Public ReadOnly Property AlleleIDs() As String()
        Get
            Return mAlleleIDs
        End Get
    End Property
    Public ReadOnly Property NGenotypes() As Integer
        Get
            Return mNGenotypes
        End Get
    End Property
    Public ReadOnly Property AlleleFrequencies() As Double()
        Get
            Return mAlleleFrequencies
        End Get
    End Property

    '--------------------------------------------------------------------------------------------
    ' ReadGenotypeList - Reads a list of genotypes from string to the structures of the object
    '--------------------------------------------------------------------------------------------
    Public Function ReadGenotypeList(ByVal strGenotypes As String) As Boolean
        ' Returns False when no line yields a genotype with two known alleles; the sorted arrays
        ' are then not rebuilt. On success it fills mAlleleIDs, mGenotypes, mAlleleCounts and
        ' mAlleleFrequencies, in that order.
        Dim strAllele1 As Object, strAllele2 As Object
        Dim alleleindex1 As Integer, alleleindex2 As Integer
        Dim alleleindex As Integer


        ' While reading, the list has room for at most 1000 distinct IDs. It is cut down to
        ' mNAlleles entries once all lines are read.
        mAlleleIDs = New String(999) {}

        ' Separate strGenotypes to single line genotypes
        Dim delim1(1) As Char
        Dim i As Integer, k As Integer, Tab_index As Integer, Space_index As Integer
        ' vbCrLf assigned to a Char keeps only its first character, CR. With LF beside it the text
        ' is split on both, so CRLF and LF lists are read alike; the empty piece between the CR
        ' and LF of a CRLF is skipped as an empty line below.
        delim1(0) = vbCrLf
        delim1(1) = vbLf
        Dim genolines() As String = strGenotypes.Split(delim1)
        ' Each line gives at most one genotype, so the line count is enough rows for the temporary
        ' table.
        Dim NGenoLines As Integer = genolines.GetUpperBound(0) + 1
        Dim tempgenotypes(NGenoLines - 1, 1) As String
        Dim genoline As Object

        ' Read genotypes to string tempgenotypes (rows are genotypes, 1. column allele1, 2. column allele2)
        Dim char_return As Char() = New Char(4) {}
        ' These characters are stripped from both ends of each line and of each allele, so lines
        ' such as "12 14," or ones with stray CR or tab characters read the same as "12 14".
        char_return(0) = vbTab
        char_return(1) = vbLf
        char_return(2) = vbCr
        char_return(3) = " "
        char_return(4) = ","

        For k = 0 To NGenoLines - 1  ' Go through genotype list line by line
            genoline = genolines(k)
            genoline = genoline.Trim(char_return)

            ' Blank lines are skipped before any separator is looked for.
            If Not (genoline = "" Or genoline = vbTab) Then

                Tab_index = genoline.IndexOf(vbTab)

                ' A tab takes precedence over a space. The text before the first tab is allele 1
                ' and all text after it is allele 2, e.g. "12<tab>14" gives "12" and "14".
                If Tab_index > -1 Then
                    strAllele1 = VB.Left(genoline, Tab_index)
                    strAllele2 = VB.Right(genoline, Len(genoline) - Tab_index - 1)
                Else
                    If Tab_index = -1 Then
                        ' With no tab, the line is split at the first space. Extra spaces between
                        ' the alleles stay at the front of allele 2 until the trim further down
                        ' removes them.
                        Space_index = genoline.IndexOf(" ")
                        If Space_index > -1 Then
                            strAllele1 = Left(genoline, Space_index)
                            strAllele2 = VB.Right(genoline, Len(genoline) - Space_index - 1)
                            ' This jumps over the fixed-width branch, which would otherwise run
                            ' because Space_index is no longer -1.
                            GoTo Continue_Points
                        End If
                    End If
                    ' With no separator the line is read as fixed width. Four characters split 2
                    ' and 2 ("1214" gives "12" and "14"), six split 3 and 3 ("012014" gives "012"
                    ' and "014"), and any other length drops the line.
                    If Tab_index = -1 And Space_index = -1 Then
                        Select Case Len(genoline)
                            Case 4
                                strAllele1 = Left(genoline, 2)
                                strAllele2 = VB.Right(genoline, 2)
                            Case 6
                                strAllele1 = Left(genoline, 3)
                                strAllele2 = VB.Right(genoline, 3)
                            Case 5
                                Continue For
                            Case Else
                                Continue For
                        End Select
                    End If
                End If
continue_points:

                    ' "0", "00" or "000" marks a missing allele and becomes "?", so the genotype
                    ' is dropped below.
                    If strAllele1 = "0" Then
                        strAllele1 = "?"
                    End If
                    If strAllele1 = "00" Then
                        strAllele1 = "?"
                    End If
                    If strAllele1 = "000" Then
                        strAllele1 = "?"
                    End If
                    If strAllele2 = "0" Then
                        strAllele2 = "?"
                    End If
                    If strAllele2 = "00" Then
                        strAllele2 = "?"
                    End If
                    If strAllele2 = "000" Then
                        strAllele2 = "?"
                    End If
                    ' Up to two leading zeros are removed so that "012" and "12" name the same
                    ' allele and "007" becomes "7". The all-zero forms were already turned into
                    ' "?" above, so they never reach this step.
                    If VB.Left(strAllele1, 1) = "0" Then
                        strAllele1 = VB.Right(strAllele1, strAllele1.Length - 1)
                    End If
                    If VB.Left(strAllele1, 1) = "0" Then
                        strAllele1 = VB.Right(strAllele1, strAllele1.Length - 1)
                    End If
                    If VB.Left(strAllele2, 1) = "0" Then
                        strAllele2 = VB.Right(strAllele2, strAllele2.Length - 1)
                    End If
                    If VB.Left(strAllele2, 1) = "0" Then
                        strAllele2 = VB.Right(strAllele2, strAllele2.Length - 1)
                    End If

                    ' This comes to trim the allele strings in the case the string delimeters are as in the case TAB and spaces
                    strAllele1 = strAllele1.Trim(char_return)
                    strAllele2 = strAllele2.Trim(char_return)

                    ' A genotype is kept only when both alleles are known and non-empty.
                    ' Half-missing genotypes are dropped entirely.
                    If Not (strAllele1 = "?" Or strAllele1 = "") Then
                        If Not (strAllele2 = "?" Or strAllele2 = "") Then
                            ' Add the genotype to the genotype list tempgenotypes
                            mNGenotypes = mNGenotypes + 1
                            tempgenotypes(mNGenotypes - 1, 0) = strAllele1
                            tempgenotypes(mNGenotypes - 1, 1) = strAllele2

                            ' Add the alleles read from genotype to the allele ID list if they do not exist
                            Dim allele_exists As Boolean = False
                            ' Linear search over the IDs seen so far. A new ID is appended at
                            ' position mNAlleles, so IDs are in first-seen order until the sort
                            ' below.
                            For i = 0 To mNAlleles - 1
                                If mAlleleIDs(i) = strAllele1 Then
                                    allele_exists = True
                                    Exit For
                                End If
                            Next
                            If allele_exists = False Then
                                mNAlleles = mNAlleles + 1
                                mAlleleIDs(mNAlleles - 1) = strAllele1
                            End If

                            ' Second allele
                            allele_exists = False
                            For i = 0 To mNAlleles - 1
                                If mAlleleIDs(i) = strAllele2 Then
                                    allele_exists = True
                                    Exit For
                                End If
                            Next
                            If allele_exists = False Then
                                mNAlleles = mNAlleles + 1
                                mAlleleIDs(mNAlleles - 1) = strAllele2
                            End If

                        End If  ' Genotype is not marked as unknown
                    End If  ' Genotype is not marked as unknown

                End If ' Line is empty
            Next ' Genotype line

            ' If still no genotypes, return False
            If mNGenotypes = 0 Then
                Return False
            End If


            ' Change mAlleleIDs to include only existing alles
            ReDim Preserve mAlleleIDs(mNAlleles - 1)
            ' Sorting happens only after every ID is collected, and indices are looked up
            ' afterwards with Array.IndexOf. This makes every genotype index refer to the sorted
            ' position.
            Array.Sort(mAlleleIDs)

            ' Transform the genotypes from tempgenotypes to mGenotypes
            ReDim mGenotypes(mNGenotypes - 1, 1)

            ' ReDim without Preserve gives a zero-filled array, so counts start from nothing on
            ' each successful read.
            ReDim mAlleleCounts(mNAlleles - 1)
            For k = 0 To mNGenotypes - 1


                strAllele1 = tempgenotypes(k, 0)
                strAllele2 = tempgenotypes(k, 1)

                ' Get the indices of alleles in the list and make sure that allele index 1 is not larger than allele index 2
                alleleindex1 = Array.IndexOf(mAlleleIDs, strAllele1)
                alleleindex2 = Array.IndexOf(mAlleleIDs, strAllele2)
                ' Orders the pair so that, for example, "9/12" and "12/9" are stored the same way.
                If alleleindex1 > alleleindex2 Then
                    ' First allele index cannot be larger than the second. Swap them if necessary
                    SwapIntegers(alleleindex1, alleleindex2)
                End If
                mGenotypes(k, 0) = alleleindex1
                mGenotypes(k, 1) = alleleindex2
                ' For a homozygote both lines hit the same entry: genotype 12/12 adds 2 to the
                ' count of "12".
                mAlleleCounts(alleleindex1) = mAlleleCounts(alleleindex1) + 1
                mAlleleCounts(alleleindex2) = mAlleleCounts(alleleindex2) + 1

            Next

            ' Calculate allele frequencies
            ReDim mAlleleFrequencies(mNAlleles - 1)
            For alleleindex = 0 To mNAlleles - 1
                ' Example: genotypes 12/12, 12/9 and 9/9 give counts of 3 and 3 out of 6 copies,
                ' so each frequency is 0.5.
                mAlleleFrequencies(alleleindex) = mAlleleCounts(alleleindex) / (2 * mNGenotypes)
            Next


            Return True

    End Function
    ''' <summary>
    ''' Probability of exactly Nij allele1/allele2 heterozygotes given the allele counts. It adds
    ''' PGenotypes3Alleles over every table of i/i, j/j, i/k, j/k and k/k counts that fits, where k
    ''' pools all other alleles. Example: NG=2, Ni=Nj=2, Nk=0. For Nij=0, only Nii=Njj=1 survives,
    ''' giving 1/3. For Nij=2 the result is 2/3.
    ''' </summary>
    Public Function PNHeteros(ByVal Nij As Integer, ByVal allele1 As Integer, ByVal allele2 As Integer) As Double
        Dim NG As Integer, Ni, Nj As Integer
        Dim Nii As Integer, Njj As Integer
        Dim maxNjj As Integer
        Dim Nk As Integer
        Dim Nkk As Integer
        Dim Nik, Njk As Integer
        Dim PNij, PNow As Double
        Dim maxNii As Integer

        NG = Me.NGenotypes
        Ni = Me.mAlleleCounts(allele1)
        Nj = Me.mAlleleCounts(allele2)
        ' Nk is every allele copy that is neither allele1 nor allele2.
        Nk = 2 * NG - Ni - Nj
        ' The most i/i genotypes possible once Nij copies of i sit in i/j. Example: Ni=5, Nij=2
        ' gives Int(1.5)=1. When Nij exceeds Ni, Int floors the negative bound, so the loop does
        ' not run and the result is 0.
        maxNii = Ni - Nij
        maxNii = Int(maxNii / 2)
        maxNjj = Int((Nj - Nij) / 2)

        PNij = 0
        ' Nii and Njj run over the i/i and j/j counts. Nik and Njk are the leftover i/k and j/k
        ' counts, and Nkk is the k/k count. Any combination with a negative count is skipped.
        For Nii = 0 To maxNii
            For Njj = 0 To maxNjj
                Nik = Ni - Nij - (2 * Nii)
                Njk = Nj - Nij - (2 * Njj)
                ' Nik and Njk are fixed by the allele counts and Nkk by the genotype total.
                ' Together they also make 2*Nkk+Nik+Njk equal Nk, so the checks in
                ' PGenotypes3Alleles pass for every combination passed on.
                Nkk = NG - Nii - Njj - Nik - Njk - Nij
                If Nik >= 0 And Njk >= 0 And Nkk >= 0 Then
                    PNow = Me.PGenotypes3Alleles(Nii, Nij, Nik, Njj, Njk, Nkk, Ni, Nj, Nk)
                    PNij = PNij + PNow
                End If
            Next Njj
        Next Nii
        PNHeteros = PNij
    End Function

    '------------------------------------------------------------------------------------------
    ' P-value tests using genotypes
    '------------------------------------------------------------------------------------------
    Public Function PGenotypes3Alleles(ByVal Nii As Integer, ByVal Nij As Integer, ByVal Nik As Integer, ByVal Njj As Integer, ByVal Njk As Integer, ByVal Nkk As Integer, ByVal Ni As Integer, ByVal Nj As Integer, ByVal Nk As Integer) As Double
        ' Exact probability of one three-class genotype table given the allele counts: NG! Ni! Nj!
        ' Nk! 2^(Nij+Nik+Njk) divided by (2NG)! and the factorial of each genotype count. Example:
        ' NG=2, Ni=Nj=2, Nk=0 with two i/j genotypes gives 2*2*2*4/(24*2)=2/3.
        Dim logPTot As Double
        Dim NG As Integer

        NG = Me.NGenotypes

        ' Check that the parameters are ok
        Dim tempint As Integer
        ' The table must add up to NG genotypes and reproduce each allele count. Otherwise
        ' Err.Raise(9999) throws instead of returning a value.
        tempint = Nii + Nij + Nik
        tempint = tempint + Njj + Njk
        tempint = tempint + Nkk
        If tempint <> NG Then
            Err.Raise(9999)
        End If
        If 2 * Nii + Nij + Nik <> Ni Then
            Err.Raise(9999)
        End If
        If 2 * Njj + Nij + Njk <> Nj Then
            Err.Raise(9999)
        End If
        If 2 * Nkk + Nik + Njk <> Nk Then
            Err.Raise(9999)
        End If

        ' Calculate logarithm of probability


        logPTot = logPTot + LogFactorial(NG)
        ' logPTot starts at 0. Products and quotients are added and subtracted as LogFactorial
        ' terms, and Math.Exp turns the total back into a probability at the end.
        logPTot = logPTot + LogFactorial(Ni)
        logPTot = logPTot + LogFactorial(Nj)
        logPTot = logPTot + LogFactorial(Nk)
        ' One factor of 2 per heterozygote, because a heterozygote can be formed from its two
        ' allele copies in two orders.
        logPTot = logPTot + (Nij + Nik + Njk) * Math.Log(2)
        logPTot = logPTot - LogFactorial(2 * NG)
        logPTot = logPTot - LogFactorial(Nii)
        logPTot = logPTot - LogFactorial(Njj)
        logPTot = logPTot - LogFactorial(Nkk)
        logPTot = logPTot - LogFactorial(Nij)
        logPTot = logPTot - LogFactorial(Nik)
        logPTot = logPTot - LogFactorial(Njk)

        ' Transform to ordinary probability
        PGenotypes3Alleles = Math.Exp(logPTot)
    End Function
    ''' <summary>
    ''' Counts genotypes made of a1 and a2. For a homozygote both columns must equal a1.
    ''' </summary>
    Public Function NObs(ByVal a1 As Integer, ByVal a2 As Integer) As Integer
        Dim i As Integer, iObs As Integer

        If a1 = a2 Then
            For i = 0 To Me.NGenotypes - 1
                If Me.mGenotypes(i, 0) = a1 Then
                    If Me.mGenotypes(i, 1) = a1 Then
                        iObs = iObs + 1
                    End If
                End If
            Next
            NObs = iObs
            Exit Function
        End If

        ' Both column orders are tested so the arguments may come in either order. Since stored
        ' pairs are ordered and a1 differs from a2, at most one test can match a given genotype,
        ' so none is counted twice.
        If a1 <> a2 Then
            For i = 0 To Me.NGenotypes - 1
                If Me.mGenotypes(i, 0) = a1 Then
                    If Me.mGenotypes(i, 1) = a2 Then
                        iObs = iObs + 1
                    End If
                End If
                If Me.mGenotypes(i, 1) = a1 Then
                    If Me.mGenotypes(i, 0) = a2 Then
                        iObs = iObs + 1
                    End If
                End If
            Next
        End If

        NObs = iObs

    End Function
    '------------------------------------------------------------------------------------------
    ' Calculates the probability of finding certain number of alleles in homozygotes
    ' given allele count and N of genotypes
    '------------------------------------------------------------------------------------------
    Public Function PNHomos(ByVal Nii As Integer, ByVal allele As Integer) As Double
        ' Two-class form of the exact test, with this allele against all others pooled: the
        ' probability of exactly Nii homozygotes given Ni and NG. It needs 2*Nii <= Ni. Example:
        ' NG=2, Ni=2 gives 1/3 for Nii=1 and 2/3 for Nii=0.
        Dim NG As Integer
        Dim Ni As Integer
        Dim MaxN, Nij_Nik As Integer
        Dim DblSum As Double

        NG = Me.NGenotypes
        Ni = Me.mAlleleCounts(allele)


        ' Copies of the allele not in homozygotes must each sit in a heterozygote with another
        ' allele. MaxN is then the number of genotypes left without the allele.
        Nij_Nik = Ni - (2 * Nii)        ' Sum of Nij and Nik
        MaxN = NG - Nii - Nij_Nik       ' Maximum for Njj+Njk+Nkk
        ' Example: NG=3, Ni=5, Nii=0 needs 5 heterozygotes among 3 genotypes, so MaxN=-2 and the
        ' probability is 0.
        If MaxN < 0 Then
            ' Because of the Nij_Nik==Nij+Nik, 
            ' MaxN can easily go below zero -> Return zero probability
            PNHomos = 0
            Exit Function
        End If

        DblSum = DblSum + LogFactorial(NG)
        DblSum = DblSum + LogFactorial(Ni)
        DblSum = DblSum + LogFactorial(2 * NG - Ni)
        ' One factor of 2 per heterozygote, matching the 2^(...) term of PGenotypes3Alleles.
        DblSum = DblSum + (Nij_Nik * Math.Log(2))
        DblSum = DblSum - LogFactorial(Nii)
        DblSum = DblSum - LogFactorial(Nij_Nik)
        DblSum = DblSum - LogFactorial(MaxN)
        DblSum = DblSum - LogFactorial(2 * NG)

        PNHomos = Math.Exp(DblSum)

    End Function
    ''' <summary>
    ''' Upper tail: adds PNHomos from the observed count up to Int(ni/2), the most homozygotes the
    ''' allele count allows (ni=5 gives 2).
    ''' </summary>
    Public Function PNObsHomosOrMore(ByVal allele As Integer, ByVal Nii_obs As Integer) As Double
        Dim ni As Integer
        Dim NN As Integer
        Dim maxNii As Integer
        Dim PSum As Double

        ni = Me.mAlleleCounts(allele)
        maxNii = Int(ni / 2)
        For NN = Nii_obs To maxNii
            PSum = PSum + Me.PNHomos(NN, allele)
        Next
        PNObsHomosOrMore = PSum

    End Function
    ''' <summary>
    ''' Lower tail: adds PNHomos from 0 up to the observed count.
    ''' </summary>
    Public Function PNObsHomosOrLess(ByVal allele As Integer, ByVal Nii_obs As Integer) As Double
        Dim NN As Integer
        Dim PSum As Double

        For NN = 0 To Nii_obs
            PSum = PSum + Me.PNHomos(NN, allele)
        Next
        PNObsHomosOrLess = PSum
    End Function
    ''' <summary>
    ''' Lower tail of the allele1/allele2 heterozygote count, adding PNHeteros from the smallest
    ''' count up to the observed one.
    ''' </summary>
    Public Function PNObsHeterosOrLess(ByVal allele1 As Integer, ByVal allele2 As Integer, ByVal Nij_obs As Integer) As Double
        Dim ni As Integer
        Dim Nj As Integer
        Dim Nij As Integer
        Dim PNow As Double
        Dim minPossible As Integer

        ni = Me.mAlleleCounts(allele1)
        Nj = Me.mAlleleCounts(allele2)
        ' With exactly two alleles, an allele with a single copy cannot be in a homozygote, so at
        ' least one heterozygote must exist and the sum starts at 1.
        If Me.NAlleles = 2 And System.Math.Min(ni, Nj) = 1 Then minPossible = 1 Else minPossible = 0
        Dim PSum As Double
        For Nij = minPossible To Nij_obs
            PNow = Me.PNHeteros(Nij, allele1, allele2)
            PSum = PSum + PNow
        Next
        PNObsHeterosOrLess = PSum
    End Function
    ''' <summary>
    ''' Upper tail: adds PNHeteros from the observed count up to min(ni, Nj), the most i/j pairs the
    ''' allele counts allow.
    ''' </summary>
    Public Function PNObsHeterosOrMore(ByVal allele1 As Integer, ByVal allele2 As Integer, ByVal Nij_obs As Integer) As Double
        Dim ni As Integer
        Dim Nj As Integer
        Dim maxNij As Integer
        Dim Nij As Integer
        Dim PNow As Double

        ni = Me.mAlleleCounts(allele1)
        Nj = Me.mAlleleCounts(allele2)
        maxNij = System.Math.Min(ni, Nj)
        Dim PSum As Double
        For Nij = Nij_obs To maxNij
            PNow = Me.PNHeteros(Nij, allele1, allele2)
            PSum = PSum + PNow
        Next
        PNObsHeterosOrMore = PSum
    End Function
    '--------------------------------------------------------------------------------------------
    ' PValueGenotypes_Simulation  - Calculates the p-values using simulation.
    '                       In simulation the alleles are randomly reallocated to genotypes.
    '
    '  NObsGreater(,) contains the observations that are more on the side of assosiation
    '  (either sign) than the observed number of genotypes
    '
    '--------------------------------------------------------------------------------------------
    Public Function PValueGenotypes_Simulation() As Double(,)
        ' Monte Carlo test. The genotypes are flattened into a list of 2*NG allele indices,
        ' RandomizeArray is applied 50000 times, and consecutive entries are paired into genotypes
        ' again. For homozygote cells it counts rounds with at least the observed count, and for
        ' heterozygote cells rounds with at most the observed count. It returns these as fractions
        ' in the upper triangle (i <= j); the lower triangle stays 0.
        Dim i, j As Integer
        Dim NObsGreater(,) As Double
        Dim NObs(,) As Integer
        Dim NSim(,) As Integer
        Dim NRand As Integer
        Dim randomlist() As Integer
        Dim k As Integer
        Dim alleleindex1, alleleindex2 As Integer
        Dim ia, ib As Integer

        ReDim NObsGreater(mNAlleles - 1, mNAlleles - 1)
        ReDim NObs(mNAlleles - 1, mNAlleles - 1)
        ReDim NSim(mNAlleles - 1, mNAlleles - 1)

        ' Convert genotype information to a list of alleles
        ReDim randomlist(2 * mNGenotypes - 1)
        ' Every allele copy is kept in the list, so each round's pairing has the same allele
        ' counts as the data.
        For k = 0 To mNGenotypes - 1
            randomlist(2 * k) = mGenotypes(k, 0)
            randomlist(2 * k + 1) = mGenotypes(k, 1)
        Next

        ' Calculate NObs and NSim for crosstabulated alleles
        For k = 0 To mNGenotypes - 1
            alleleindex1 = randomlist(2 * k)
            alleleindex2 = randomlist(2 * k + 1)
            If alleleindex1 > alleleindex2 Then
                SwapIntegers(alleleindex1, alleleindex2)
            End If
            NObs(alleleindex1, alleleindex2) = NObs(alleleindex1, alleleindex2) + 1
        Next k

        For NRand = 1 To 50000
            ' Randomize genotypes

            ReDim NSim(mNAlleles - 1, mNAlleles - 1)
            ' The ReDim just above clears NSim each round. randomlist itself is not rebuilt
            ' between rounds.
            RandomizeArray(randomlist)
            For k = 0 To mNGenotypes - 1
                alleleindex1 = randomlist(2 * k)
                alleleindex2 = randomlist(2 * k + 1)
                ' Ordered as in ReadGenotypeList so that i/j and j/i land in the same
                ' upper-triangle cell.
                If alleleindex1 > alleleindex2 Then
                    SwapIntegers(alleleindex1, alleleindex2)
                End If
                NSim(alleleindex1, alleleindex2) = NSim(alleleindex1, alleleindex2) + 1
            Next k
            ' Calculate NSim and observe the number of heterozygotes
            For ia = 0 To mNAlleles - 1
                For ib = ia To mNAlleles - 1
                    If ia = ib Then
                        ' Homozygote cells count the excess direction and heterozygote cells the
                        ' deficit direction below.
                        If NSim(ia, ib) >= NObs(ia, ib) Then
                            NObsGreater(ia, ib) = NObsGreater(ia, ib) + 1
                        End If
                    End If
                    If ia <> ib Then
                        If NSim(ia, ib) <= NObs(ia, ib) Then
                            NObsGreater(ia, ib) = NObsGreater(ia, ib) + 1
                        End If
                    End If
                Next ib
            Next ia
        Next NRand

        For i = 0 To mNAlleles - 1
            For j = i To mNAlleles - 1
                ' Only the upper triangle is divided, as only it was filled.
                NObsGreater(i, j) = NObsGreater(i, j) / 50000
            Next
        Next


        PValueGenotypes_Simulation = NObsGreater

    End Function
    '--------------------------------------------------------------------------------------------
    ' PGenotypes_Simulation  - Calculates a matrix with the probabilities to observe
    '                          exactly as many genotypes as observed, simulating the
    '                          allocation of alleles in genotypes.
    '
    ' Returns:
    ' Matrix of probabilities indexed by the alleles' indices
    '
    '--------------------------------------------------------------------------------------------
    Public Function PGenotypes_Simulation() As Double(,)
        ' Same shuffling and pairing as PValueGenotypes_Simulation, but each cell counts rounds
        ' whose count equals the observed one exactly. The result estimates the probability of
        ' exactly the observed count, the quantity PNHomos and PNHeteros give exactly.
        Dim i, j As Integer
        Dim Nprob(,) As Double
        Dim NObs(,) As Integer
        Dim NSim(,) As Integer
        Dim NRand As Integer
        Dim randomlist() As Integer
        Dim k As Integer
        Dim alleleindex1, alleleindex2 As Integer
        Dim ia, ib As Integer

        ReDim Nprob(mNAlleles - 1, mNAlleles - 1)
        ReDim NObs(mNAlleles - 1, mNAlleles - 1)
        ReDim NSim(mNAlleles - 1, mNAlleles - 1)

        ' Convert genotype information to a list of alleles
        ReDim randomlist(2 * mNGenotypes - 1)
        For k = 0 To mNGenotypes - 1
            randomlist(2 * k) = mGenotypes(k, 0)
            randomlist(2 * k + 1) = mGenotypes(k, 1)
        Next

        ' Calculate NObs and NSim for crosstabulated alleles
        For k = 0 To mNGenotypes - 1
            alleleindex1 = randomlist(2 * k)
            alleleindex2 = randomlist(2 * k + 1)
            If alleleindex1 > alleleindex2 Then
                SwapIntegers(alleleindex1, alleleindex2)
            End If
            NObs(alleleindex1, alleleindex2) = NObs(alleleindex1, alleleindex2) + 1
        Next k

        For NRand = 1 To 50000
            ' Randomize genotypes

            ReDim NSim(mNAlleles - 1, mNAlleles - 1)
            RandomizeArray(randomlist)
            For k = 0 To mNGenotypes - 1
                alleleindex1 = randomlist(2 * k)
                alleleindex2 = randomlist(2 * k + 1)
                If alleleindex1 > alleleindex2 Then
                    SwapIntegers(alleleindex1, alleleindex2)
                End If
                NSim(alleleindex1, alleleindex2) = NSim(alleleindex1, alleleindex2) + 1
            Next k
            ' Calculate NSim and observe the number of heterozygotes
            For ia = 0 To mNAlleles - 1
                For ib = ia To mNAlleles - 1
                    If ia = ib Then
                        ' The homozygote and heterozygote branches apply the same equality test.
                        If NSim(ia, ib) = NObs(ia, ib) Then
                            Nprob(ia, ib) = Nprob(ia, ib) + 1
                        End If
                    End If
                    If ia <> ib Then
                        If NSim(ia, ib) = NObs(ia, ib) Then
                            Nprob(ia, ib) = Nprob(ia, ib) + 1
                        End If
                    End If
                Next ib
            Next ia
        Next NRand

        For i = 0 To mNAlleles - 1
            For j = i To mNAlleles - 1
                Nprob(i, j) = Nprob(i, j) / 50000
            Next
        Next


        PGenotypes_Simulation = Nprob

    End Function
    ''' <summary>
    ''' Expected genotype count given the allele counts: Ni(Ni-1)/(4NG-2) for a homozygote and
    ''' NiNj/(2NG-1) for a heterozygote. Example: NG=2, Ni=Nj=2 gives 2/6 ≈ 0.33 and 4/3 ≈ 1.33.
    ''' These match the means from the exact probabilities (1 × 1/3 and 2 × 2/3).
    ''' </summary>
    Public Function NexpLevene(ByVal allele1 As Integer, ByVal allele2 As Integer) As Double
        Dim Nj, Nk As Integer
        Dim NG As Integer

        NexpLevene = 0

        Nj = Me.mAlleleCounts(allele1)
        Nk = Me.mAlleleCounts(allele2)

        NG = Me.NGenotypes
        If allele1 = allele2 Then
            NexpLevene = (Nj * (Nj - 1)) / (4 * NG - 2)
        End If
        If allele1 <> allele2 Then
            NexpLevene = (Nj * Nk) / (2 * NG - 1)
        End If

    End Function
    ''' <summary>
    ''' Builds a fixed-width text report. Homozygote rows come first, then heterozygote rows for
    ''' each pair of allele indices i &lt; j. Each row shows observed and expected counts, the sign
    ''' of the deviation, and a one-sided exact p-value in the direction of that deviation.
    ''' </summary>
    Public Function HW_CompareObsExp() As String
        Dim i, j As Integer, Nobs As Integer
        Dim Nexp As Double
        Dim P_Obs_MoreTowardsAssosiation As Double
        Dim strout As String
        Dim genostr As String

        ' Homozygotes

        strout = "HOMOZYGOTES".PadRight(16) & "OBS".PadRight(7) & "EXP".PadRight(7) & "SIGN".PadRight(7) & "P VALUE" & ControlChars.CrLf
        For i = 0 To mNAlleles - 1
            Nobs = 0
            For j = 0 To mNGenotypes - 1
                ' Since stored pairs are ordered, a homozygote is the only case where both columns
                ' equal i.
                If mGenotypes(j, 0) = i And mGenotypes(j, 1) = i Then Nobs = Nobs + 1
            Next
            Nexp = Me.NexpLevene(i, i)

            ' The tail follows the deviation. An excess of homozygotes uses the upper tail and a
            ' deficit the lower one. Because Nobs is an integer and Nexp a Double, the 0.5 case
            ' applies only when Nexp is a whole number.
            If Nobs > Nexp Then P_Obs_MoreTowardsAssosiation = PNObsHomosOrMore(i, Nobs)
            If Nobs < Nexp Then P_Obs_MoreTowardsAssosiation = PNObsHomosOrLess(i, Nobs)
            If Nobs = Nexp Then P_Obs_MoreTowardsAssosiation = 0.5

            genostr = mAlleleIDs(i) & "/" & mAlleleIDs(i)
            strout = strout + (genostr.PadRight(16))
            strout = strout + ((CStr(Nobs)).PadRight(7))
            strout = strout + ((Format(Nexp, "0.0")).PadRight(7))
            If Nobs = Nexp Then strout = strout + "=".PadRight(7)
            If Nobs < Nexp Then strout = strout + "-".PadRight(7)
            If Nobs > Nexp Then strout = strout + "+".PadRight(7)

            ' P-values above 0.1 print as "ns". Smaller ones get more decimals: 0.034 prints
            ' "0.03", 0.0042 prints "0.004" and 0.00031 prints "0.0003".
            If P_Obs_MoreTowardsAssosiation <= 0.1 Then
                If P_Obs_MoreTowardsAssosiation >= 0.01 Then
                    strout = strout + (Format(P_Obs_MoreTowardsAssosiation, "0.00"))
                End If
                If P_Obs_MoreTowardsAssosiation < 0.01 And P_Obs_MoreTowardsAssosiation >= 0.001 Then
                    strout = strout + Format(P_Obs_MoreTowardsAssosiation, "0.000")
                End If
                If P_Obs_MoreTowardsAssosiation < 0.001 Then
                    strout = strout + (Format(P_Obs_MoreTowardsAssosiation, "0.0000"))
                End If
            Else
                strout = strout + ("ns")
                End If

                ' Flags alleles whose count equals twice the homozygote count, meaning no copy
                ' appears in a heterozygote.
                If Me.mAlleleCounts(i) = 2 * Nobs Then
                strout = strout + " <-- All alleles observed are in homozygote(s)."
                End If
                strout = strout + (ControlChars.CrLf)

        Next
        strout = strout + (ControlChars.CrLf)

        ' Heterozygotes

        strout = strout + ("HETEROZYGOTES".PadRight(16) & "OBS".PadRight(7) & "EXP".PadRight(7) & "SIGN".PadRight(7) & "P VALUE" & ControlChars.CrLf)
        For i = 0 To mNAlleles - 1
            For j = i + 1 To mNAlleles - 1
                Nobs = 0
                Dim k As Integer
                For k = 0 To mNGenotypes - 1
                    ' Only the (i, j) order is tested, because stored pairs always put the smaller
                    ' index in column 0.
                    If mGenotypes(k, 0) = i And mGenotypes(k, 1) = j Then Nobs = Nobs + 1
                Next
                Nexp = Me.NexpLevene(i, j)

                ' For heterozygotes a deficit uses the lower tail and an excess the upper tail.
                If Nobs < Nexp Then P_Obs_MoreTowardsAssosiation = Me.PNObsHeterosOrLess(i, j, Nobs)
                If Nobs > Nexp Then P_Obs_MoreTowardsAssosiation = Me.PNObsHeterosOrMore(i, j, Nobs)
                If Nobs = Nexp Then P_Obs_MoreTowardsAssosiation = 0.5
                genostr = mAlleleIDs(i) & "/" & mAlleleIDs(j)
                strout = strout + (genostr.PadRight(16))
                strout = strout + ((CStr(Nobs)).PadRight(7))
                strout = strout + ((Format(Nexp, "0.0")).PadRight(7))
                If Nobs = Nexp Then strout = strout + "=".PadRight(7)
                If Nobs < Nexp Then strout = strout + "-".PadRight(7)
                If Nobs > Nexp Then strout = strout + "+".PadRight(7)

                If P_Obs_MoreTowardsAssosiation <= 0.1 Then
                    If P_Obs_MoreTowardsAssosiation >= 0.01 Then
                        strout = strout + (Format(P_Obs_MoreTowardsAssosiation, "0.00"))
                    End If
                    If P_Obs_MoreTowardsAssosiation < 0.01 And P_Obs_MoreTowardsAssosiation >= 0.001 Then
                        strout = strout + Format(P_Obs_MoreTowardsAssosiation, "0.000")
                    End If
                    If P_Obs_MoreTowardsAssosiation < 0.001 Then
                        strout = strout + (Format(P_Obs_MoreTowardsAssosiation, "0.0000"))
                    End If
                Else
                    strout = strout + (("ns"))
                        End If
                        strout = strout + (ControlChars.CrLf)

            Next
        Next

        ' Return all results in string
        Return strout

    End Function
    ''' <summary>
    ''' Hardy-Weinberg genotype frequency from the sample allele frequencies, p² or 2pq. With
    ''' p=q=0.5 it gives 0.25 and 0.5.
    ''' </summary>
    Public Function HWProbability(ByVal allele1 As Integer, ByVal allele2 As Integer) As Double
        If allele1 = allele2 Then Return mAlleleFrequencies(allele1) ^ 2
        Return 2 * mAlleleFrequencies(allele1) * mAlleleFrequencies(allele2)
    End Function

    '--------------------------------------------------------------------------------------------
    ' HWTestPValueNHets - Function tests the HWE with all loci data. Makes randomization test 
    '                   from N_heterozygotes.
    '--------------------------------------------------------------------------------------------
    Public Function HWTestPValueNHets(ByVal NRandomizations As Integer) As Double
        ' Overall test on the total heterozygote count. The observed count is compared with
        ' HexpLevene * NG, the pooled allele list is shuffled NRandomizations times and paired
        ' again, and the result is the fraction of rounds at least as extreme in the observed
        ' direction. NRandomizations must be positive, since it is the divisor at the end.
        Dim TemplistGenotypes() As Integer
        Dim i As Integer
        Dim ExpectedNhets As Double
        Dim NHetsObs, NHetsRand As Integer
        Dim PValue As Double
        Dim irandom As Integer

        ReDim TemplistGenotypes(2 * Me.NGenotypes - 1)
        For i = 0 To Me.NGenotypes - 1
            TemplistGenotypes(2 * i) = Me.mGenotypes(i, 0)
            TemplistGenotypes(2 * i + 1) = Me.mGenotypes(i, 1)
        Next
        NHetsObs = Me.NHetsInList(TemplistGenotypes)
        ExpectedNhets = Me.HexpLevene * Me.NGenotypes
        ' Returns 0.5 at once when the observed count equals the expected one, which can happen
        ' only when the expected value is a whole number.
        If NHetsObs = ExpectedNhets Then
            Return 0.5
        End If

        For irandom = 1 To NRandomizations
            ' The list is not restored between rounds. Every round keeps all allele copies, so
            ' only the pairing changes.
            RandomizeArray(TemplistGenotypes)
            NHetsRand = Me.NHetsInList(TemplistGenotypes)
            If NHetsObs < ExpectedNhets Then
                If NHetsRand <= NHetsObs Then
                    PValue = PValue + 1
                End If
            End If
            If NHetsObs > ExpectedNhets Then
                If NHetsRand >= NHetsObs Then
                    PValue = PValue + 1
                End If
            End If
        Next
        PValue = PValue / NRandomizations

        Return PValue

    End Function
    ''' <summary>
    ''' One line per allele: the ID padded to 4 characters, three spaces, and the frequency to two
    ''' decimals. Alleles seen only once are marked as singletons.
    ''' </summary>
    Public Function AllelefrequenciesToString() As String
        Dim i As Integer
        Dim strLine1, strLine2 As String
        Dim strout As String

        strout = "ALLELE FREQUENCIES" & vbCrLf
        For i = 0 To Me.NAlleles - 1
            strLine1 = Me.mAlleleIDs(i).PadRight(4)
            strLine2 = Format(Me.mAlleleFrequencies(i), "0.00")
            strout = strout + strLine1 + Space(3) + strLine2
            If Me.mAlleleCounts(i) = 1 Then
                strout = strout + " <-- Singleton"
            End If
            strout = strout + vbCrLf
        Next
        Return strout
    End Function
    ''' <summary>
    ''' Observed proportion of heterozygous genotypes, for example 1 of 3 genotypes gives 0.333.
    ''' </summary>
    Public Function Hobs() As Double
        Dim i, i_Nhet As Integer
        For i = 0 To Me.mNGenotypes - 1
            If Me.mGenotypes(i, 0) <> Me.mGenotypes(i, 1) Then i_Nhet = i_Nhet + 1
        Next

        Return i_Nhet / Me.mNGenotypes
    End Function
    Public Function NHeterosObs() As Integer
        Dim i, i_Nhet As Integer
        For i = 0 To Me.mNGenotypes - 1
            If Me.mGenotypes(i, 0) <> Me.mGenotypes(i, 1) Then i_Nhet = i_Nhet + 1
        Next
        Return i_Nhet
    End Function
    ''' <summary>
    ''' Expected heterozygote proportion given the allele counts. NiNj/(2NG-1) is added over every
    ''' pair i &lt; j, then divided by NG, so it equals the heterozygote NexpLevene values summed
    ''' and divided by NG. The function name serves as the accumulator, starting at 0. Example:
    ''' NG=2, Ni=Nj=2 gives (4/3)/2 ≈ 0.667.
    ''' </summary>
    Public Function HexpLevene() As Double
        Dim alleleindex1, alleleindex2 As Integer
        Dim NG As Integer
        Dim Ni, Nj As Integer

        NG = Me.NGenotypes

        For alleleindex1 = 0 To Me.mNAlleles - 1
            Ni = Me.mAlleleCounts(alleleindex1)
            For alleleindex2 = alleleindex1 + 1 To Me.mNAlleles - 1
                Nj = Me.mAlleleCounts(alleleindex2)
                HexpLevene = HexpLevene + (((Ni * Nj) / (2 * NG - 1)))
            Next
        Next
        Return HexpLevene / Me.NGenotypes
    End Function

    '-------------------------------------------------------------------------------
    ' UStat - Calculates the U statistic for the genotypes
    '-------------------------------------------------------------------------------
    Public Function UStat(ByRef GenotypeList() As Integer)
        ' Reads the first NGenotypes pairs of a flat list holding two entries per genotype. It
        ' adds 1/frequency for every homozygous pair and skips pairs containing -1. Example: two
        ' genotypes 12/12 with frequency 0.25 give 8.
        Dim alleleindex1, alleleindex2 As Integer
        Dim igen As Integer
        Dim Usum As Double

        For igen = 0 To Me.NGenotypes - 1
            alleleindex1 = GenotypeList(2 * igen)
            alleleindex2 = GenotypeList(2 * igen + 1)
            If (Not (alleleindex1 = -1 Or alleleindex2 = -1)) Then
                If (alleleindex1 = alleleindex2) Then
                    Usum = Usum + 1 / mAlleleFrequencies(alleleindex1)
                End If
            End If
        Next
        Return Usum
    End Function
    '--------------------------------------------------------------------------------------------
    ' NHetsInList - Returns the number of heterozygotes in a list of genotypes
    '--------------------------------------------------------------------------------------------
    Public Function NHetsInList(ByRef AlleleList() As Integer) As Integer
        ' Reads the first NGenotypes pairs of a flat list with two entries per genotype, so the
        ' list needs at least 2*NG entries. HWTestPValueNHets calls it on both the original and
        ' the shuffled list.
        Dim i, Allele1, Allele2, NHets As Integer
        For i = 0 To Me.NGenotypes - 1
            Allele1 = AlleleList(2 * i)
            Allele2 = AlleleList(2 * i + 1)
            If Allele1 <> Allele2 Then NHets = NHets + 1
        Next
        Return NHets
    End Function
End Class
