Imports System.Math
Imports HWCheck.Library_selections

Friend Module Library_selections
    'Library of selections related functions

    Public objRandom As New Random(CType(Date.Now.Ticks Mod Integer.MaxValue, Integer))

Sub SwapIntegers(ByRef n1 As Integer, ByRef n2 As Integer)
    'Swaps the values of stored in two integer variables

    Dim nTemp As Integer

    nTemp = n1
    n1 = n2
    n2 = nTemp

End Sub

Sub RandomizeArray(ByRef integers() As Integer)
    'Randomize the order of the integers stored in an array

    Dim i As Integer, ix As Integer

    For i = 0 To UBound(integers)
        ix = RandomInteger(i, UBound(integers))
        SwapIntegers(integers(i), integers(ix))
    Next

End Sub


''' <summary>
''' Random.Next excludes its upper bound, so max + 1 makes max reachable; max must stay below
''' Integer.MaxValue or the addition overflows.
''' </summary>
Function RandomInteger(ByVal min As Integer, ByVal max As Integer) As Integer
    '----------------------------------------------------------

    'PURPOSE
    'Generates a random integer between a specified minimum and maximum

    'INPUT
    'min = minimum integer desired
    'max = maximum integer desired

    'RETURNS
    'An integer greater than of equal to min but less than of equal to max

    'EXAMPLE
    'n = randomInteger(0, 9)
    'Returns integers between 0 and 9
    '----------------------------------------------------------

    'Return a random integer between the specified min and max
    Return objRandom.Next(min, max + 1)

End Function

''' <summary>
''' Returns ln(n!), e.g. n = 3 gives ln 1 + ln 2 + ln 3 = ln 6, about 1.79; zero or negative n
''' gives 0.
''' </summary>
Function LogFactorial(ByVal n As Integer)

    Dim i As Integer
    Dim sum As Double

    If n = 0 Then
        LogFactorial = 0
        Exit Function
    End If

    'Sum the logarithms of integeres between 1 and n
    For i = 1 To n
        sum = sum + Log(i)
    Next i
    LogFactorial = sum

End Function

End Module
