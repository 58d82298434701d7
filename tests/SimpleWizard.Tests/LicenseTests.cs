using System;
using System.IO;
using Simple.Wizard;
using SimpleRegister;
using Xunit;

// UserSettings holds a WPF field (System.Windows.Visibility), so it can't be loaded under Mono;
// the licence check that its licence page runs for each product can.
public class LicenseTests
{
    static LicenseTests()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "sw-" + Guid.NewGuid().ToString("N")));
    }

    [Fact]
    public void EveryProductStaysNotActivatedAfterRegistration()
    {
        foreach (SimpleProgram program in Enum.GetValues(typeof(SimpleProgram)))
        {
            using (var license = new SimpleProgramLicense(program, AppDomain.CurrentDomain.BaseDirectory))
            {
                license.ShowRegistration(true);
                license.CheckLicense();
                Assert.False(license.IsActivated, program.ToString());
                Assert.NotEqual(LicenseStatus.Activated, license.Status);
                Assert.False(license.IsTrial || license.IsFull || license.IsOCR || license.IsServer, program.ToString());
            }
        }
    }
}
