using ObleVex.Views;
using Xunit;

namespace ObleVex.Tests;

public class StartTests
{
    [Fact]
    public void FirstStartAsksConsentThenTheServer()
    {
        using var h = new Harness();
        Assert.True(h.Shows("panel_aceptacion"), h.Screen);
        h.Accept();
        Assert.True(h.Shows("panel_ws"), h.Screen);
    }

    [Fact]
    public void LoginShowsTheMenu()
    {
        using var h = new Harness();
        h.Login("worker");
        Assert.IsType<PrincipalPage>(h.Page);
    }
}
