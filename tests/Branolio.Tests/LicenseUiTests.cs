/*
 * LicenseUi.ActivateKey with an empty key, a key of the wrong form and a well-formed key: each is
 * refused with its own message and the licence stays in its trial. ActivateKey reports through
 * message boxes, so it runs on its own STA thread while a timer reads and closes each box (Mono's
 * message box is a Form; this needs a display, e.g. xvfb-run).
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using Zenretra.Core;
using Zenretra.UI;

namespace Branolio.Tests
{
    public class LicenseUiTests
    {
        /// <summary>
        /// Runs ActivateKey and returns its result with the text of every message box it showed.
        /// </summary>
        static bool Activate(string key, List<string> shown)
        {
            bool result = true;
            Exception err = null;
            Thread t = new Thread(() =>
            {
                System.Windows.Forms.Timer timer = null;
                try
                {
                    timer = new System.Windows.Forms.Timer { Interval = 50 };
                    timer.Tick += delegate
                    {
                        foreach (Form f in new List<Form>(Forms()))
                        {
                            // Only message boxes: a window another test left open (such as
                            // the print progress) is not ActivateKey's.
                            FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                            if (text == null) continue;
                            shown.Add((string)text.GetValue(f));
                            f.Close();
                        }
                    };
                    timer.Start();
                    result = LicenseUi.ActivateKey(null, key);
                }
                catch (Exception x) { err = x; }
                finally { if (timer != null) { timer.Stop(); timer.Dispose(); } }
            });
            t.SetApartmentState(ApartmentState.STA);
            t.IsBackground = true;
            t.Start();
            Assert.True(t.Join(30000), "ActivateKey did not return");
            if (err != null) throw err;
            return result;
        }

        static IEnumerable<Form> Forms()
        {
            foreach (Form f in Application.OpenForms) yield return f;
        }

        [Theory]
        [InlineData("", "Please enter the product key")]
        [InlineData("KSAN-1234-ABCDE", "not valid")]
        [InlineData("ksan-12345-abcde-fghij", "did not accept")]
        public void No_key_activates_and_the_trial_stays(string key, string message)
        {
            TestEnv.Init();
            Assert.Equal(LicenseState.Trial, License.State);
            List<string> shown = new List<string>();
            Assert.False(Activate(key, shown));
            Assert.Single(shown);
            Assert.Contains(message, shown[0]);
            Assert.Equal(LicenseState.Trial, License.State);
            Assert.True(License.IsTrial);
            Assert.Null(License.Expires);
            Assert.Empty(License.UsedKeys);
        }
    }
}
