Namespace Logic.Random
Public Class MersenneTwister19937
    Private Const N As Integer = 624
    ''' <summary>
    ''' The generator's 624-word state.
    ''' </summary>
    Private mt(N - 1) As UInteger

    ''' <summary>
    ''' Seeds the state the standard MT19937 way with the default seed 5489.
    ''' </summary>
    Public Sub New()
        mt(0) = 5489UI
        For i As Integer = 1 To N - 1
            mt(i) = CUInt((1812433253UL * (mt(i - 1) Xor (mt(i - 1) >> 30)) + CULng(i)) And &HFFFFFFFFUL)
        Next
    End Sub
End Class
End Namespace
