// Stand-in for ESRI.ArcGIS.Desktop.AddIns (ArcMap's add-in base classes), which can't be had:
// the Button, ComboBox and Extension bases with the members 010 calls, and the entry point
// through which the add-in's generated ArcMap class gets its hook (the application). The host
// (stubs/ArcMapHost) reaches the internal members to do ArcMap's part.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ArcMapHost")]

namespace ESRI.ArcGIS.Desktop.AddIns
{
    /// <summary>Marks the add-in's startup object, which ArcMap creates and hands its hook.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class StartupObjectAttribute : Attribute
    {
    }

    /// <summary>Base of the add-in's startup object; Initialize receives the application.</summary>
    public abstract class AddInEntryPoint
    {
        protected virtual bool Initialize(object hook) { return true; }

        protected virtual void Shutdown() { }

        internal bool HostInitialize(object hook) { return Initialize(hook); }

        internal void HostShutdown() { Shutdown(); }
    }

    /// <summary>A toolbar button: ArcMap calls OnClick when pressed and OnUpdate when idle.</summary>
    public abstract class Button
    {
        public bool Checked { get; set; }

        protected virtual void OnClick() { }

        protected virtual void OnUpdate() { }

        internal void HostClick() { OnClick(); }

        internal void HostUpdate() { OnUpdate(); }
    }

    /// <summary>
    /// A toolbar combo box. Items are known by the cookie Add returns; Select picks one and calls
    /// OnSelChange, as a pick by the user does. Value is the picked item's text, or the typed text
    /// of an editable combo.
    /// </summary>
    public abstract class ComboBox
    {
        private int _nextCookie;
        internal readonly List<KeyValuePair<int, string>> HostItems = new List<KeyValuePair<int, string>>();
        internal int HostSelected = -1;

        /// <summary>Raised when the items or the selection change, so the host redraws the combo.</summary>
        internal event Action HostChanged;

        public string Value { get; private set; }

        public int Add(string item)
        {
            int cookie = _nextCookie++;
            HostItems.Add(new KeyValuePair<int, string>(cookie, item));
            HostChanged?.Invoke();
            return cookie;
        }

        public void Clear()
        {
            HostItems.Clear();
            HostSelected = -1;
            Value = null;
            HostChanged?.Invoke();
        }

        public void Select(int cookie)
        {
            int index = HostItems.FindIndex(i => i.Key == cookie);
            if (index < 0) return;
            HostSelected = cookie;
            Value = HostItems[index].Value;
            HostChanged?.Invoke();
            OnSelChange(cookie);
        }

        protected virtual void OnSelChange(int cookie) { }

        protected virtual void OnUpdate() { }

        internal void HostUpdate() { OnUpdate(); }

        /// <summary>The user typed in an editable combo.</summary>
        internal void HostEdit(string text)
        {
            HostSelected = -1;
            Value = text;
        }
    }

    /// <summary>An application extension: ArcMap creates it and calls OnShutdown on closing.</summary>
    public abstract class Extension
    {
        protected virtual void OnShutdown() { }

        internal void HostShutdown() { OnShutdown(); }
    }
}
