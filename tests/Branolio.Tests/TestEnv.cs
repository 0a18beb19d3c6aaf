/*
 * Shared test setup. Every test runs on temp folders: the config folder (XDG_CONFIG_HOME under
 * Mono), the machine-wide licence folder (ProgramData) and the data folder, with the licence in
 * its trial. A company is made and opened by the program's own start steps: CompanyService.Create,
 * Program.OpenCompany (App.Open, Schema.Validate, Schema.Create) and Program.SignIn. App.Db and
 * App.Session are process-wide, so the tests of this assembly run one at a time.
 */
using System;
using System.IO;
using Xunit;
using Zenretra.Core;
using Zenretra.UI;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Branolio.Tests
{
    public static class TestEnv
    {
        /// <summary>This run's temp folder; config, programdata and data live below it.</summary>
        public static string Root { get; private set; }

        /// <summary>Points config, ProgramData and the data folder at temp folders and loads the licence (trial); safe to call from every test.</summary>
        public static void Init()
        {
            string temp = Path.GetFullPath(Path.GetTempPath());
            if (Root == null) Root = Path.Combine(temp, "branolio-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Root);
            if (!Path.GetFullPath(AppConfig.ConfigDir).StartsWith(temp)) Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
            if (!(Environment.GetEnvironmentVariable("ProgramData") ?? "").StartsWith(temp)) Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Root, "programdata"));
            // never run against the user's real configuration
            if (!Path.GetFullPath(AppConfig.ConfigDir).StartsWith(temp)) throw new InvalidOperationException("The config folder is not a temp folder: " + AppConfig.ConfigDir);
            string data = AppConfig.DataFolder;
            if (string.IsNullOrEmpty(data) || !Path.GetFullPath(data).StartsWith(temp)) AppConfig.DataFolder = Path.Combine(Root, "data");
            Directory.CreateDirectory(AppConfig.DataFolder);
            License.Load();
        }

        /// <summary>Creates a company for the current BS fiscal year, opens it as the start code does and signs in as admin/admin; returns its folder.</summary>
        public static string NewCompany(string name = null)
        {
            Init();
            App.Session = null;
            App.Close();
            string folder = CompanyService.Create(name ?? "Test Co " + Guid.NewGuid().ToString("N").Substring(0, 8), "Kathmandu", "", FiscalYearService.CurrentBsYearGuess());
            string bad = Program.OpenCompany(folder);
            if (bad != null) throw new InvalidOperationException(bad);
            SignIn("admin", "admin");
            return folder;
        }

        /// <summary>Signs in through the start code (session, permissions, fiscal year, LOGIN audit); throws when refused.</summary>
        public static Session SignIn(string username, string password)
        {
            Session s = Program.SignIn(username, password);
            if (s == null) throw new InvalidOperationException("Login refused for " + username);
            return s;
        }
    }
}
