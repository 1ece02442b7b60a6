Imports System.Drawing

Public Class HaloMath

#Region "Methods"

    ''' <summary>
    ''' Both bounds are inclusive: with Low 1 and High 6, Rnd in [0,1) scales to [0,6), Int floors
    ''' that to 0-5, and adding 1 gives 1-6.
    ''' </summary>
    Public Shared Function Rand(ByVal Low As Long, ByVal High As Long) As Long
        ' Initialize the random-number Generator.
        Randomize()
        ' Generate random value between Low and High.
        Return CLng(Int((High - Low + 1) * Rnd()) + Low)
    End Function

    'This function is for randomly coloring the halobsp in Scenario view
    Public Shared Function RandomRGBColor(ByVal x As Integer) As System.Drawing.Color
        ' Seeding with x*4 makes the same x always give the same colour. Each component is 0-254.
        Dim Rnd As System.Random = New System.Random(x * 4)
        Return System.Drawing.Color.FromArgb(Rnd.Next(0, 255), Rnd.Next(0, 255), Rnd.Next(0, 255))
    End Function

#End Region

End Class
