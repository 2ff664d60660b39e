// Stand-in for ArcMap: a window that loads an add-in from its Config.esriaddinx, creates its
// extensions, combo boxes and buttons in the declared order, shows them on the toolbar in the
// toolbars' order, calls them as ArcMap does (OnClick, OnSelChange, OnUpdate when idle) and shows
// the focus map with a status line of its extent and scale. Tests drive it in-process through
// its public members.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geometry;
using AddInButton = ESRI.ArcGIS.Desktop.AddIns.Button;
using AddInComboBox = ESRI.ArcGIS.Desktop.AddIns.ComboBox;

namespace ArcMapHost
{
    public class HostForm : Form, ICommandBars
    {
        private readonly string _folder;
        private readonly AddInEntryPoint _startup;
        private readonly Dictionary<string, ToolStripLabel> _captions = new Dictionary<string, ToolStripLabel>();
        private bool _syncing;

        public readonly AddInConfig Config;
        public readonly Assembly AddIn;
        public readonly Map Map;
        public readonly MxDocument Document;
        public readonly MapView View;
        public readonly ToolStrip Toolbar = new ToolStrip();
        public readonly ToolStripStatusLabel Status = new ToolStripStatusLabel();

        /// <summary>The toolbar item of each command: a ToolStripButton or ToolStripComboBox, by the add-in's ID.</summary>
        public readonly Dictionary<string, ToolStripItem> Items = new Dictionary<string, ToolStripItem>();

        /// <summary>The add-in's objects made so far (extensions, buttons, combo boxes), by ID.</summary>
        public readonly Dictionary<string, object> Components = new Dictionary<string, object>();

        /// <param name="configPath">The add-in's Config.esriaddinx.</param>
        /// <param name="libraryFolder">Where the add-in's library is; by default beside the configuration.</param>
        /// <param name="spatialReference">The map's spatial reference.</param>
        public HostForm(string configPath, string libraryFolder = null, int spatialReference = 27700)
        {
            Config = AddInConfig.Read(configPath);
            _folder = Path.GetDirectoryName(Path.GetFullPath(configPath));
            Text = "ArcMap stand-in - " + Config.Name;
            Size = new Size(1000, 700);
            Map = new Map(spatialReference);
            Document = new MxDocument(this, Map);
            View = new MapView(Map) { Dock = DockStyle.Fill };
            var statusStrip = new StatusStrip();
            statusStrip.Items.Add(Status);
            Controls.Add(View);
            Controls.Add(Toolbar);
            Controls.Add(statusStrip);
            Map.AfterDraw += (display, phase) => ShowStatus();
            ArcMapApplication.Instance.Host = this;

            AddIn = Load(Path.Combine(libraryFolder ?? _folder, Config.Library));
            Type startup = AddIn.GetTypes().FirstOrDefault(t => t.IsDefined(typeof(StartupObjectAttribute), false));
            if (startup != null)
            {
                _startup = (AddInEntryPoint)Activator.CreateInstance(startup, true);
                _startup.HostInitialize(ArcMapApplication.Instance);
            }
            foreach (AddInComponent extension in Config.Extensions.Where(e => e.AutoLoad))
                FindExtension(extension.Id);
            foreach (AddInComponent command in Config.Commands)
                Create(command);
            foreach (ToolbarItem item in Config.ToolbarItems)
                AddItem(item);
            ShowStatus();
            Application.Idle += OnIdle;
        }

