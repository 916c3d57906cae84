// Stand-in for the NativeUI menu library: menus driven by the game's frontend controls, drawn as text
// on the game's output; timer bars and big message shards printed the same way. Called members only.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using GTA;
using ScriptHost;

namespace NativeUI
{
    public enum HudColor { HUD_COLOUR_BLACK = 2, HUD_COLOUR_RED = 6, HUD_COLOUR_YELLOW = 12 }

    public delegate void ItemSelectEvent(UIMenu sender, UIMenuItem selectedItem, int index);

    public class UIMenuItem
    {
        public UIMenuItem(string text) { Text = text; }
        public string Text { get; set; }
        public string Description { get; set; }
        public bool Selected { get; internal set; }
        internal virtual string Show() => Text;
    }

    public class UIMenuListItem : UIMenuItem
    {
        readonly List<dynamic> _items;
        public UIMenuListItem(string text, List<dynamic> items, int index) : base(text) { _items = items; Index = index; }
        public int Index { get; set; }
        internal void Move(int step) => Index = (Index + step + _items.Count) % _items.Count;
        internal override string Show() => Text + " < " + _items[Index] + " >";
    }

    public class UIMenuCheckboxItem : UIMenuItem
    {
        public UIMenuCheckboxItem(string text, bool check) : base(text) { Checked = check; }
        public bool Checked { get; set; }
        internal override string Show() => Text + (Checked ? " [x]" : " [ ]");
    }

    public class UIMenu
    {
        public List<UIMenuItem> MenuItems = new List<UIMenuItem>();
        public event ItemSelectEvent OnItemSelect;
        public string Title { get; }
        public string Subtitle { get; }
        int _index;
        bool _visible;

        /// <summary>
        /// The offset argument is ignored in this stub, and the menu is printed as text; NativeUI
        /// uses the offset to place the menu on screen.
        /// </summary>
        public UIMenu(string title, string subtitle, Point offset) { Title = title; Subtitle = subtitle; }

        public bool Visible
        {
            get => _visible;
            set { _visible = value; GameOutput.Line(value ? "menu opened: " + Title : "menu closed: " + Title); }
        }

        public void AddItem(UIMenuItem item) => MenuItems.Add(item);

        public void RefreshIndex() => _index = 0;

        public int CurrentSelection => MenuItems.Count == 0 ? -1 : Math.Min(_index, MenuItems.Count - 1);

        internal void ProcessControls()
        {
            if (MenuItems.Count == 0) return;
            if (Game.IsControlJustPressed(2, Control.FrontendUp)) _index = (CurrentSelection - 1 + MenuItems.Count) % MenuItems.Count;
            if (Game.IsControlJustPressed(2, Control.FrontendDown)) _index = (CurrentSelection + 1) % MenuItems.Count;
            var item = MenuItems[CurrentSelection];
            if (item is UIMenuListItem list)
            {
                if (Game.IsControlJustPressed(2, Control.FrontendLeft) && !Game.IsControlPressed(2, Control.Sprint)) list.Move(-1);
                if (Game.IsControlJustPressed(2, Control.FrontendRight) && !Game.IsControlPressed(2, Control.Sprint)) list.Move(1);
            }
            if (Game.IsControlJustPressed(2, Control.FrontendCancel)) { Visible = false; return; }
            if (Game.IsControlJustPressed(2, Control.FrontendAccept))
            {
                if (item is UIMenuCheckboxItem box) box.Checked = !box.Checked;
                GameOutput.Line("menu item selected: " + item.Text);
                OnItemSelect?.Invoke(this, item, CurrentSelection);
            }
        }

        internal string Draw()
        {
            var lines = new List<string> { "== " + Title + " ==" };
            for (int i = 0; i < MenuItems.Count; i++)
            {
                MenuItems[i].Selected = i == CurrentSelection;
                lines.Add((MenuItems[i].Selected ? " > " : "   ") + MenuItems[i].Show());
            }
            return string.Join(Environment.NewLine, lines);
        }
    }

    public class MenuPool
    {
        readonly List<UIMenu> _menus = new List<UIMenu>();
        string _lastDrawn;

        public void Add(UIMenu menu) => _menus.Add(menu);

        /// <summary>Takes the frontend controls for the open menus, then draws them (printed when the picture changes).</summary>
        public void ProcessMenus()
        {
            foreach (var menu in _menus.Where(m => m.Visible).ToList()) menu.ProcessControls();
            var drawn = string.Join(Environment.NewLine, _menus.Where(m => m.Visible).Select(m => m.Draw()));
            if (drawn != _lastDrawn && drawn.Length > 0) GameOutput.Line(drawn);
            _lastDrawn = drawn;
        }
    }

    public abstract class TimerBar
    {
        protected TimerBar(string label) { Label = label; }
        public string Label { get; }
        internal abstract string Show();
    }

    public class TextTimerBar : TimerBar
    {
        public TextTimerBar(string label, string text) : base(label) { Text = text; }
        public string Text { get; set; }
        internal override string Show() => Label + " " + Text;
    }

    public class BarTimerBar : TimerBar
    {
        public BarTimerBar(string label) : base(label) { }
        public float Percentage { get; set; }
        internal override string Show() => Label + " " + (int)(Percentage * 100) + "%";
    }

    public class TimerBarPool
    {
        readonly List<TimerBar> _bars = new List<TimerBar>();
        public void Add(TimerBar bar) => _bars.Add(bar);
        public void Remove(TimerBar bar) => _bars.Remove(bar);
        public void Draw() => GameOutput.Line("timer bars: " + string.Join(", ", _bars.Select(b => b.Show())));
    }

    public class BigMessageHandler
    {
        /// <summary>
        /// The time argument is ignored in this stub, and the message is printed once; NativeUI
        /// keeps the shard on screen for that many milliseconds.
        /// </summary>
        public void ShowSimpleShard(string title, string subtitle, int time = 5000) => GameOutput.Line("big message: " + title + " / " + subtitle);
        /// <summary>
        /// The two colours and the time are ignored in this stub; NativeUI draws the shard in those
        /// colours for that long.
        /// </summary>
        public void ShowColoredShard(string msg, string desc, HudColor textColor, HudColor bgColor, int time = 5000) => GameOutput.Line("big message: " + msg + " / " + desc);
    }

    public static class BigMessageThread
    {
        public static BigMessageHandler MessageInstance { get; } = new BigMessageHandler();
    }
}
