/*
 * Drives the add-in end to end through its host window. Each test runs as a callback in one shared
 * second AppDomain: it writes a settings file into a fresh config folder with Settings, opens the
 * host with Start, and drives the toolbar with Search and Click, while Click's timer answers the
 * modal dialogs that pop up. Assertions read back the combos' items, the map elements named
 * LocatorElement, the map's extent and scale, and the dialog texts that Click collects. The
 * subscribed service is started once per domain on first use of Service and shared by the tests
 * that use its URL. Tests that need an unreachable or unsubscribed service start their own.
 * Settings must come before Start, because Start clears the add-in's cached configuration and the
 * host then reads the file under the current XDG_CONFIG_HOME.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ArcMapHost;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geometry;
using GazOpsStubs;
using Xunit;

namespace ZALLETIA.Tests.AddIn
{
    /// <summary>
    /// The add-in (010) as its user runs it: ArcMap's stand-in window (stubs/ArcMapHost) with the
    /// add-in's toolbar, a locator for the GazOps service stand-in, paid through its own
    /// SetSubscription, and the settings file under a fresh XDG_CONFIG_HOME (Mono's
    /// ApplicationData). The add-in calls the service through a SOAP proxy, which under Mono stops
    /// ConfigurationManager reading the tests' app.config, so these tests run in an AppDomain of
    /// their own.
    /// </summary>
    public class AddInTests
    {
        /// <summary>
        /// Prefix of the keys under which the host lists the add-in's toolbar items; Combo and
        /// Button append the item's own id to it.
        /// </summary>
        const string ID = "ESRI_UK_UniformGaz_";
        /// <summary>
        /// Created on first use and shared by every test. Static fields exist separately in each
        /// AppDomain, so the Host and s_service the callbacks touch are this domain's copies, and
        /// they persist from one test to the next.
        /// </summary>
        static readonly Lazy<AppDomain> Domain = new Lazy<AppDomain>(() => AppDomain.CreateDomain("AddIn", null, AppDomain.CurrentDomain.SetupInformation));

        /// <summary>
        /// Started lazily by Service and never replaced in this class, so every test that uses
        /// Service.Url talks to the same subscribed service.
        /// </summary>
        static GazopsServiceStub s_service;
        /// <summary>
        /// The window of the current run; Start replaces it, and Close clears it after each test.
        /// </summary>
        static HostForm Host;

        /// <summary>
        /// Runs the test inside the shared domain and, whether it passes or throws, closes its host
        /// window there too, so no window outlives its test.
        /// </summary>
        static void InDomain(CrossAppDomainDelegate test)
        {
            try { Domain.Value.DoCallBack(new GazOps.GazOpsLocatorTests.Failing { Test = test }.Run); }
            finally { Domain.Value.DoCallBack(Close); }
        }

        static void Close()
        {
            if (Host != null) Host.Close();
            Host = null;
        }

        static GazopsServiceStub Service
        {
            get
            {
                // Both gazetteers are subscribed here, so searches against this service get
                // answers instead of the Not Subscribed reply that an unsubscribed service gives.
                if (s_service == null)
                {
                    s_service = GazopsServiceStub.Start();
                    s_service.SetSubscription(GazopsServiceStub.AddressGazetteer);
                    s_service.SetSubscription(GazopsServiceStub.StreetGazetteer);
                }
                return s_service;
            }
        }

        static string SettingsFile
        {
            // Depends on XDG_CONFIG_HOME having been set by Settings; Path.Combine throws on a
            // null part if the variable is unset.
            get { return Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "ZALLETIA", "UniformGazToolbar", "UniformGazConfig.xml"); }
        }

        /// <summary>A fresh settings folder, with a settings file holding the options and one locator of all four targets when a URL is given.</summary>
        static void Settings(string url = null, bool flash = false, bool pan = false, string uniform = null)
        {
            // A new folder name on each call, so a settings file from an earlier call or test is
            // never found; the folder itself is not created here.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Path.GetTempPath(), "addin-" + Guid.NewGuid().ToString("N")));
            // Without a URL no file is written, and the add-in starts with no settings file at
            // all.
            if (url == null) return;
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile));
            // When uniform is given, it replaces the whole Uniform element. Otherwise flash and
            // pan are written as True or False by bool.ToString, and the zoom scale is 2000, which
            // the point-zoom assertions expect.
            File.WriteAllText(SettingsFile, "<UniformGazConfiguration>" + (uniform ?? "<Uniform usefuzzy=\"False\" usepan=\"" + pan + "\" useflash=\"" + flash
                + "\" lastlocatorid=\"\" zoomscale=\"2000\" />") + "<Locators><Locator Name=\"ZX\" Description=\"\" LocatorId=\"ZX-ADDRESS\" Url=\"" + url
                + "\" Username=\"surveyor\" Password=\"ordnance\"><Targets><Target>address</Target><Target>placename</Target><Target>postcode</Target>"
                + "<Target>street</Target></Targets></Locator></Locators></UniformGazConfiguration>");
        }

        /// <summary>Starts ArcMap with the add-in, which reads its settings afresh as in a new process.</summary>
        static void Start(int spatialReference = 27700)
        {
            // Closes any previous window first, so only one host is open at a time.
            if (Host != null) Host.Close();
            // Sets UniformGazConfiguration's private static _Config to null. If that type or field
            // is renamed, GetType or GetField returns null and this line throws a
            // NullReferenceException.
            typeof(UniformGazetteerAddin.LocatorCombo).Assembly.GetType("UniformGazetteerAddin.UniformGazConfiguration")
                .GetField("_Config", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
            string folder = Path.GetDirectoryName(typeof(AddInTests).Assembly.Location);
            // The host is built from the add-in manifest lying next to the test assembly; the
            // conversion test passes other spatial references in place of the default.
            Host = new HostForm(Path.Combine(folder, "Config.esriaddinx"), folder, spatialReference);
            Host.Show();
            Host.UpdateCommands();
        }

        static ToolStripComboBox Combo(string id) { return (ToolStripComboBox)Host.Items[ID + id]; }

        static ToolStripButton Button(string id) { return (ToolStripButton)Host.Items[ID + id]; }

        /// <summary>
        /// Items are cast to string, so this throws if a combo holds any other kind of item.
        /// </summary>
        static string[] Texts(string combo) { return Combo(combo).Items.Cast<string>().ToArray(); }

        /// <summary>
        /// Clicks a toolbar button while the dialogs it opens are answered in turn (a dialog left
        /// with no answer is closed; all are closed after 30 s). Returns what each dialog said: a
        /// message box's message, the error form's message, or a form's title. An answer runs after
        /// the timer's tick, since Mono's timer does not tick while its handler runs, so the dialogs
        /// an answer opens are answered too.
        /// </summary>
        static List<string> Click(string button, params Action<Form>[] answers)
        {
            var said = new List<string>();
            var seen = new HashSet<Form>();
            var busy = new HashSet<Form>();
            int next = 0;
            DateTime started = DateTime.Now;
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += delegate
                {
                    Form[] open = Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToArray();
                    // seen.Add returns true only the first time a form is added, so each dialog's
                    // text is recorded once, in the order the ticks first find the dialogs.
                    foreach (Form form in open.Where(seen.Add))
                    {
                        // A form with a private msgbox_text field is read as a message box, a form
                        // with an lblMessage control as the error form, and any other form by its
                        // title.
                        FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                        Control[] message = form.Controls.Find("lblMessage", true);
                        said.Add(text != null ? (string)text.GetValue(form) : message.Length > 0 ? message[0].Text : form.Text);
                    }
                    // Nothing is done while the last open dialog is still being answered; a dialog
                    // opened by that answer becomes the last one and is handled on this or a later
                    // tick. In the first test, OK in the locators form opens the duplicate-name
                    // warning, which the second answer closes while the first answer is still
                    // running; the third answer then reaches the locators form again.
                    if (open.Length == 0 || busy.Contains(open.Last())) return;
                    Form top = open.Last();
                    // Answers are used in order, one for each dialog handled; once they run out,
                    // or 30 seconds have passed since the click, each dialog reached is closed
                    // instead.
                    if (next < answers.Length && DateTime.Now - started < TimeSpan.FromSeconds(30))
                    {
                        Action<Form> answer = answers[next++];
                        busy.Add(top);
                        // busy is cleared in finally, so an answer that throws does not stop later
                        // dialogs from being handled.
                        top.BeginInvoke(new Action(() => { try { answer(top); } finally { busy.Remove(top); } }));
                    }
                    else top.Close();
                };
                timer.Start();
                // PerformClick returns only after the dialogs it opened have closed, because each
                // runs its own modal loop, and the timer keeps ticking in that loop; the timer is
                // disposed when the using block ends.
                Button(button).PerformClick();
            }
            Host.UpdateCommands();
            return said;
        }

        static List<string> Search(string target, string query, params Action<Form>[] answers)
        {
            // A null target, as in the no-settings test, searches with no target chosen.
            Combo("TargetSelect").SelectedItem = target;
            Combo("LocatorSearchQuery").Text = query;
            return Click("PerformSearchButton", answers);
        }

        /// <summary>Picks an item of the pick list by its text.</summary>
        static Action<Form> Pick(string item)
        {
            return form =>
            {
                var list = (ListBox)form.Controls.Find("lstPicks", true)[0];
                // IndexOf gives -1 for a text that is not in the list, which leaves nothing
                // selected before Select is clicked.
                list.SelectedIndex = list.Items.IndexOf(item);
                ((System.Windows.Forms.Button)form.Controls.Find("btnSelect", true)[0]).PerformClick();
            };
        }

        /// <summary>
        /// Searches nested controls too; a missing name throws, because the returned array is
        /// empty.
        /// </summary>
        static T Find<T>(Form form, string name) where T : Control { return (T)form.Controls.Find(name, true)[0]; }

        /// <summary>
        /// Only elements named LocatorElement count as results, so graphics the user added are left
        /// out.
        /// </summary>
        static IElement[] Located { get { return Host.Map.Elements.Where(e => ((IElementProperties)e).Name == "LocatorElement").ToArray(); } }

        /// <summary>
        /// Single throws unless exactly one marker element is among the results.
        /// </summary>
        static IPoint Marker { get { return (IPoint)Located.Single(e => e is IMarkerElement).Geometry; } }

        /// <summary>
        /// For example, an extent from 455480 to 456920 has a centre X of 456200.
        /// </summary>
        static IPoint Centre { get { IEnvelope e = Host.Map.Extent; return new PointClass { X = (e.XMin + e.XMax) / 2, Y = (e.YMin + e.YMax) / 2 }; } }

        static void Fill(Form form, string name, string gazId, params string[] targets)
        {
            // Each call starts with Add, so three calls give three locators rather than editing
            // one.
            Find<System.Windows.Forms.Button>(form, "btnAdd").PerformClick();
            Find<TextBox>(form, "txtName").Text = name;
            Find<TextBox>(form, "txtUrl").Text = Service.Url;
            Find<TextBox>(form, "txtGazId").Text = gazId;
            Find<TextBox>(form, "txtUsername").Text = "surveyor";
            Find<TextBox>(form, "txtPassword").Text = "ordnance";
            var list = Find<CheckedListBox>(form, "chkTargets");
            // A target that is not in the list gives index -1, and SetItemChecked then throws;
            // with no targets given, nothing is checked.
            foreach (string target in targets) list.SetItemChecked(list.Items.IndexOf(target), true);
        }

        [Fact]
        public void ConfiguredLocatorsShowInTheCombosWithTheirTargetsAndSurviveARestart()
        {
            InDomain(() =>
            {
                Settings();
                Start();
                Assert.Empty(Texts("LocatorCombo"));
                Form stillOpen = null;
                // The third locator repeats the name Streets, so OK brings up the duplicate-name
                // warning. After the warning is closed, the locators form stays open, and the
                // third answer renames that locator to Mine and sets a zoom scale of 5000 before
                // saving.
                var said = Click("ConfigureLocatorsButton", form =>
                {
                    Fill(form, "Streets", GazopsServiceStub.StreetGazetteer, "street", "placename");
                    Fill(form, "Addresses", GazopsServiceStub.AddressGazetteer, "address", "postcode");
                    // The order asserted below shows that this moves Addresses, the locator just
                    // added, above Streets.
                    Find<System.Windows.Forms.Button>(form, "btnUp").PerformClick();
                    Fill(form, "Streets", "ZX-OTHER");
                    Find<System.Windows.Forms.Button>(form, "btnOK").PerformClick();
                }, warning => warning.Close(), form =>
                {
                    stillOpen = form;
                    Find<TextBox>(form, "txtName").Text = "Mine";
                    Find<NumericUpDown>(form, "numZoomScale").Value = 5000;
                    Find<System.Windows.Forms.Button>(form, "btnOK").PerformClick();
                });
                // The warning is the last text recorded; the locators form's title was recorded
                // first.
                Assert.Equal("Cannot have duplicate locator names", said.Last());
                Assert.Equal("ConfigureLocatorsForm", stillOpen?.Name);
                Assert.Equal(new[] { "Addresses", "Streets", "Mine" }, Texts("LocatorCombo"));
                // The target list shows only the two targets given to Addresses.
                Assert.Equal(new[] { "Address", "Postcode" }, Texts("TargetSelect"));

                // A restart reads the saved file, and all three locators are still there.
                Start();
                Assert.Equal(new[] { "Addresses", "Streets", "Mine" }, Texts("LocatorCombo"));
                Combo("LocatorCombo").SelectedItem = "Streets";
                Assert.Equal(new[] { "Placename", "Street" }, Texts("TargetSelect"));
                Assert.Empty(Search("Street", "Mill Road"));
                // 451780 is Mill Road's X, the same value the single-match test expects.
                Assert.Equal(451780, Marker.X);

                // The locator chosen before the restart is selected again.
                Start();
                Assert.Equal("Streets", Combo("LocatorCombo").SelectedItem);
                Combo("LocatorCombo").SelectedItem = "Addresses";
                Search("Address", "Wrenham Post Office");
                // The 5000 entered in the locators form is used for a point result on Addresses
                // too, so the zoom scale applies to every locator.
                Assert.Equal(5000, Host.Map.MapScale, 3);
            });
        }

        [Fact]
        public void ASingleMatchOfEachTargetGoesStraightToTheMap()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                Assert.Equal(new[] { "Address", "Placename", "Postcode", "Street" }, Texts("TargetSelect"));
                // Each entry holds the target, the query, and the X,Y expected for both the marker
                // and the map centre.
                foreach (string[] search in new[] { new[] { "Postcode", "ZX1 1AA", "452130,318410" }, new[] { "Street", "Mill Road", "451780,318080" },
                    new[] { "Placename", "Wrenham", "456200,316100" }, new[] { "Address", "Wrenham Post Office", "456250,316150" } })
                {
                    Assert.Empty(Search(search[0], search[1]));
                    Assert.Equal(search[2], Marker.X + "," + Marker.Y);
                    Assert.Equal(search[2], Centre.X + "," + Centre.Y);
                }
            });
        }

        [Fact]
        public void SeveralMatchesArePickedAndDrilledThroughInThePopup()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                // Only one title is recorded, so the drill-down into Ormbury stays in the same
                // pick form, which the second answer then uses.
                var said = Search("Address", "Station Road", Pick("Ormbury"), Pick("Station House, Station Road, Ormbury, ZX1 1EA"));
                Assert.Equal(new[] { "ADDRESS: Station Road" }, said);
                Assert.Equal("452950,318150", Marker.X + "," + Marker.Y);
            });
        }

        [Fact]
        public void TooVagueNoMatchAndAnEmptyQueryAreToldToTheUser()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                Assert.Equal(new[] { "Query too vague. There were too many possible matches for the specified query." }, Search("Address", "ZX1"));
                Assert.Equal(new[] { "No Match. There were no matches for the specified query." }, Search("Street", "Nowhere"));
                // An empty query gets the same reply as a query with no match.
                Assert.Equal(new[] { "No Match. There were no matches for the specified query." }, Search("Address", ""));
                Assert.Empty(Located);
            });
        }

        [Fact]
        public void AResultIsZoomedToItsEnvelopeOrToTheZoomScaleForAPointOrPannedTo()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                Search("Placename", "Wrenham");
                IEnvelope e = Host.Map.Extent;
                // Wrenham's extent, 455600,315500 - 456800,316700, with a tenth of its side around it
                Assert.True(e.XMin <= 455480 && e.YMin <= 315380 && e.XMax >= 456920 && e.YMax >= 316820);
                // YMin and YMax equal the padded bounds within 1e-6, so only the X range is
                // widened to fit the map's shape, and XMin stays within 600 of the place's edge.
                Assert.True(e.XMin > 455000 && e.YMin >= 315380 - 1e-6 && e.YMax <= 316820 + 1e-6);
                Search("Address", "Wrenham Post Office");
                // A point result is zoomed to the settings file's zoom scale of 2000.
                Assert.Equal(2000, Host.Map.MapScale, 3);

                // With pan on, the scale is kept and the map is only recentred on the result.
                Settings(Service.Url, pan: true);
                Start();
                double scale = Host.Map.MapScale;
                Search("Placename", "Wrenham");
                Assert.Equal(scale, Host.Map.MapScale, 3);
                Assert.Equal("456200,316100", Centre.X + "," + Centre.Y);
            });
        }

        [Fact]
        public void AResultIsFlashedOrMarkedWithACalloutThatFollowsAZoom()
        {
            InDomain(() =>
            {
                Settings(Service.Url, flash: true);
                Start();
                Search("Placename", "Wrenham");
                Search("Address", "Wrenham Post Office");
                // Flashing leaves no result elements on the map.
                Assert.Empty(Located);
                // The place's extent is flashed as a polyline, and the point result as a point.
                Assert.Equal(455600, ((Polyline)Host.Map.Display.Flashed.First()).Envelope.XMin);
                Assert.Equal(456250, ((IPoint)Host.Map.Display.Flashed.Last()).X);
                Assert.Empty(Host.Map.Display.Shown);

                // Clicking Callout turns Flash off, as the option-button test shows, so this
                // search leaves elements on the map.
                Click("Callout");
                Search("Address", "Wrenham Post Office");
                var callout = (ITextElement)Located.Single(e => e is ITextElement);
                Assert.Equal("Wrenham Post Office" + Environment.NewLine + "The Street" + Environment.NewLine + "Wrenham" + Environment.NewLine + "ZX1 5AB", callout.Text);
                // The callout's box starts a thirtieth of the map's width to the left of the
                // point; for example, an extent 600 units wide puts XMin at 456230.
                Assert.Equal(456250 - Host.Map.Extent.Width / 30, ((IElement)callout).Geometry.Envelope.XMin, 6);
                Host.Map.MapScale *= 2;
                Host.Map.Refresh();
                Application.DoEvents();
                // After the scale doubles, the offset is worked out again from the new, wider
                // extent, and the Y check shows the box sits the same distance above the point.
                Assert.Equal(456250 - Host.Map.Extent.Width / 30, ((IElement)callout).Geometry.Envelope.XMin, 6);
                Assert.Equal(316150 + Host.Map.Extent.Width / 30, ((IElement)callout).Geometry.Envelope.YMin, 6);
            });
        }

        [Fact]
        public void OnAMapIn4326Or3857TheResultLandsWhereTheConversionPutsIt()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start(4326);
                Search("Address", "Wrenham Post Office");
                // Compared to 5 decimal places on the 4326 map and to 2 on the 3857 map.
                Assert.Equal(-1.16828, Marker.X, 5);
                Assert.Equal(52.74006, Marker.Y, 5);
                Start(3857);
                Search("Address", "Wrenham Post Office");
                Assert.Equal(-130052.25, Marker.X, 2);
                Assert.Equal(6935060.30, Marker.Y, 2);
            });
        }

        [Fact]
        public void TheOptionButtonsShowTheirStateAndAreSaved()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                Func<string> state = () => string.Join(",", new[] { "UseStandardButton", "UseFuzzyButton", "UseZoomButton", "PanButton", "Flash", "Callout" }
                    .Where(b => Button(b).Checked));
                // Settings writes usefuzzy, usepan and useflash as False, so the other button of
                // each pair is checked: one of Standard and Fuzzy, one of Zoom and Pan, and one of
                // Flash and Callout.
                Assert.Equal("UseStandardButton,UseZoomButton,Callout", state());
                Click("UseFuzzyButton");
                Click("PanButton");
                Click("Flash");
                Assert.Equal("UseFuzzyButton,PanButton,Flash", state());
                Start();
                Assert.Equal("UseFuzzyButton,PanButton,Flash", state());
                Click("UseStandardButton");
                Click("UseZoomButton");
                Click("Callout");
                Start();
                Assert.Equal("UseStandardButton,UseZoomButton,Callout", state());

                Settings();
                Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile));
                // With no Uniform element, the options start from defaults, and the first click
                // saves without any dialog.
                File.WriteAllText(SettingsFile, "<UniformGazConfiguration><Locators /></UniformGazConfiguration>");
                Start();
                Assert.Empty(Click("UseFuzzyButton"));
                Start();
                // Only the option clicked has changed; the others kept their defaults.
                Assert.Equal("UseFuzzyButton,UseZoomButton,Callout", state());
            });
        }

        [Fact]
        public void ClearGraphicsRemovesTheResultsAndLeavesTheUsersOwnGraphics()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                var own = new MarkerElement { Geometry = new PointClass { X = 1, Y = 2 } };
                // The user's element has no LocatorElement name, so Located leaves it out.
                Host.Map.AddElement(own, 0);
                Search("Address", "Wrenham Post Office");
                // The address result adds two elements, a marker and its callout, since Callout is
                // on by default.
                Assert.Equal(2, Located.Length);
                var painted = new List<int>();
                // Records how many results are present at each graphics-phase redraw after the
                // clear.
                Host.Map.AfterDraw += (display, phase) => { if (phase == esriViewDrawPhase.esriViewGraphics) painted.Add(Located.Length); };
                Click("ClearGraphicsButton");
                Application.DoEvents();
                // Exactly one graphics redraw follows the clear, and by then no results are left.
                Assert.Equal(new[] { 0 }, painted);
                Assert.Equal(new IElement[] { own }, Host.Map.Elements);
            });
        }

        [Fact]
        public void AFailureIsShownInTheErrorForm()
        {
            InDomain(() =>
            {
                // The service is stopped before use, so nothing answers at its URL.
                GazopsServiceStub stopped = GazopsServiceStub.Start();
                stopped.Stop();
                Settings(stopped.Url);
                Start();
                // The error form shows the standard message of a TargetInvocationException, which
                // reflection throws around an exception from an invoked method.
                Assert.Equal(new[] { "Exception has been thrown by the target of an invocation." }, Search("Address", "Wrenham Post Office"));
                Assert.Empty(Located);
            });
        }

        [Fact]
        public void FromAPlainStartTheUnpaidServiceAnswersNotSubscribed()
        {
            InDomain(() =>
            {
                // A service started here has no subscriptions, unlike the shared one, and it is
                // disposed when the test ends.
                using (GazopsServiceStub unpaid = GazopsServiceStub.Start())
                {
                    Settings(unpaid.Url);
                    Start();
                    Assert.Equal(new[] { "Not Subscribed" }, Search("Postcode", "ZX1 1AA"));
                    Assert.Empty(Located);
                }
            });
        }

        [Fact]
        public void WithNoSettingsFileYetNothingIsSearchedAndTheFirstSaveWritesTheDefaults()
        {
            InDomain(() =>
            {
                Settings();
                Start();
                Assert.Empty(Texts("LocatorCombo"));
                Assert.Empty(Texts("TargetSelect"));
                // With no locator and no target, a search opens no dialog.
                Assert.Empty(Search(null, "Wrenham"));
                // Starting and searching do not create the settings file.
                Assert.False(File.Exists(SettingsFile));
                // The first save writes usefuzzy as True from this click, the other flags as
                // False, and a zoom scale of 1250.
                Click("UseFuzzyButton");
                Assert.Equal("<UniformGazConfiguration><Uniform usefuzzy=\"True\" usepan=\"False\" useflash=\"False\" lastlocatorid=\"\" zoomscale=\"1250\" /><Locators /></UniformGazConfiguration>",
                    File.ReadAllText(SettingsFile).Replace("\r", "").Replace("\n", "").Replace("  ", "").Substring(File.ReadAllText(SettingsFile).IndexOf("<Uni")));
            });
        }

        [Fact]
        public void ACancelledPickListLeavesTheMapAsItWas()
        {
            InDomain(() =>
            {
                Settings(Service.Url);
                Start();
                Search("Address", "Wrenham Post Office");
                IEnvelope before = Host.Map.Extent;
                // Closing the pick list cancels it, and its title is the only text recorded.
                Assert.Equal(new[] { "STREET: High Street" }, Search("Street", "High Street", form => form.Close()));
                // The marker is still the earlier address result.
                Assert.Equal(456250, Marker.X);
                Assert.Equal(before.XMin, Host.Map.Extent.XMin);
            });
        }
    }
}
