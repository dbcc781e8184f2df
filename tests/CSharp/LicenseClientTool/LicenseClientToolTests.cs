/*
 * Drives the license client form through reflection. Get reads private controls and fields, Call
 * runs private handlers, and AnsweringDialogs records each modal dialog a handler opens, answers
 * it and closes it. Each test starts and ends with the licence registry key removed from the
 * current user's hive. Settings that one form saves with btnOK_Click are therefore read back only
 * by a later form in the same test, through Loaded. The tests cover host IDs, the licence version
 * check, saving node-locked and server settings, the -d start option, borrowing, and the options
 * behind the password.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Windows.Forms;
using LicenseManager;
using Microsoft.Win32;
using Xunit;
using Tool = LicenseClientTool.LicenseClientTool;

namespace Program.Tests.LicenseClientTool
{
    // The jobs of LicenseClientTool.exe, run through the form's own handlers. Dialogs that a handler opens
    // are answered by a timer on the same thread (their modal loops keep it ticking). The collection is the one of
    // the other WinForms tests: Mono posts every form's async completions to the first thread that used WinForms.
    [Collection("TruePlanning registry")]
    public class LicenseClientToolTests : IDisposable
    {
        /// <summary>
        /// Values left by another test or a real installation would otherwise decide what
        /// LicenseClientTool_Load shows; the false argument keeps a missing key from throwing.
        /// </summary>
        public LicenseClientToolTests()
        {
            Registry.CurrentUser.DeleteSubKeyTree(CPLicenseManager.REGISTRY_KEY, false);
        }

        /// <summary>
        /// Removes what this test saved, so the next test in the shared collection starts from
        /// nothing.
        /// </summary>
        public void Dispose()
        {
            Registry.CurrentUser.DeleteSubKeyTree(CPLicenseManager.REGISTRY_KEY, false);
        }

        /// <summary>
        /// Reads an instance field by name, public or not, and casts it to T. A misspelt name makes
        /// GetField return null, so the test fails with a NullReferenceException.
        /// </summary>
        static T Get<T>(object form, string name)
        {
            return (T)form.GetType().GetField(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).GetValue(form);
        }

        /// <summary>
        /// When no arguments are given and the method takes two parameters, it is treated as an
        /// event handler and gets the form as sender and EventArgs.Empty.
        /// </summary>
        static object Call(object form, string name, params object[] args)
        {
            MethodInfo method = form.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            if (args.Length == 0 && method.GetParameters().Length == 2)
                args = new object[] { form, EventArgs.Empty };
            return method.Invoke(form, args);
        }

        // A control's text and its children's; Mono's message box paints its message, kept in a field.
        static string AllText(Control control)
        {
            // Null string fields join as empty lines. The recursion visits every child control, so
            // a child's texts follow its parent's.
            IEnumerable<string> painted = control.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(control));
            return control.Text + "\n" + string.Join("\n", painted.Concat(control.Controls.Cast<Control>().Select(AllText)));
        }

        // Runs the action; each dialog it opens goes to answer, then is closed. Returns the dialogs' texts in order.
        // The answer runs after the tick, as Mono fires no tick while one is running.
        static List<string> AnsweringDialogs(Action action, Action<Form> answer = null)
        {
            List<string> seen = new List<string>();
            HashSet<Form> handled = new HashSet<Form>();
            // A WinForms timer, ticking every 200 ms. With the 50-tick limit below, the action
            // gets about ten seconds before every open form is closed.
            Timer timer = new Timer { Interval = 200 };
            int ticks = 0;
            timer.Tick += (s, e) =>
            {
                if (++ticks > 50)   // the job hangs: end it so that the test fails instead
                {
                    foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                        form.Close();
                    return;
                }
                // Only a visible modal form is taken. The form under test is never shown by these
                // tests, so it is not picked.
                Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
                // handled.Add is false for a dialog already recorded, so a dialog still open on
                // later ticks is recorded and answered only once.
                if (dialog == null || !handled.Add(dialog))
                    return;
                seen.Add(dialog.GetType().Name + ": " + AllText(dialog));
                dialog.BeginInvoke((Action)(() =>
                {
                    answer?.Invoke(dialog);
                    // The answer may already have closed or hidden the dialog; then it is left
                    // alone.
                    if (!dialog.IsDisposed && dialog.Visible)
                        dialog.Close();
                }));
            };
            timer.Start();
            // The timer is stopped even when the action throws, so no tick reaches the next test.
            try { action(); }
            finally { timer.Stop(); timer.Dispose(); }
            return seen;
        }

        /// <summary>
        /// The form is never shown, so its Load handler is called by hand. The read-back tests rely
        /// on that handler filling the controls from what is stored.
        /// </summary>
        static Tool Loaded()
        {
            Tool form = new Tool();
            Call(form, "LicenseClientTool_Load");
            return form;
        }

        [Fact]
        public void ShowsHostIdsAndCopiesThem()
        {
            using (Tool form = Loaded())
            {
                TextBox hostIds = Get<TextBox>(form, "txtBoxHostIds");
                Assert.StartsWith("Host name: " + Dns.GetHostName(), hostIds.Text);
                // The copied text must equal the whole box, not just the host name line.
                Call(form, "btnCopy_Click");
                Assert.Equal(hostIds.Text, Clipboard.GetText());
            }
        }

        [Fact]
        public void ImportChecksTheLicenceVersionAgainstTheApplications()
        {
            using (Tool form = Loaded())
            {
                string current = CPLicenseManager.GetCurrentVersion();
                // CheckValidVersion takes the VERSION= value of the licence text, compares it with
                // GetCurrentVersion and returns an enum-like result. If the current version were
                // 16.1, the third case would check 17.0 (Greater), 0.9 gives Less, and text with
                // no VERSION line gives Blank.
                Func<string, string> check = content => Call(form, "CheckValidVersion", content).ToString();
                Assert.Equal("VersionEqual", check("FEATURE a\nVERSION=" + current + "\n"));
                Assert.Equal("VersionLess", check("VERSION=0.9"));
                Assert.Equal("VersionGreater", check("VERSION=" + (int.Parse(current.Split('.')[0]) + 1) + ".0"));
                Assert.Equal("VersionBlank", check("FEATURE a"));
            }
        }

        [Fact]
        public void OkWritesTheNodeLockedFileAndTheNextStartReadsItBack()
        {
            // A unique file name, removed in finally, so repeated or parallel runs do not collide.
            string licenseFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".lic");
            File.WriteAllText(licenseFile, "VERSION=1.0\n");
            try
            {
                using (Tool form = Loaded())
                {
                    Get<TextBox>(form, "txtBoxLicensePath").Text = licenseFile;
                    // The content is set by hand in place of an import; the second form must show
                    // the same text after it loads.
                    form.m_licenseContent = "VERSION=1.0\n";
                    Call(form, "btnOK_Click");
                }
                // A new form reads only what was stored, so matching values prove that OK saved
                // the path, the node-locked choice and the content.
                using (Tool form = Loaded())
                {
                    Assert.Equal(licenseFile, Get<TextBox>(form, "txtBoxLicensePath").Text);
                    Assert.True(Get<RadioButton>(form, "radioBtnNodeLocked").Checked);
                    Assert.Equal("VERSION=1.0\n", form.m_licenseContent);
                }
            }
            finally { File.Delete(licenseFile); }
        }

        [Fact]
        public void OkWritesServerAndPortOnceValidAndTheNextStartReadsThemBack()
        {
            // The options (behind the password) allowed server licences.
            CPLicenseManager.WriteLicenseInfoToRegistry(CPLicenseManager.LICENSETYPE_STRING_NODELOCKED_M, "", "", "", false, true, "");
            using (Tool form = Loaded())
            {
                Get<RadioButton>(form, "radioBtnServer").Checked = true;
                Get<TextBox>(form, "txtBoxServerName").Text = "localhost";
                Get<TextBox>(form, "txtBoxPortNumber").Text = "port";
                // A non-numeric port makes OK show a message containing "is not an integer" and
                // store no server, so serverName stays empty.
                List<string> dialogs = AnsweringDialogs(() => Call(form, "btnOK_Click"));
                Assert.Contains(dialogs, d => d.Contains("is not an integer"));
                Assert.Equal("", CPLicenseManager.ReadLicenseInfoFromRegistry().serverName);

                Get<TextBox>(form, "txtBoxPortNumber").Text = "27000";
                // Called without AnsweringDialogs: a valid port must save without a dialog, or the
                // call would block the test.
                Call(form, "btnOK_Click");
            }
            using (Tool form = Loaded())
            {
                Assert.True(Get<RadioButton>(form, "radioBtnServer").Checked);
                Assert.Equal("localhost", Get<TextBox>(form, "txtBoxServerName").Text);
                Assert.Equal("27000", Get<TextBox>(form, "txtBoxPortNumber").Text);
                // Once server settings are loaded, Borrow is enabled.
                Assert.True(Get<Button>(form, "btnBorrow").Enabled);
            }
        }

        [Fact]
        public void StartWithDShowsTheDetailsWhereTheLicenceIsRefusedThenExits()
        {
            // Runs the program's entry point with "-d" on this thread. Assert.Single then requires
            // exactly one dialog: the details window, with Main returning once it closes.
            MethodInfo main = typeof(Tool).Assembly.EntryPoint;
            List<string> dialogs = AnsweringDialogs(() => main.Invoke(null, new object[] { new[] { "-d" } }));
            string details = Assert.Single(dialogs);
            Assert.StartsWith("LicenseDetails", details);
            Assert.Contains("License type: " + CPLicenseManager.LICENSETYPE_STRING_NODELOCKED_M, details);
            // With the key cleared, the details report the node-locked type and each product as
            // not licensed.
            Assert.Contains("TrueMapper: Not licensed", details);
            Assert.Contains("BOE Express: Not licensed", details);
        }

        [Fact]
        public void BorrowIsRefusedByTheLicenceLibrary()
        {
            // Server settings are stored before loading, so Borrow can open its dialog.
            CPLicenseManager.WriteLicenseInfoToRegistry(CPLicenseManager.LICENSETYPE_STRING_SERVER_M, "", "27000", "localhost", false, true, "");
            using (Tool form = Loaded())
            {
                // The answer clicks Borrow inside the borrow dialog. The library's refusal then
                // opens a scrolling message box, which is recorded as the second dialog.
                List<string> dialogs = AnsweringDialogs(() => Call(form, "btnBorrow_Click"), dialog =>
                {
                    if (dialog is global::LicenseClientTool.LicenseBorrow)
                        Call(dialog, "btnBorrow_Click");
                });
                Assert.StartsWith("LicenseBorrow", dialogs[0]);
                Assert.Contains("Server: localhost, port 27000", dialogs[0]);
                Assert.StartsWith("ScrollingMessageBox: Borrow Failed", dialogs[1]);
                Assert.Contains("Not licensed", dialogs[1]);
            }
        }

        [Fact]
        public void OptionsStayBehindThePassword()
        {
            using (Tool form = Loaded())
            {
                // The password "guess" must bring the invalid-password message, never the options
                // dialog, and leave m_allowServer false.
                List<string> dialogs = AnsweringDialogs(() => Call(form, "btnOptions_Click"), dialog =>
                {
                    if (dialog is global::LicenseClientTool.LicensePassword)
                    {
                        Get<TextBox>(dialog, "textBoxPassword").Text = "guess";
                        Call(dialog, "btnOk_Click");
                    }
                });
                Assert.StartsWith("LicensePassword", dialogs[0]);
                Assert.Contains(dialogs, d => d.Contains("The password was invalid."));
                Assert.DoesNotContain(dialogs, d => d.StartsWith("LicenseOptions"));
                Assert.False(form.m_allowServer);
            }
        }

        [Fact]
        public void OptionsOkHandsBackTheChosenSettings()
        {
            // Built directly with both constructor flags false. After OK, the dialog must return
            // OK, with m_allowServer taken from the ticked box and m_useLegacy still false.
            using (var options = new global::LicenseClientTool.LicenseOptions(false, false))
            {
                Get<CheckBox>(options, "checkBoxAllowServer").Checked = true;
                Call(options, "btnOK_Click");
                Assert.Equal(DialogResult.OK, options.DialogResult);
                Assert.True(options.m_allowServer);
                Assert.False(options.m_useLegacy);
            }
        }
    }
}
