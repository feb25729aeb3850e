Namespace Logic.Random
''' <summary>
''' Empty class that declares no fields, methods or state.
''' </summary>
Public Class MersenneTwister19937
End Class
End Namespace
