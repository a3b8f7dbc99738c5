Imports SOLDEREX.RPA.SPLASH
Imports Xunit

Public Class SplashTests
    <Fact>
    Public Sub ProgressShowsAndHidesTheProgressBar()
        Dim model As New SplashScreenModel()
        Dim changes As New List(Of String)
        AddHandler model.PropertyChanged, Sub(s, e) changes.Add(e.PropertyName)
        model.Progress = 40
        Assert.True(model.ShowProgress)
        ' Progress 100 hides the bar, so ShowProgress flips back to False and is raised again.
        model.Progress = 100
        Assert.False(model.ShowProgress)
        ' Each set raises ShowProgress before Progress: one pair for 40, one for 100.
        Assert.Equal({"ShowProgress", "Progress", "ShowProgress", "Progress"}, changes)
        ' Indeterminate mode shows the bar even while Progress stays at 100.
        model.IsIndeterminate = True
        Assert.True(model.ShowProgress)
        model.IsIndeterminate = False
        Assert.False(model.ShowProgress)
    End Sub
End Class
