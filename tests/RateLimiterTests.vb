Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

Public Class RateLimiterTests

    <Fact>
    Public Sub BlocksTheRequestPastTheLimitPerId()
        Dim limiter As New clsServerRateLimiter With {.RequestsPerSecond = 1000, .RequestsPerMinute = 2, .Enabled = True}
        ' Counts include the current request: a limit of 2 allows two calls and blocks the third.
        Assert.False(limiter.IsRateLimited("a"))
        Assert.False(limiter.IsRateLimited("a"))
        Assert.True(limiter.IsRateLimited("a"))
        ' Other ids and empty ids are counted apart.
        Assert.False(limiter.IsRateLimited("b"))
        Assert.False(limiter.IsRateLimited(""))
        limiter.Enabled = False
        Assert.False(limiter.IsRateLimited("a"))
    End Sub

End Class
