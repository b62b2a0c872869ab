using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace cpupdater.Tests
{
    public class UpdaterTests
    {
        // The native cpupdater.exe that the build puts in the product folder, bin/ at the top.
        static readonly string Product = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../bin"));

        // Runs a copy of cpupdater.exe put in folder, from the working folder given, to its end.
        static void RunCopy(string folder, string workingDirectory)
        {
            File.Copy(Path.Combine(Product, "cpupdater.exe"), Path.Combine(folder, "cpupdater.exe"));
            var info = new ProcessStartInfo(Path.Combine(folder, "cpupdater.exe")) { UseShellExecute = false, WorkingDirectory = workingDirectory };
            info.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + Path.Combine(folder, "events");
            Process.Start(info).WaitForExit();
        }

        [Fact]
        public void WithoutAnInstallerItOnlyLogsThatNoneIsPresent()
        {
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(folder);
            RunCopy(folder, folder);

            Assert.Equal("CirrusPrint Client update: no installer present\r\n", File.ReadAllText(Path.Combine(folder, "cpupdater.log")));
            Assert.Equal(new[] { "cpupdater.exe", "cpupdater.log" }, Array.ConvertAll(Directory.GetFiles(folder), Path.GetFileName));
        }

        [Fact]
        public void FromAnotherFolderItFindsTheInstallerInItsOwn()
        {
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(folder, "updates"));
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cp30c.setup.exe"), Path.Combine(folder, "updates", "cp30c.setup.exe"));
            RunCopy(folder, Path.GetTempPath());

            // The run goes on to write its copy, which then carries out the update.
            Assert.True(File.Exists(Path.Combine(folder, "cpupdater.temp.exe")));
        }

        // The runner is started with "-parallel none -noshadow" (build.sh).
        [Fact]
        public void ArgumentsMatchEitherPrefixAndTakeTheNextValue()
        {
            Assert.True(Module1.ArgExists("/NoShadow"));
            Assert.True(Module1.ArgExists("parallel"));
            Assert.False(Module1.ArgExists("shadow"));
            Assert.Equal("none", Module1.ArgValue("-parallel"));
            Assert.Equal("", Module1.ArgValue("noshadow"));
        }
    }
}
