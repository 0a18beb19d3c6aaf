/*
 * The Bikram Sambat conversion on published anchors and month ends, and the licence rules: a
 * used-up trial or a clock set back refuses writes but still allows a backup, and a key of the
 * wrong form is refused. The licence files live in the config folder (XDG_CONFIG_HOME under
 * Mono), the ProgramData folder and the data folder; TestEnv points all three at temp folders, and
 * the licence tests put the files back as they found them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;
using Zenretra.Core;
using Zenretra.Nepali;

namespace Branolio.Tests
{
    public class NepaliLicenseTests
    {
        [Theory]
        [InlineData(2081, 1, 1, "2024-04-13")]
        [InlineData(2082, 1, 1, "2025-04-14")]
        [InlineData(2081, 4, 1, "2024-07-16")]
        [InlineData(2082, 4, 1, "2025-07-17")]
        public void Anchors_convert_both_ways(int y, int m, int d, string ad)
        {
            DateTime a = DateTime.Parse(ad);
            Assert.Equal(a, NepaliDate.ToAD(y, m, d));
            Assert.Equal(string.Format("{0:0000}-{1:00}-{2:00}", y, m, d), NepaliDate.ToBS(a));
            int by, bm, bd;
            NepaliDate.FromAD(a, out by, out bm, out bd);
            Assert.Equal(new[] { y, m, d }, new[] { by, bm, bd });
        }

        [Fact]
        public void Month_and_year_ends_follow_the_table()
        {
            Assert.Equal(31, NepaliDate.DaysInMonth(2081, 3));
            Assert.Equal(32, NepaliDate.DaysInMonth(2082, 3));
            Assert.Equal("2081-03-31", NepaliDate.ToBS(new DateTime(2024, 7, 15)));
            Assert.Equal("2082-03-32", NepaliDate.ToBS(new DateTime(2025, 7, 16)));
            Assert.Equal("2081-12-31", NepaliDate.ToBS(new DateTime(2025, 4, 13)));
            Assert.Equal(new DateTime(1943, 4, 14), NepaliDate.MinAD);
            Assert.Equal("", NepaliDate.ToBS(NepaliDate.MinAD.AddDays(-1)));
            Assert.Equal("", NepaliDate.ToBS((object)"9999-99-99"));
            Assert.Equal("2082-04-01", NepaliDate.ToBS((object)"2025-07-17 10:30:00"));
        }

        [Fact]
        public void TryParseBS_rejects_impossible_dates()
        {
            DateTime ad;
            Assert.False(NepaliDate.TryParseBS("2081-01-33", out ad));
            Assert.False(NepaliDate.TryParseBS("2081-13-01", out ad));
            Assert.False(NepaliDate.TryParseBS("2081-03-32", out ad));   // Ashadh 2081 has 31 days
            Assert.True(NepaliDate.TryParseBS(" 2082-03-32 ", out ad));
            Assert.Equal(new DateTime(2025, 7, 16), ad);
        }

        // ---------------------------------------------------------------- licence

        static string[] LicenceFiles()
        {
            return new[]
            {
                Path.Combine(AppConfig.ConfigDir, "license.dat"),
                Path.Combine(Environment.GetEnvironmentVariable("ProgramData"), "BRANOLIO", "license.dat"),
                Path.Combine(AppConfig.DataFolder, "branolio_license.dat")
            };
        }

        /// <summary>
        /// Runs the body on TestEnv's temp folders with the licence files saved first and put back
        /// after, so other tests keep their trial.
        /// </summary>
        static void WithLicenceFiles(Action body)
        {
            TestEnv.Init();
            Dictionary<string, byte[]> saved = new Dictionary<string, byte[]>();
            foreach (string f in LicenceFiles()) saved[f] = File.Exists(f) ? File.ReadAllBytes(f) : null;
            try { body(); }
            finally
            {
                App.Close();
                foreach (KeyValuePair<string, byte[]> kv in saved)
                    if (kv.Value != null) File.WriteAllBytes(kv.Key, kv.Value);
                    else if (File.Exists(kv.Key)) File.Delete(kv.Key);
                License.Load();
            }
        }

        /// <summary>Rewrites one field in every licence copy.</summary>
        static void SetField(string key, string value)
        {
            foreach (string f in LicenceFiles())
            {
                List<string> lines = new List<string>(File.ReadAllLines(f));
                lines.RemoveAll(l => l.StartsWith(key + "="));
                lines.Add(key + "=" + value);
                File.WriteAllLines(f, lines.ToArray());
            }
        }

        [Theory]
        [InlineData("trial_start")]
        [InlineData("last_seen")]
        public void Read_only_licence_refuses_writes_but_allows_backup(string field)
        {
            WithLicenceFiles(() =>
            {
                License.Load();
                Assert.False(License.ReadOnly);
                TestEnv.NewCompany("Licence Test " + Guid.NewGuid().ToString("N").Substring(0, 6));   // signing in checks the company's licence

                if (field == "trial_start") SetField(field, DateTime.Today.AddDays(-30).ToString("yyyy-MM-dd"));
                else SetField(field, DateTime.Now.AddDays(3).ToString("yyyy-MM-dd HH:mm:ss"));
                License.Load();

                Assert.Equal(field == "trial_start" ? LicenseState.TrialOver : LicenseState.ClockBack, License.State);
                Assert.True(License.ReadOnly);
                BizException x = Assert.Throws<BizException>(() => PartyService.Save(0, "Ram Traders", "", "", "", "", "Customer", 0, "Dr"));
                Assert.Contains("read-only", x.Message);
                Assert.Throws<BizException>(() => CompanyService.Create("Another " + Guid.NewGuid().ToString("N"), "", "", 2082));
                Assert.True(File.Exists(BackupService.Create(null, "readonly")));
            });
        }

        [Fact]
        public void Key_of_the_wrong_form_is_refused()
        {
            WithLicenceFiles(() =>
            {
                License.Load();
                Assert.False(License.IsValidKey("KSAN-1234-ABCDE-FGHIJ"));
                Assert.False(License.IsValidKey("ABCD-12345-ABCDE-FGHIJ"));
                Assert.False(License.IsValidKey("SNVA-12345-ABCDE-FGHI!"));
                Assert.Throws<BizException>(() => License.Activate("KSAN-12345-ABCDE", null));
                Assert.Null(License.Expires);
                Assert.Equal(LicenseState.Trial, License.State);
            });
        }
    }
}
