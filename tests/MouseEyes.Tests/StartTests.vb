' The tests share the program's singletons (the manager, the licence), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub StartOpensTheEyesWindowAndTheTrialSplash()
        Dim form = Program.Start()

        Assert.True(form.Visible)
        Assert.Contains(form, MouseEyesManager.Instance.GetAllForms())
        Assert.Equal("two_eyes", form.CurrentProfile.Id)
        Assert.Equal(2, form.DrawableControls.Count)
        Assert.Equal(LicenseEffectiveState.Trial, LicenseManager.Instance.EffectiveState)
        Assert.Contains(Application.OpenForms.OfType(Of SplashForm)(), Function(s) s.Visible)
    End Sub

End Class
