/*
 * Tests LicenseCheck by running each scenario in a child process of this same assembly, started
 * under mono or under a renamed copy of it. Main dispatches on its first argument. A timer prints
 * the text of any open message box, read by reflection, and closes it; Main then prints "returned"
 * if the call comes back. The tests close the child's stdin and compare its whole stdout. Trial
 * state is checked through Interaction settings, and Date2HEX ordering, user name and language are
 * tested in-process.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Xunit;
using L = LicenseCheck.LicenseCheck;

// The child process of the tests: runs one scenario; a timer prints the text of the message box shown and closes it.
static class Program
{
    static void Main(string[] a)
    {
        // A Windows Forms timer ticks only while a message loop runs, such as the modal loop of a
        // shown message box. So text is printed only when the tested call shows one.
        var t = new Timer { Interval = 200, Enabled = true };
        t.Tick += (s, e) =>
        {
            if (Application.OpenForms.Count == 0) return;
            var f = Application.OpenForms[0];
            Console.WriteLine(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
            f.Close();
        };
        if (a[0] == "checkserver") new L().CheckServer(1, a[1]);
        if (a[0] == "trial") { string k = a[1], u = a[2]; new L().CheckRegistry(ref k, ref u); }
        // Waits on stdin so the first instance stays alive while a second one starts.
        if (a[0] == "dual") { L.DualProcessKill(); Console.WriteLine("alive"); Console.ReadLine(); }
        Console.WriteLine("returned");
    }
}

public class LicenseCheckTests
{
    static Process Start(string launcher, string args) => Process.Start(new ProcessStartInfo(launcher, "\"" + typeof(Program).Assembly.Location + "\" " + args)
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true });

    static string Run(string launcher, string args)
    {
        var p = Start(launcher, args);
        // With stdin closed, a child's ReadLine returns at once, so the output can be read to its
        // end.
        p.StandardInput.Close();
        return p.StandardOutput.ReadToEnd();
    }

    /// <summary>
    /// Ordinal less-than on the object that Date2HEX returns.
    /// </summary>
    static bool Lower(object a, string b) => string.CompareOrdinal((string)a, b) < 0;

    [Fact]
    public void CheckServerRefusesMissingAndInvalidLicence()
    {
        string dir = Directory.CreateDirectory(Path.GetTempPath() + "lictest").FullName + "/", lic = dir + "LicenseCheck.Tests.License";
        File.Delete(lic);
        // No "returned" follows the message, so after this box the child ends without CheckServer
        // returning.
        Assert.Equal("no license available\r\n\n", Run("mono", "checkserver " + dir));
        File.WriteAllText(lic, "\u0003abc\u0003def\u0003ghi");
        Assert.Equal("invalid license\r\n\n", Run("mono", "checkserver " + dir));
        File.WriteAllText(lic, "\u0009abc");
        Assert.Equal("invalid license\r\n\n", Run("mono", "checkserver " + dir));
    }

    [Fact]
    public void TrialRecordedRefusedWhenOverAndDeleted()
    {
        string key = "lctest", user = "tester", app = "LCTEST.DALTANOR.TESTER";
        new L().DeleteRegistry(ref key, ref user);
        Assert.Equal("returned\n", Run("mono", "trial lctest tester"));
        string s = Interaction.GetSetting(app, "Section", "Key").Replace("EXEC", "");
        // Date2HEX orders later dates lower, so these two checks place the stored expiry between
        // 29 and 31 days from now.
        Assert.True(Lower(L.Date2HEX(DateTime.Now.AddDays(31)), s) && !Lower(L.Date2HEX(DateTime.Now.AddDays(29)), s));
        Assert.Equal("returned\n", Run("mono", "trial lctest tester"));
        // An expiry set to yesterday makes the next run show the time-over box and not return.
        Interaction.SaveSetting(app, "Section", "Key", "EXEC" + L.Date2HEX(DateTime.Now.AddDays(-1)));
        Assert.Equal("License: Sorry, the test time is over!\r\n\n", Run("mono", "trial lctest tester"));
        new L().DeleteRegistry(ref key, ref user);
        Assert.Equal("", Interaction.GetSetting(app, "Section", "Key"));
    }

    [Fact]
    public void Date2HEXOrdersLaterDatesLower()
    {
        // Starting at 23:59 on the last day of the year, the chained steps cross minute, hour,
        // day, month and year boundaries. For example, +1 minute gives 00:00 on the next year's
        // first day.
        var d = new DateTime(2024, 12, 31, 23, 59, 0);
        foreach (var later in new[] { d.AddMinutes(1), d.AddMinutes(2), d.AddHours(2), d.AddDays(2), d.AddMonths(2), d.AddYears(2) })
        {
            Assert.True(Lower(L.Date2HEX(later), (string)L.Date2HEX(d)), later.ToString());
            d = later;
        }
    }

    [Fact]
    public void UserNameAndLanguage()
    {
        Assert.Equal(Environment.UserName.ToUpper(), L.GetUserName());
        var c = CultureInfo.CurrentCulture;
        foreach (var cl in new[] { "en-US E", "de-CH G", "fr-CH F", "it-CH I", "es-ES E" })
        {
            // Each entry holds the culture name in its first five characters and the expected
            // letter at index 6. es-ES falls back to E.
            CultureInfo.CurrentCulture = new CultureInfo(cl.Remove(5));
            Assert.Equal(cl[6], L.GetUserLang());
        }
        CultureInfo.CurrentCulture = c;
    }

    [Fact]
    public void DualProcessKillEndsTheSecondInstance()
    {
        // Mono names another process after its binary (mono-sgen), only itself after its assembly: the
        // instances run under a copy of mono named like the program, as its own .exe is on Windows.
        string mono = Path.GetTempPath() + "LicenseCheck.Tests";
        // The copy is made once and reused on later runs.
        if (!File.Exists(mono)) File.Copy(Process.GetCurrentProcess().MainModule.FileName, mono);
        var first = Start(mono, "dual");
        Assert.Equal("alive", first.StandardOutput.ReadLine());
        // The second instance prints nothing, so it ends before writing "alive".
        Assert.Equal("", Run(mono, "dual"));
        first.StandardInput.Close();
        Assert.Equal("returned", first.StandardOutput.ReadLine());
    }
}