        /// <summary>
        /// An add-in already in the process (a test's reference) is used as it is, so its statics are one.
        /// The assemblies it names are found beside it, as ArcMap finds an add-in's.
        /// </summary>
        private static Assembly Load(string path)
        {
            string name = Path.GetFileNameWithoutExtension(path);
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                string file = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path)), new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(file) ? Assembly.LoadFrom(file) : null;
            };
            return AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name) ?? Assembly.LoadFrom(path);
        }

        private object Create(AddInComponent component)
        {
            Type type = AddIn.GetType(Config.Namespace + "." + component.Class) ?? AddIn.GetType(component.Class, true);
            object made = Activator.CreateInstance(type, true);
            Components[component.Id] = made;
            return made;
        }

        /// <summary>The extension with this ID, made on first asking.</summary>
        public object FindExtension(string id)
        {
            object made;
            if (id != null && Components.TryGetValue(id, out made)) return made;
            AddInComponent extension = Config.Extensions.FirstOrDefault(e => e.Id == id);
            return extension == null ? null : Create(extension);
        }

        private Image Picture(string image)
        {
            string path = string.IsNullOrEmpty(image) ? null : Path.Combine(_folder, image);
            return path != null && File.Exists(path) ? Image.FromFile(path) : null;
        }

        private void AddItem(ToolbarItem toolbarItem)
        {
            AddInComponent command = Config.Commands.FirstOrDefault(c => c.Id == toolbarItem.RefId);
            if (command == null) return; // ArcMap's own commands and other add-ins' are not here
            if (toolbarItem.Separator) Toolbar.Items.Add(new ToolStripSeparator());
            object made = Components[command.Id];
            ToolStripItem item;
            var button = made as AddInButton;
            if (button != null)
            {
                var strip = new ToolStripButton(command.Caption) { ToolTipText = command.Tip, Image = Picture(command.Image) };
                strip.DisplayStyle = strip.Image != null ? ToolStripItemDisplayStyle.Image : ToolStripItemDisplayStyle.Text;
                strip.Click += (s, e) =>
                {
                    button.HostClick();
                    strip.Checked = button.Checked;
                };
                item = strip;
            }
            else
            {
                var combo = (AddInComboBox)made;
                var caption = new ToolStripLabel(command.Caption) { Visible = command.ShowCaption };
                Toolbar.Items.Add(caption);
                _captions[command.Id] = caption;
                var box = new ToolStripComboBox { ToolTipText = command.Tip, DropDownStyle = command.Editable ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList };
                if (command.SizeString != null) box.Size = new Size(TextRenderer.MeasureText(command.SizeString, box.Font).Width + 24, box.Height);
                box.SelectedIndexChanged += (s, e) =>
                {
                    if (!_syncing && box.SelectedIndex >= 0) combo.Select(combo.HostItems[box.SelectedIndex].Key);
                };
                box.TextChanged += (s, e) =>
                {
                    if (!_syncing && command.Editable && box.Text != (combo.HostSelected >= 0 ? combo.Value : null)) combo.HostEdit(box.Text);
                };
                combo.HostChanged += () => Sync(box, combo);
                Sync(box, combo);
                item = box;
            }
            Toolbar.Items.Add(item);
            Items[command.Id] = item;
        }

        /// <summary>Shows the combo's items, selection and value on its toolbar box.</summary>
        private void Sync(ToolStripComboBox box, AddInComboBox combo)
        {
            _syncing = true;
            try
            {
                string[] texts = combo.HostItems.Select(i => i.Value).ToArray();
                if (!box.Items.Cast<string>().SequenceEqual(texts))
                {
                    box.Items.Clear();
                    box.Items.AddRange(texts);
                }
                int index = combo.HostItems.FindIndex(i => i.Key == combo.HostSelected);
                if (box.SelectedIndex != index) box.SelectedIndex = index;
                if (box.DropDownStyle == ComboBoxStyle.DropDown && box.Text != (combo.Value ?? "")) box.Text = combo.Value ?? "";
            }
            finally
            {
                _syncing = false;
            }
        }

        /// <summary>Calls every command's OnUpdate, as ArcMap does when idle, and shows the buttons' Checked.</summary>
        public void UpdateCommands()
        {
            foreach (KeyValuePair<string, ToolStripItem> item in Items)
            {
                var button = Components[item.Key] as AddInButton;
                if (button != null)
                {
                    button.HostUpdate();
                    ((ToolStripButton)item.Value).Checked = button.Checked;
                }
                else
                {
                    ((AddInComboBox)Components[item.Key]).HostUpdate();
                }
            }
        }

        private void OnIdle(object sender, EventArgs e) { UpdateCommands(); }

        public ICommandItem Find(object identifier, bool noRecurse, bool noCreate)
        {
            var id = identifier as string;
            ToolStripItem item;
            ToolStripLabel caption;
            if (id == null || !Items.TryGetValue(id, out item)) return null;
            _captions.TryGetValue(id, out caption);
            return new CommandItem(item, caption);
        }

        private void ShowStatus()
        {
            IEnvelope e = Map.Extent;
            Status.Text = string.Format("Extent {0:0.###}, {1:0.###} - {2:0.###}, {3:0.###}   Scale 1:{4:0}   Spatial reference {5}",
                e.XMin, e.YMin, e.XMax, e.YMax, Map.MapScale, Map.SpatialReference.FactoryCode);
        }

        /// <summary>ArcMap closing: extensions and the add-in's startup object shut down.</summary>
        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            Application.Idle -= OnIdle;
            foreach (Extension extension in Components.Values.OfType<Extension>())
                extension.HostShutdown();
            if (_startup != null) _startup.HostShutdown();
            if (ArcMapApplication.Instance.Host == this) ArcMapApplication.Instance.Host = null;
            base.OnFormClosed(e);
        }
    }
}
