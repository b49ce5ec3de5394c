public class SmokeTests
{
    [Fact]
    public void InstallerWithoutArgumentShowsMessage()
    {
        var r = Harness.RunExe(Harness.Exe("002_ServiceInstaller", "ServiceInstaller"), null);
        Assert.Equal(1, r.Boxes);
        Assert.Equal(0, r.ExitCode);
    }
}
