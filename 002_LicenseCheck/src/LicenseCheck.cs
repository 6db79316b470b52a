/*
 * Validates an application license file at startup and ends the process with a message box
 * whenever a check fails. CheckServer reads "<ProductName>.License" from the given folder or the
 * startup folder. It splits the file into length-prefixed fields and passes the first two to
 * Password2Encrypt.Password.PWD4Test. It then checks the product name, the user count and the
 * version prefix from the returned fields. Demo licenses go on to CheckRegistry, which keeps a
 * per-user, per-key expiry stamp in the VB settings store. ABEND is the shared failure path and
 * never returns, because it kills the current process.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Security.Principal;
using System.Windows.Forms;
using System.Threading;


namespace LicenseCheck
{

    public class LicenseCheck
    {

        /// <summary>
        /// Set by CheckServer as "field4 (version)", then the license type and the maximum user
        /// count, with char 1 between the three parts.
        /// </summary>
        public string licinfo;

        public LicenseCheck()
        {
        }

        /// <summary>
        /// Returns Application.ProductVersion when the license passes or a development build is
        /// detected; every failure ends the process instead of returning. inUse is the current user
        /// count checked against the licensed maximum.
        /// </summary>
        public string CheckServer(int inUse, string licpath = "")
        {
            string a_string;
            string userName = GetUserName();

            a_string = Application.ProductVersion;
            if (licpath == "")
            {
                licpath = Application.StartupPath + "\\";
            }
            var prodname = Application.ProductName;

            try
            {
                string licfile = licpath + prodname + ".License";
                if (!File.Exists(licfile))
                {
                    // With no license file, a run from a "\<product>\bin\" folder is accepted as
                    // development.
                    if (Check4Development(ref licpath, ref prodname))
                    {
                        return a_string;
                    }
                    else
                    {

                        ABEND("no license available");
                    }
                }

                string errmsg = "invalid license";

                var thumb = new ArrayList();

                StreamReader fs = new StreamReader(licfile);
                string licstring;
                licstring = fs.ReadToEnd();
                fs.Close();

                int i = 0;
                try
                {
                    // Each field is one character whose code gives the field length, followed by
                    // that many characters. For example, a character with code 3 followed by "abc"
                    // adds "abc" and advances i by 4. A length running past the end throws and
                    // ends in ABEND.
                    while (i < licstring.Length - 1)
                    {
                        int hexn = (int)Strings.AscW(licstring.Substring(i, 1));
                        thumb.Add(licstring.Substring(i + 1, hexn));
                        i = i + (hexn + 1);
                    }
                }
                catch (Exception ex)
                {
                    ABEND(errmsg);
                }
                if (thumb.Count != 3)
                {
                    ABEND(errmsg);
                }
                string bla = Conversions.ToString(thumb[0]);
                string thumb_string = Conversions.ToString(thumb[1]);
                // Both values are passed by reference and written back, so bla afterwards holds
                // the content that is split into fields below.
                bool ok = Password2Encrypt.Password.PWD4Test(ref bla, ref thumb_string);
                thumb[1] = thumb_string;
                thumb[0] = bla;
                if (!ok)
                {
                    ABEND(errmsg);
                }
                thumb.Clear();
                // The content is separated by char 1: index 0 is the product name, 1 the maximum
                // users, 2 the license version, 3 the license type and 4 a key used for demo
                // tracking.
                foreach (string item in bla.Split((char)1))
                {
                    thumb.Add(item);
                }
                licinfo = thumb[4] + " (" + thumb[2] + ")" + (char)1 + thumb[3] + (char)1 + thumb[1];
                if (thumb[0].ToString().ToUpper() != prodname.ToUpper())
                {
                    ABEND(errmsg);
                }
                if (inUse > Conversions.ToDouble(thumb[1]))
                {
                    ABEND("License for maximally " + thumb[1] + " users");
                }
                string[] cServerLic = a_string.Split(new char[] { '.' });
                string[] cSubVersion = (string[])NewLateBinding.LateGet(thumb[2], null, "Split", new object[] { "." }, null, null, null);
                string cSWVersion = "";
                string cLicVersion = "";
                foreach (string item in cServerLic)
                {
                    cSWVersion += item;
                }
                foreach (string item in cSubVersion)
                {
                    cLicVersion += item;
                }
                int i2;
                for (i2 = 0; i2 <= cLicVersion.Length - 1; i2++)
                {
                    if (i2 > cSWVersion.Length - 1)
                    {
                        break;
                    }
                    if (cLicVersion.Substring(i2, 1) != cSWVersion.Substring(i2, 1))
                    {
                        ABEND("Version: License " + thumb[2] + " does not fit with software " + a_string);
                    }
                }
                // Only a license type of "DEMO", in any case, starts the trial-period tracking.
                if (thumb[3].ToString().ToUpper() == "DEMO")
                {
                    thumb_string = Conversions.ToString(thumb[4]);
                    CheckRegistry(ref thumb_string, ref userName);
                    thumb[4] = thumb_string;
                    Interaction.MsgBox("Trial license active");
                }
            }
            catch (Exception ex)
            {
                ABEND("LicenseCheck(1) " + ex.Message);
            }

            return a_string;
        }

        /// <summary>
        /// On the first run, it stores "EXEC" plus the Date2HEX stamp of now plus 30 days. On later
        /// runs, it compares the current stamp ordinally with the stored one and ends the process
        /// when the current stamp sorts lower. A missing setting returns "FALSE", which takes the
        /// save branch.
        /// </summary>
        public void CheckRegistry(ref string lickey, ref string user)
        {
            try
            {
                var s = Interaction.GetSetting(MakeAppname(ref lickey, ref user).ToString(), "Section", "Key", "FALSE");
                if (s.Substring(0, 4) == "EXEC")
                {
                    s = s.Substring(Strings.Len("EXEC"), s.Length - Strings.Len("EXEC"));
                    if (string.CompareOrdinal(Date2HEX(DateAndTime.Now).ToString(), s) < 0)
                    {
                        ABEND("License: Sorry, the test time is over!");
                    }
                }
                else
                {
                    Interaction.SaveSetting(MakeAppname(ref lickey, ref user).ToString(), "Section", "Key", "EXEC" + Date2HEX(DateAndTime.DateAdd("d", 30.0, DateAndTime.Now)));
                }
            }
            catch (Exception ex)
            {
                ABEND("CheckRegistry(1) " + ex.Message);
            }
        }

        private object MakeAppname(ref string lickey, ref string user)
        {
            return Strings.UCase(lickey) + ".DALTANOR." + Strings.UCase(user);
        }

        /// <summary>
        /// Each date part is subtracted from a fixed maximum before hex conversion, so later dates
        /// give smaller numbers. For example, year 2024 gives 9999-2024=7975, written as "1F27".
        /// Month and day are joined as two-digit complements, as are hour and minute.
        /// </summary>
        public static object Date2HEX(DateTime dt)
        {
            object ret = Conversion.Hex(9999 - DateAndTime.DatePart("yyyy", dt, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) + "-";
            ret = ret + Conversion.Hex(Conversions.ToString(99 - DateAndTime.DatePart("m", dt, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) + Conversions.ToString(99 - DateAndTime.DatePart("d", dt, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))) + "-";
            ret = ret + Conversion.Hex(Conversions.ToString(99 - DateAndTime.DatePart("h", dt, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) + Conversions.ToString(99 - DateAndTime.DatePart("n", dt, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)));
            return ret;
        }

        /// <summary>
        /// Removes the whole "Section" for this key and user, which resets the trial stamp; errors
        /// are ignored.
        /// </summary>
        public void DeleteRegistry(ref string lickey, ref string user)
        {
            try
            {
                Interaction.DeleteSetting(MakeAppname(ref lickey, ref user).ToString(), "Section", null);
            }
            catch (Exception ex)
            {
            }
        }

        public static void DualProcessKill()
        {
            var Current = Process.GetCurrentProcess();
            // GetUpperBound(0) > 0 means at least two processes share this name, so the newer
            // caller kills itself.
            if (Process.GetProcessesByName(Current.ProcessName).GetUpperBound(0) > 0)
                Current.Kill();
        }

        /// <summary>
        /// An empty message kills the process silently. Otherwise the last VB Err description is
        /// appended before the kill.
        /// </summary>
        public static void ABEND(string msg)
        {
            if (msg != "")
                Interaction.MsgBox(msg + "\r\n" + Information.Err().Description, MsgBoxStyle.Critical | MsgBoxStyle.MsgBoxSetForeground, null);
            Process.GetCurrentProcess().Kill();
        }

        public static string GetUserName()
        {
            AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal);
            string a = Strings.UCase(((WindowsIdentity)((WindowsPrincipal)System.Threading.Thread.CurrentPrincipal).Identity).Name);
            // Keeps only the part after the last backslash, so "DOMAIN\USER" becomes "USER".
            foreach (string item in a.Split(new char[] { '\\' }))
            {
                a = item;
            }
            return a;
        }

        public static char GetUserLang()
        {
            // Uses the first two letters of the culture name and falls back to 'E' for any
            // unlisted language.
            switch (Thread.CurrentThread.CurrentCulture.Name.Substring(0, 2))
            {
                case "en":
                    return 'E';
                case "de":
                    return 'G';
                case "fr":
                    return 'F';
                case "it":
                    return 'I';
                default:
                    return 'E';
            }
        }

        private bool Check4Development(ref string licpath, ref string prodname)
        {
            string cDevMask = "\\" + prodname + "\\bin\\";
            // The match is case-insensitive on both sides.
            if (licpath.ToLower().IndexOf(cDevMask.ToLower()) < 0)
            {
                return false;
            }
            else
            {
                Interaction.MsgBox("development without a license");
                return true;
            }
        }

    }
}
