// Phone stand-in: the screen. It prints the shown page as numbered text lines, finds what the user
// names (number, x:Name or visible text) and taps it as the platform would.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Xamarin.Forms;

namespace ObleVex.Device
{
    public sealed partial class Phone
    {
        sealed class Row { public Element List; public int Group, InGroup, Index; public Element View; public List<MenuItem> Actions; }

        readonly List<object> marks = new List<object>();
        readonly List<(string Text, object Target)> texts = new List<(string, object)>();
        readonly List<Row> rows = new List<Row>();
        readonly HashSet<object> seen = new HashSet<object>();
        Dictionary<Element, string> names = new Dictionary<Element, string>();
        List<string> lines = new List<string>();

        /// <summary>The lines of the last printed screen.</summary>
        public IReadOnlyList<string> Lines => lines;

        /// <summary>Reads the screen now: the page, then the waiting dialog if any.</summary>
        public string Screen()
        {
            if (loop != null) OnLoop(Render);
            return string.Join("\n", lines);
        }

        void Render()
        {
            lines = new List<string>();
            marks.Clear(); texts.Clear(); rows.Clear(); seen.Clear();
            var page = CurrentPage();
            names = new Dictionary<Element, string>();
            for (var t = page?.GetType(); t != null && t.Assembly != typeof(Page).Assembly; t = t.BaseType)
                foreach (var f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    if (typeof(Element).IsAssignableFrom(f.FieldType) && !f.Name.Contains('<') && f.GetValue(page) is Element e) names.TryAdd(e, f.Name);
            if (page == null) lines.Add("(no screen)");
            else if (page is Shell shell)
            {
                lines.Add("== " + shell.Title + " (menu) ==");
                foreach (var element in ((IShellController)shell).GenerateFlyoutGrouping().SelectMany(g => g))
                {
                    var text = (element as BaseShellItem)?.Title ?? (element as MenuItem)?.Text;
                    Mark(element, "(menu) " + text, 0, text);
                }
            }
            else
            {
                lines.Add("== " + page.Title + " (" + page.GetType().Name + ") ==");
                foreach (var item in page.ToolbarItems) Mark(item, "(toolbar) " + item.Text + Off(item), 0, item.Text);
                Walk(page, 0, null, false);
            }
            lock (dialogs)
                if (dialogs.Count > 0) lines.AddRange(dialogs[0].Lines.Where(l => !string.IsNullOrEmpty(l)).Append(dialogs.Count > 1 ? "   (" + (dialogs.Count - 1) + " more waiting)" : null).Where(l => l != null));
        }

        static string Off(object element) => element is VisualElement { IsEnabled: false } || element is MenuItem { IsEnabled: false } ? " (disabled)" : "";

        string NameOf(Element e) => names.TryGetValue(e, out var name) ? name : null;

        void Mark(object target, string line, int depth, params string[] keys)
        {
            marks.Add(target);
            seen.Add(target);
            lines.Add(new string(' ', depth * 2) + "[" + marks.Count + "] " + line);
            foreach (var key in keys) if (!string.IsNullOrWhiteSpace(key)) texts.Add((key.Trim(), target));
        }

        void Line(string text, int depth, object target, bool quiet)
        {
            seen.Add(target);
            if (!quiet) lines.Add(new string(' ', depth * 2) + "    " + text);
            texts.Add((text.Trim(), target));
        }

        static IEnumerable<TapGestureRecognizer> Taps(View view)
        {
            var taps = view.GestureRecognizers.OfType<TapGestureRecognizer>();
            if (view is Label { FormattedText: not null } label)
                taps = taps.Concat(label.FormattedText.Spans.SelectMany(s => s.GestureRecognizers.OfType<TapGestureRecognizer>()));
            return taps.OrderBy(t => t.NumberOfTapsRequired);
        }

        static string TextOf(Label label) => label.FormattedText != null ? string.Concat(label.FormattedText.Spans.Select(s => s.Text)) : label.Text;

        static string SourceOf(ImageSource source) => (source as FileImageSource)?.File ?? (source as UriImageSource)?.Uri?.ToString() ?? "image";

        /// <summary>Prints an element and what it holds; inside a list row (quiet) only what can be tapped.</summary>
        void Walk(Element element, int depth, object owner, bool quiet)
        {
            if (element is VisualElement { IsVisible: false }) return;
            var name = NameOf(element);
            var off = Off(element);
            var tap = element is View view && Taps(view).Any();
            switch (element)
            {
                case Label label:
                    var text = TextOf(label);
                    if (tap) Mark(label, text + off, depth, text, name);
                    else if (!string.IsNullOrWhiteSpace(text)) Line(text, depth, owner ?? label, quiet);
                    return;
                case Button button: Mark(button, "(button) " + button.Text + off, depth, button.Text, name); return;
                case ImageButton image: Mark(image, "(image button) " + (name ?? SourceOf(image.Source)) + off, depth, name, SourceOf(image.Source)); return;
                case InputView input:
                    var placeholder = (input as Entry)?.Placeholder ?? (input as Editor)?.Placeholder;
                    var shown = input is Entry { IsPassword: true } ? new string('*', input.Text?.Length ?? 0) : input.Text;
                    Mark(input, "(entry) " + name + " \"" + placeholder + "\": " + shown + off, depth, placeholder, name);
                    return;
                case Picker picker:
                    Mark(picker, "(picker) " + (name ?? picker.Title) + ": " + (picker.SelectedIndex >= 0 && picker.SelectedIndex < picker.Items.Count ? picker.Items[picker.SelectedIndex] : "") + off, depth, picker.Title, name);
                    return;
                case DatePicker date: Mark(date, "(date) " + name + ": " + date.Date.ToString(string.IsNullOrEmpty(date.Format) ? "d" : date.Format) + off, depth, name); return;
                case TimePicker time: Mark(time, "(time) " + name + ": " + DateTime.Today.Add(time.Time).ToString(string.IsNullOrEmpty(time.Format) ? "t" : time.Format) + off, depth, name); return;
                case Switch toggle: Mark(toggle, "(switch) " + name + ": " + (toggle.IsToggled ? "on" : "off") + off, depth, name); return;
                case CheckBox check: Mark(check, "(check) " + name + ": " + (check.IsChecked ? "on" : "off") + off, depth, name); return;
                case ListView list: ListRows(list, depth, name); return;
                case ItemsView items: ItemRows(items, depth, name); return;
                case Image image when tap: Mark(image, "(image) " + (name ?? SourceOf(image.Source)) + off, depth, name, SourceOf(image.Source)); return;
                case SwipeView swipe when !quiet:
                    Walk(swipe.Content, depth, owner, quiet);
                    // Swipe items are listed and can be invoked at once, with no swipe to reveal
                    // them first as on the platform.
                    foreach (var item in SwipeItems(swipe)) Mark(item, "(swipe) " + item.Text, depth + 1, item.Text);
                    return;
            }
            if (tap)
            {
                Mark(element, "(tap) " + name + off, depth, name);
                owner = element;
                depth++;
            }
            else seen.Add(element);
            foreach (var child in ((IElementController)element).LogicalChildren.ToList()) Walk(child, depth, owner, quiet);
        }

        static IEnumerable<MenuItem> SwipeItems(SwipeView swipe) =>
            new[] { swipe.LeftItems, swipe.RightItems, swipe.TopItems, swipe.BottomItems }.Where(s => s != null)
                .SelectMany(s => s.OfType<MenuItem>()).Where(i => ((ISwipeItem)i).IsVisible);

        static IEnumerable<Element> Descendants(Element element) =>
            element is VisualElement { IsVisible: false } ? Enumerable.Empty<Element>()
                : new[] { element }.Concat(((IElementController)element).LogicalChildren.SelectMany(Descendants));

        void ListRows(ListView list, int depth, string name)
        {
            Mark(list, "(list) " + name + Off(list), depth, name);
            var items = ((ITemplatedItemsView<Cell>)list).TemplatedItems;
            var groups = list.IsGroupingEnabled ? ((IReadOnlyList<Cell>)items).Count : 1;
            for (int g = 0; g < groups; g++)
            {
                var group = list.IsGroupingEnabled ? items.GetGroup(g) : items;
                if (list.IsGroupingEnabled) Line(CellText(group.HeaderContent) ?? group.Name ?? "", depth + 1, list, false);
                var cells = (IReadOnlyList<Cell>)group;
                for (int i = 0; i < cells.Count; i++) AddRow(list, g, i, cells[i], depth + 1);
            }
        }

        void ItemRows(ItemsView view, int depth, string name)
        {
            Mark(view, "(list) " + name + Off(view), depth, name);
            var grouped = view is GroupableItemsView { IsGrouped: true };
            int g = 0, i = 0;
            foreach (var entry in view.ItemsSource ?? new object[0])
            {
                if (!grouped) { AddRow(view, 0, i++, Realise(view, view.ItemTemplate, entry), depth + 1); continue; }
                var header = ((GroupableItemsView)view).GroupHeaderTemplate;
                Line(header == null ? entry?.ToString() : CellText(Realise(view, header, entry)), depth + 1, view, false);
                i = 0;
                foreach (var item in (IEnumerable)entry) AddRow(view, g, i++, Realise(view, view.ItemTemplate, item), depth + 1);
                g++;
            }
            // Only a string EmptyView is shown; one that is a view or is shown through
            // EmptyViewTemplate prints nothing here, unlike the platform, which displays it.
            if (i == 0 && g == 0 && view.EmptyView is string empty) Line(empty, depth + 1, view, false);
        }

        /// <summary>Builds an item's view from its template (or template selector) as the platform would.</summary>
        static View Realise(ItemsView view, DataTemplate template, object item)
        {
            if (template is DataTemplateSelector selector) template = selector.SelectTemplate(item, view);
            var content = template?.CreateContent() as View ?? new Label { Text = item?.ToString() };
            // A new view is built for each row on every screen reading, so state held only by a
            // row's view, such as typed text or a toggle, is gone after the next Render, unlike
            // the platform, which keeps realised views while they stay on screen.
            content.Parent = view;
            content.BindingContext = item;
            return content;
        }

        string CellText(Element cell)
        {
            if (cell is TextCell text) return string.Join(" | ", new[] { text.Text, text.Detail }.Where(t => !string.IsNullOrWhiteSpace(t)));
            var view = (cell as ViewCell)?.View ?? cell as View;
            return view == null ? null : string.Join(" | ", Descendants(view).OfType<Label>().Select(TextOf).Where(t => !string.IsNullOrWhiteSpace(t)));
        }

        void AddRow(Element list, int group, int inGroup, Element cell, int depth)
        {
            var content = (cell as ViewCell)?.View ?? cell as View;
            var row = new Row
            {
                List = list, Group = group, InGroup = inGroup, View = cell, Index = rows.Count(r => r.List == list) + 1,
                Actions = ((cell as Cell)?.ContextActions ?? new List<MenuItem>())
                    .Concat(content == null ? new MenuItem[0] : Descendants(content).OfType<SwipeView>().SelectMany(SwipeItems)).ToList(),
            };
            rows.Add(row);
            var text = CellText(cell);
            Mark(row, row.Index + ". " + text + (row.Actions.Count > 0 ? "   {" + string.Join(", ", row.Actions.Select(a => a.Text)) + "}" : ""), depth, text);
            if (content != null) Walk(content, depth + 1, row, true);
        }

        /// <summary>What the user means by X: a number of the last screen, else an x:Name or a visible text on the screen now.</summary>
        object Find(string x)
        {
            x = x.Trim();
            if (int.TryParse(x, out var number))
                return number >= 1 && number <= marks.Count ? marks[number - 1] : throw new ArgumentException("No element " + number + " on the screen.");
            Render();
            var named = names.FirstOrDefault(p => string.Equals(p.Value, x, StringComparison.OrdinalIgnoreCase)).Key;
            if (named != null) return seen.Contains(named) ? named : throw new ArgumentException("\"" + x + "\" is not on the screen.");
            var found = texts.FirstOrDefault(t => string.Equals(t.Text, x, StringComparison.OrdinalIgnoreCase));
            if (found.Text == null) found = texts.FirstOrDefault(t => t.Text.IndexOf(x, StringComparison.OrdinalIgnoreCase) >= 0);
            return found.Text != null ? found.Target : throw new ArgumentException("Nothing called \"" + x + "\" on the screen.");
        }

        Row RowOf(string list, int n)
        {
            var target = Find(list);
            var element = (target as Row)?.List ?? target;
            return rows.FirstOrDefault(r => r.List == element && r.Index == n) ?? throw new ArgumentException("That list has no row " + n + ".");
        }

        /// <summary>A finger's tap on the target, as the platform reports it to Xamarin.Forms.</summary>
        void Activate(object target)
        {
            switch (target)
            {
                case Row row: SelectRow(row); break;
                // A tap on a disabled view or menu item throws here, where on the platform it
                // simply does nothing.
                case VisualElement { IsEnabled: false }: throw new InvalidOperationException("It is disabled.");
                case MenuItem { IsEnabled: false }: throw new InvalidOperationException("It is disabled.");
                case Button button: ((IButtonController)button).SendClicked(); break;
                case ImageButton image: ((IButtonController)image).SendClicked(); break;
                case BaseShellItem item: ((IShellController)Shell.Current).OnFlyoutItemSelected(item); break;
                case ISwipeItem swipe: swipe.OnInvoked(); break;
                case MenuItem menu: ((IMenuItemController)menu).Activate(); break;
                case Switch toggle: toggle.IsToggled = !toggle.IsToggled; break;
                case CheckBox check: check.IsChecked = !check.IsChecked; break;
                // Only one recognizer fires, the one needing the fewest taps, even when it needs
                // two or more, and a span's recognizer can fire for a tap anywhere on the label;
                // the platform fires each recognizer whose tap count matches, and a span's only
                // when that span is touched.
                case View view when Taps(view).Any(): Taps(view).First().SendTapped(view); break;
                case View element when element.Parent is View parent && !(element is ListView || element is ItemsView || element is InputView):
                    Activate(parent); break;
                default: throw new InvalidOperationException("Nothing happens when that is tapped.");
            }
        }

        static void SelectRow(Row row)
        {
            switch (row.List)
            {
                case ListView list when list.IsGroupingEnabled: list.NotifyRowTapped(row.Group, row.InGroup, (Cell)row.View); break;
                case ListView list: list.NotifyRowTapped(row.InGroup, (Cell)row.View); break;
                // Each tap adds the item again, where the platform deselects an item that is
                // already selected in multiple mode.
                case SelectableItemsView items when items.SelectionMode == SelectionMode.Multiple: items.SelectedItems.Add(row.View.BindingContext); break;
                case SelectableItemsView items when items.SelectionMode == SelectionMode.Single: items.SelectedItem = row.View.BindingContext; break;
                default: throw new InvalidOperationException("The rows of that list cannot be selected.");
            }
        }
    }
}
