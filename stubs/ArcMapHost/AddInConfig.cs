// Part of the ArcMap stand-in host: reads an ArcGIS desktop add-in configuration
// (Config.esriaddinx): the add-in's library and namespace and, for ArcMap, its commands
// (Button, ComboBox), extensions and toolbars with their items in the declared order.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ArcMapHost
{
    /// <summary>One declared button, combo box or extension.</summary>
    public class AddInComponent
    {
        public string Kind, Id, Class, Library, Caption, Tip, Image, SizeString;
        public bool Editable, ShowCaption, AutoLoad;
    }

    /// <summary>A toolbar item: the ID of the command it shows, after a separator or not.</summary>
    public class ToolbarItem
    {
        public string RefId;
        public bool Separator;
    }

    public class AddInConfig
    {
        public string Name, AddInId, Library, Namespace;
        public readonly List<AddInComponent> Commands = new List<AddInComponent>();
        public readonly List<AddInComponent> Extensions = new List<AddInComponent>();
        public readonly List<ToolbarItem> ToolbarItems = new List<ToolbarItem>();

        private static IEnumerable<XElement> Children(XElement parent, string name)
        {
            return parent == null ? Enumerable.Empty<XElement>() : parent.Elements().Where(e => e.Name.LocalName == name);
        }

        private static string Text(XElement parent, string name)
        {
            XElement e = Children(parent, name).FirstOrDefault();
            return e == null ? null : e.Value.Trim();
        }

        private static string Attr(XElement e, string name)
        {
            XAttribute a = e.Attribute(name);
            return a == null ? null : a.Value;
        }

        private static AddInComponent Component(XElement e)
        {
            return new AddInComponent
            {
                Kind = e.Name.LocalName,
                Id = Attr(e, "id"),
                Class = Attr(e, "class"),
                Library = Attr(e, "library"),
                Caption = Attr(e, "caption"),
                Tip = Attr(e, "tip"),
                Image = Attr(e, "image"),
                SizeString = Attr(e, "sizeString"),
                Editable = Attr(e, "editable") == "true",
                ShowCaption = Attr(e, "showCaption") == "true",
                AutoLoad = Attr(e, "autoLoad") == "true"
            };
        }

        public static AddInConfig Read(string path)
        {
            XElement root = XDocument.Load(path).Root;
            XElement addIn = Children(root, "AddIn").First();
            XElement arcMap = Children(addIn, "ArcMap").FirstOrDefault();
            var config = new AddInConfig
            {
                Name = Text(root, "Name"),
                AddInId = Text(root, "AddInID"),
                Library = Attr(addIn, "library"),
                Namespace = Attr(addIn, "namespace")
            };
            foreach (XElement e in Children(arcMap, "Commands").SelectMany(c => c.Elements()).Where(e => e.Name.LocalName == "Button" || e.Name.LocalName == "ComboBox"))
                config.Commands.Add(Component(e));
            foreach (XElement e in Children(arcMap, "Extensions").SelectMany(c => Children(c, "Extension")))
                config.Extensions.Add(Component(e));
            // All toolbars share the host's one tool strip; each after the first starts with a separator.
            foreach (XElement toolbar in Children(arcMap, "Toolbars").SelectMany(t => Children(t, "Toolbar")))
            {
                bool separator = config.ToolbarItems.Count > 0;
                foreach (XElement item in Children(toolbar, "Items").SelectMany(i => i.Elements()))
                {
                    config.ToolbarItems.Add(new ToolbarItem { RefId = Attr(item, "refID"), Separator = separator || Attr(item, "separator") == "true" });
                    separator = false;
                }
            }
            return config;
        }
    }
}
