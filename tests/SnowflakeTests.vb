Imports Xunit

''' <summary>
''' Runs cSnowflake movement and collision checks as inline-data theories, with a new flake for each
''' row.
''' </summary>
Public Class SnowflakeTests
    <Theory>
    <InlineData(10, 300, -10, 0, False)>
    <InlineData(790, 300, 10, 0, False)>
    <InlineData(400, 590, 0, 10, False)>
    <InlineData(400, 5, 0, -20, True)>
    Public Sub MoveRetiresPastLeftRightAndBottomButNotTop(ByVal x As Integer, ByVal y As Integer, ByVal xSpd As Integer, ByVal ySpd As Integer, ByVal kept As Boolean)
        Dim flake As New cSnowflake(5, x, y)
        flake.XSpd = xSpd
        flake.YSpd = ySpd
        ' Only the upward row expects true.
        Assert.Equal(kept, flake.fnMove())
    End Sub

    <Theory>
    <InlineData(100, 1)>
    <InlineData(130, 90)>
    <InlineData(150, 0)>
    Public Sub CollideGivesHitNearMissOrNothing(ByVal cursorX As Integer, ByVal expected As Integer)
        ' Size 3, Radius 2, centre (100,100): a hit below (2+12)^2 = 196, then (d+1)/10 up to d = 2499.
        Dim flake As New cSnowflake(3, 98, 98)
        ' At x 130 the squared distance is 900, and 901/10 with the fraction dropped gives 90. At
        ' x 150 the squared distance is 2500, which is beyond the near-miss range.
        Assert.Equal(expected, flake.fnCollide(cursorX, 100))
    End Sub
End Class
