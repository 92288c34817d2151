using System;
using System.IO;
using System.Reflection;
using JalreTia;
using Xunit;
namespace Enterprise.Tests
{
    public class Part024Debug
    {
        [Fact]
        public void Dbg()
        {
            string root = Path.Combine(Path.GetTempPath(), "p024dbg" + Guid.NewGuid().ToString("N"));
            var m = typeof(Part024Tests).GetMethod("Ftp", BindingFlags.NonPublic | BindingFlags.Static);
            var p = (System.Diagnostics.Process)m.Invoke(null, new object[] { root });
            string r = "";
            try { var f = new JalreTia.Managers.FtpClient("127.0.0.1:40240", "nav", "Pass-024"); f.Login(); r += "login;"; f.ChangeDir("in"); r += "cd;"; File.WriteAllText(root + "x.txt", "x"); f.Upload(root + "x.txt"); r += "up;"; }
            catch (Exception e) { r += e.ToString(); }
            finally { p.Kill(); }
            Assert.Equal("", r + p.StandardError.ReadToEnd());
        }
    }
}
