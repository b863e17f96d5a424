using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Obtaza.Controls;
using Xunit;

namespace Obtaza.Tests
{
    /// <summary>
    /// The program's jobs that need no instrument: the main window with its tabs and pages, a
    /// connect that finds no unit, and a CO simulation that cannot start.
    /// </summary>
    public class DemoFormTests
    {
        public DemoFormTests()
        {
            // No stand-in instrument for these tests: the driver stand-in then lists no unit.
            Environment.SetEnvironmentVariable("OBTAZA_INSTRUMENT_PORT", null);
        }

        /// <summary>
        /// Runs the action on its own STA thread, as the program's UI thread would, and fails
        /// rather than hangs if it never returns.
        /// </summary>
        internal static void OnUIThread(Action Action)
        {
            Exception Failure = null;
            var T = new Thread(() =>
            {
                try { Action(); }
                catch (Exception ex) { Failure = ex; }
            });
            T.IsBackground = true;
            T.SetApartmentState(ApartmentState.STA);
            T.Start();
            Assert.True(T.Join(60000), "The UI thread is blocked");
            if (Failure != null) throw new Exception(Failure.Message, Failure);
        }

        internal static T Find<T>(Control Parent, string Name) where T : Control
        {
            return (T)Parent.Controls.Find(Name, true).Single();
        }

        /// <summary>
        /// Clicks the button and answers each message box the click opens as a user would, with
        /// OK; returns the texts of those boxes.
        /// </summary>
        internal static List<string> Click(Button Button)
        {
            var Texts = new List<string>();
            var Answer = new System.Windows.Forms.Timer { Interval = 200 };
            Answer.Tick += (s, e) =>
            {
                foreach (var Box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    Texts.Add((string)Box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Box));
                    Box.Close();
                }
            };
            Answer.Start();
            Button.PerformClick();
            Answer.Dispose();
            return Texts;
        }

        internal static DemoForm ShowForm()
        {
            var Form = new DemoForm();
            Form.Show();
            Application.DoEvents();
            return Form;
        }

        /// <summary>
        /// Shows the form, connects the page on the given main tab by its default serial, opens its
        /// sub-tab and runs the test; then resets the unit from the General sub-tab and disconnects.
        /// </summary>
        internal static void OnConnectedPage(int Tab, string SubTab, Action<DeviceCtrl> Test)
        {
            OnUIThread(() =>
            {
                using (var Form = ShowForm())
                {
                    var Tabs = Find<TabControl>(Form, "tabMain");
                    Tabs.SelectedIndex = Tab;
                    Application.DoEvents();
                    var Page = (DeviceCtrl)Tabs.SelectedTab.Controls[0];
                    ((RadioButton)Page.Controls["rb_ConnectToSerial"]).Checked = true;
                    Assert.Empty(Click((Button)Page.Controls["btn_Connect"]));
                    var SubTabs = (TabControl)Page.Controls["tab_Main"];
                    try
                    {
                        SubTabs.SelectedTab = Find<TabPage>(Page, SubTab);
                        Application.DoEvents();
                        Test(Page);
                    }
                    finally
                    {
                        SubTabs.SelectedTab = Find<TabPage>(Page, "tab_General");
                        Application.DoEvents();
                        Click(Find<Button>(Find<General>(Page, "GenCtrl"), "btn_ResetToDefaults"));
                        Click((Button)Page.Controls["btn_Disconnect"]);
                    }
                }
            });
        }

        /// <summary>Polls every 20 ms until the condition holds or the time runs out.</summary>
        internal static bool Within(double Seconds, Func<bool> Condition)
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            while (!Condition() && sw.Elapsed.TotalSeconds < Seconds)
                Thread.Sleep(20);
            return Condition();
        }

        /// <summary>Lets the form run until the label shows the text, for at most 2 s.</summary>
        internal static void AssertShows(Control Parent, string Name, string Text)
        {
            var Label = Find<Label>(Parent, Name);
            Within(2, () => { Application.DoEvents(); return Label.Text == Text; });
            Assert.Equal(Text, Label.Text);
        }

        [Fact]
        public void MainWindowBuildsItsTabsAndPages()
        {
            OnUIThread(() =>
            {
                using (var Form = ShowForm())
                {
                    var Tabs = Find<TabControl>(Form, "tabMain");
                    Assert.Equal(new[] { "AI-5620 TE Simulator", "AI-7280 CO Simulator", "CO Simulation Example" },
                                 Tabs.TabPages.Cast<TabPage>().Select(p => p.Text));
                    Assert.False(string.IsNullOrEmpty(Find<Label>(Find<TabPage>(Form, "tabPage1"), "label1").Text));

                    var Pages5620 = ((TabControl)Find<DemoAI5620>(Form, "demoAI56201").Controls["tab_Main"]).TabPages.Cast<TabPage>();
                    var Pages7280 = ((TabControl)Find<DemoAI7280>(Form, "demoAI72801").Controls["tab_Main"]).TabPages.Cast<TabPage>();
                    Assert.Equal(13, Pages5620.Count());
                    Assert.Equal(13, Pages7280.Count());
                    Assert.Contains("Terminated Levels", Pages5620.Select(p => p.Text));
                    Assert.Contains("Ringing", Pages7280.Select(p => p.Text));
                    Assert.All(Pages5620.Concat(Pages7280), p => Assert.NotEmpty(p.Controls));
                }
            });
        }

        [Theory]
        // With no unit, "any unit" reports "No devices found", or what stopped the search (on
        // Linux a serial port that only the Windows API opens).
        [InlineData("demoAI56201", null, null)]
        [InlineData("demoAI72801", null, null)]
        [InlineData("demoAI72801", "SN12", "Serial number SN12 is not valid")]
        public void ConnectThatFindsNoUnitLeavesThePageDisconnected(string PageName, string Serial, string Message)
        {
            OnUIThread(() =>
            {
                using (var Form = ShowForm())
                {
                    var Tabs = Find<TabControl>(Form, "tabMain");
                    var Page = Form.Controls.Find(PageName, true).Single();
                    Tabs.SelectedTab = (TabPage)Page.Parent;
                    Application.DoEvents();
                    if (Serial != null)
                    {
                        ((RadioButton)Page.Controls["rb_ConnectToSerial"]).Checked = true;
                        ((TextBox)Page.Controls["txt_ConnectSerial"]).Text = Serial;
                    }

                    var Texts = Click((Button)Page.Controls["btn_Connect"]);
                    Assert.Single(Texts);
                    if (Message != null)
                        Assert.Equal(Message, Texts[0]);
                    Assert.True(((Button)Page.Controls["btn_Connect"]).Enabled);
                    Assert.False(((Button)Page.Controls["btn_Disconnect"]).Enabled);
                    Assert.False(Page.Controls["tab_Main"].Enabled);
                }
            });
        }

        [Fact]
        public void COSimulationWithNoUnitSaysSoAndStopsCleanly()
        {
            OnUIThread(() =>
            {
                using (var Form = ShowForm())
                {
                    var Tabs = Find<TabControl>(Form, "tabMain");
                    Tabs.SelectedIndex = 2;
                    Application.DoEvents();
                    var Button = Find<Button>(Form, "btn_StartSimulation");

                    Assert.Single(Click(Button));
                    Assert.Equal("Start CO Simulation", Button.Text);

                    // The next click ends the simulation that failed to start, with no error.
                    Assert.Empty(Click(Button));
                    Assert.Equal("Start CO Simulation", Button.Text);
                }
            });
        }
    }
}
