using System;
using DP5Engine;
using Xunit;

public class SmokeTests
{
    [Fact]
    public void RegistryKeyMissing()
    {
        Assert.Throws<AppConfigRegKeyException>(() => AppConfig.UserName);
    }
}
