using System.Diagnostics;
using System.IO;
using Xunit;

namespace Enterprise.Tests
{
    // Part 036: the synchronisation program 035 starts reads its .args file and answers with the exit codes 035 reads.
    public class Part036Tests
    {
        static int Run(string args)
        {
            string exe = Path.Combine(TestHost.Out, "Third Party Drivers", "SummerCart", "Warehouse.SummerCartSynchronization.exe");
            File.WriteAllText(exe + ".args", args);
            using (Process p = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false }))
            {
                Assert.True(p.WaitForExit(60000));
                return p.ExitCode;
            }
        }

        [Fact]
        public void AnInvalidHttpAddressGivesMinusTwo()
        {
            Assert.Equal(254, Run(" -sync -agent:Warehouse -groups:1 -http:notaurl -user:u -password:p -lang:EN02 -used:2 -alt:0") & 0xFF);
        }
    }
}
