Namespace Alrevo.Calculations
Public Class Interpolate

    ''' <summary>
    ''' Maps l2 from l1..l3 onto r1..r3, e.g. 0, 5, 10, 100, 200 gives 150; equal l1 and l3 return
    ''' r1.
    ''' </summary>
    Public Shared Function SixValues(l1 As Double, l2 As Double, l3 As Double, r1 As Double, r3 As Double) As Double

        If l3 - l1 = 0 Then Return r1
        Return (l2 - l1) / (l3 - l1) * (r3 - r1) + r1

    End Function

    Public Shared Function FourValues(l1 As Double, l2 As Double, r1 As Double) As Double

        ' Rule of three r1·l2/l1; l1 of 0 skips the division.
        If l1 = 0 Then Return (r1 * l2)

        Return (r1 * l2) / l1

    End Function

End Class
End Namespace
