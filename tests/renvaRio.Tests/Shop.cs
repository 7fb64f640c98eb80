/*
 * Starts the app for a test against a database of its own and acts on its pages as a person would.
 * Start sets Database first, since Exec connects through it. It then seeds the user ana and two
 * categories, writes a preferences file for that database, and calls Launch. Launch clears the
 * static state an earlier app left behind, creates a new App and waits for its start. The other
 * helpers find views by name, label or text, raise clicks, typing and taps, and read the labels a
 * list row shows. They poll through Wait, which fails the test when Phone.WaitFor times out.
 */
using DORVOLIO;
using DORVOLIO.Models;
using renvaRio.Host;
using renvaRio.Views;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using Xamarin.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace renvaRio.Tests
{
    /// <summary>
    /// A fresh app on this machine as the phone starts it: its own database on the SQL Server
    /// stand-in (user "ana", password "1"), its own preferences file, and what a new process has
    /// fresh; then what a person does on its pages.
    /// </summary>
    static class Shop
    {
        static string Port => Environment.GetEnvironmentVariable("SQLSERVER_PORT") ?? "14330";
        public static App App;
        public static string Database, Preferences;
        /// <summary>
        /// Tee fills this from whatever thread writes, hence the locks around it.
        /// </summary>
        static readonly StringBuilder log = new StringBuilder();
        static Tee tee;

        /// <summary>What the app wrote to the device's log (the console) since it started.</summary>
        public static string Log { get { lock (log) return log.ToString(); } }

        /// <summary>
        /// Writes go both into log and to the console that was current when the Tee was made.
        /// WriteLine ends lines with \n.
        /// </summary>
        class Tee : StringWriter
        {
            readonly TextWriter console = Console.Out;
            public override void Write(char value) { lock (log) log.Append(value); console.Write(value); }
            public override void Write(string value) { lock (log) log.Append(value); console.Write(value); }
            public override void WriteLine(string value) => Write(value + "\n");
        }

        public static App Start(bool rights = true, bool autologin = true, string port = null, string password = "1")
        {
            Database = "rv_" + Guid.NewGuid().ToString("N");
            Exec("insert into Config (UserID, Password, EmployeeName, Email, Sale_Product_Customer, ReportHide) values ('ana', '1', 'Ana', 'ana@shop.example', @r, @r)", ("@r", rights));
            Exec("insert into Categories (CategoryName) values (N'饮料'); insert into Categories (CategoryName) values (N'食品')");
            Preferences = Path.Combine(Path.GetTempPath(), Database + ".json");
            // port and password let a test give the app values other than those Exec connects
            // with.
            File.WriteAllText(Preferences, $"{{ \"isLocalDB\": true, \"IP\": \"127.0.0.1\", \"PORT\": \"{port ?? Port}\", \"DSID\": \"{Database}\", " +
                $"\"DSUser\": \"ana\", \"DSPassword\": \"{password}\", \"Autologin\": {(autologin ? "true" : "false")}, \"PrinterIP\": \"127.0.0.1\" }}");
            return Launch();
        }

        /// <summary>Starts the app again as a new process does, with the saved settings.</summary>
        public static App Launch()
        {
            // The Tee is made only once. Its field reads Console.Out before SetOut replaces it, so
            // it keeps the real console, and a second Tee would wrap the first.
            if (tee == null) Console.SetOut(tee = new Tee());
            lock (log) log.Clear();
            Phone.Start();
            // Drops the earlier app's message subscriptions through a non-public method, so its
            // pages no longer answer messages meant for the new app.
            typeof(MessagingCenter).GetMethod("ClearSubscribers", BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static)
                .Invoke(MessagingCenter.Instance, null);
            Phone.AnswerDialogs();
            // Answers and dialogs left by the previous test would otherwise answer or satisfy this
            // test's dialogs.
            Phone.Answers.Clear();
            lock (Phone.Dialogs) Phone.Dialogs.Clear();
            // Clears the device inputs a test sets, such as RENVARIO_CAMERA_FILE or
            // RENVARIO_SCAN_CODE, so none carries into the next start.
            foreach (var name in new[] { "CAMERA_FILE", "SCAN_CODE", "LOCATION", "FINGERPRINT", "NFC_TAG", "PERMISSIONS" })
                Environment.SetEnvironmentVariable("RENVARIO_" + name, null);
            Login.IsAuthenticated = false;
            Login.ErrMsg = "";
            Authoritys.EmployeeID = 0;
            Authoritys.EmployeName = "";
            Authoritys.Sale_Product_Customer = Authoritys.ReportHide = false;
            App.cfgs = null;
            // These private static fields of App hold values from the previous database. Nulling
            // them keeps the new app from starting with the old ones.
            foreach (var name in new[] { "类别表", "类别IDlist", "类别list" })
                typeof(App).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
            App.SettingsItems = new Settings();
            Environment.SetEnvironmentVariable("RENVARIO_PREFERENCES", Preferences);

            App = new App();
            Phone.LoadApplication(App);
            // Waits up to 60 s. A start that ends in a dialog instead of configs also ends the
            // wait, so a test can check that dialog.
            Wait(() => App.SettingsItems.UUID != null && (App.cfgs != null || Dialogs.Any()), "the app's start", 60000);
            return App;
        }

        public static MainPage Main => (MainPage)App.MainPage;
        public static NavigationPage Detail => (NavigationPage)Main.Detail;
        public static ListView MenuList => Main.Master.FindByName<ListView>("ListViewMenu");
        public static IEnumerable<string> MenuTitles => ((List<HomeMenuItem>)MenuList.ItemsSource).Select(i => i.Title);
        /// <summary>The page on top: the last modal, else the current page of the menu's section.</summary>
        public static Page Top => Main.Navigation.ModalStack.LastOrDefault() ?? Detail.CurrentPage;

        /// <summary>Chooses the menu entry and waits for its page to be shown.</summary>
        public static Page Menu(string title)
        {
            // Opens the master first. Selecting the entry closes it again once the page is set,
            // which is what the wait detects.
            Main.IsPresented = true;
            MenuList.SelectedItem = ((List<HomeMenuItem>)MenuList.ItemsSource).Single(i => i.Title == title);
            Wait(() => !Main.IsPresented, "the menu to close");
            Thread.Sleep(100); // its Appearing
            return Top;
        }

        public static T Menu<T>(string title) where T : Page => Assert.IsType<T>(Menu(title));

        /// <summary>The view after the label with that text (a form's field).</summary>
        public static T Field<T>(this Element page, string label) where T : View
        {
            var all = All(page).ToList();
            // If no label has that text, FindIndex gives -1 and Skip(0) searches the whole page.
            // First throws when no view of that type follows.
            return all.Skip(all.FindIndex(v => v is Label l && l.Text == label) + 1).OfType<T>().First();
        }

        /// <summary>
        /// Walks depth first, each element before its children, following logical children so views
        /// inside layouts and non-view elements are both reached.
        /// </summary>
        public static IEnumerable<View> All(Element element) =>
            element.LogicalChildren.OfType<Element>().SelectMany(e => (e is View v ? new[] { v } : new View[0]).Concat(All(e)));

        public static T Shown<T>() where T : Page
        {
            // Page keeps whether it has appeared in this non-public field. Waiting on it as well
            // means the page has been through its appearing, not only pushed.
            var appeared = typeof(Page).GetField("_hasAppeared", BindingFlags.NonPublic | BindingFlags.Instance);
            Wait(() => Top is T page && (bool)appeared.GetValue(page), typeof(T).Name + " shown");
            Thread.Sleep(100); // what it does on appearing
            return (T)Top;
        }

        /// <summary>The button with that text.</summary>
        public static Button Key(Element page, string text) => All(page).OfType<Button>().First(b => b.Text == text);

        public static T Find<T>(this Element page, string name) where T : Element => ((Element)page).FindByName<T>(name)
            ?? throw new InvalidOperationException(name + " not found");

        /// <summary>
        /// SendClicked raises Clicked and runs the button's command as a real press does.
        /// </summary>
        public static void Click(this Button button) => ((IButtonController)button).SendClicked();

        /// <summary>
        /// Toolbar texts are trimmed, so a padded title still matches. Single throws on none or
        /// more than one.
        /// </summary>
        public static void Click(this Page page, string toolbarText) =>
            ((IMenuItemController)page.ToolbarItems.Single(t => t.Text.Trim() == toolbarText)).Activate();

        /// <summary>Types into the entry, editor or search bar and leaves it.</summary>
        public static void Type(this InputView view, string text)
        {
            ((IVisualElementController)view).SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, true);
            // Focus is set first and cleared after, so handlers for focus and unfocus run around
            // the text change as on a phone.
            view.Text = text;
            ((IVisualElementController)view).SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, false);
        }

        /// <summary>Taps the list's row of that item (ItemTapped, then the selection).</summary>
        public static void Tap(this ListView list, object item) =>
            list.NotifyRowTapped(((IEnumerable)list.ItemsSource).Cast<object>().ToList().IndexOf(item), null);

        /// <summary>The row's cell as the list makes it for that item.</summary>
        public static View Cell(this ListView list, object item) =>
            ((ViewCell)((ITemplatedItemsView<Cell>)list).TemplatedItems[((IEnumerable)list.ItemsSource).Cast<object>().ToList().IndexOf(item)]).View;

        /// <summary>The items the list shows once they are there.</summary>
        public static List<T> Rows<T>(this ListView list, Func<List<T>, bool> ready)
        {
            // ItemsSource is read again after the wait, since the page may replace it. ready only
            // sees a copy of the rows.
            Wait(() => list.ItemsSource is IEnumerable rows && ready(rows.Cast<T>().ToList()), "the list's rows");
            return ((IEnumerable)list.ItemsSource).Cast<T>().ToList();
        }

        /// <summary>The labels' texts the list's row shows (its template applied to the item).</summary>
        public static List<string> Texts(this ListView list, object item)
        {
            // A new cell is made from the template and bound to the item, so the texts come from
            // the item alone, not from a live row.
            var content = (View)((ViewCell)list.ItemTemplate.CreateContent()).View;
            content.BindingContext = item;
            return Labels(content).ToList();
        }

        public static IEnumerable<string> Labels(Element element) =>
            element.LogicalChildren.OfType<Element>().SelectMany(e => (e is Label l ? new[] { l.Text } : new string[0]).Concat(Labels(e)));

        public static IEnumerable<string> Dialogs { get { lock (Phone.Dialogs) return Phone.Dialogs.ToList(); } }

        public static string Dialog(string start)
        {
            Wait(() => Dialogs.Any(d => d.StartsWith(start)), "the dialog " + start);
            return Dialogs.Last(d => d.StartsWith(start));
        }

        public static void Wait(Func<bool> condition, string what, int timeoutMs = 10000) =>
            Assert.True(Phone.WaitFor(condition, timeoutMs), "waited in vain for " + what);

        public static string Connection =>
            $@"Server=127.0.0.1\SQLEXPRESS,{Port};Database={Database};user id=sa;pwd=YOUR_DB_PASSWORD";

        public static object Exec(string sql, params (string, object)[] values)
        {
            using (var con = new SqlConnection(Connection))
            using (var cmd = new SqlCommand(sql, con))
            {
                foreach (var (name, value) in values) cmd.Parameters.AddWithValue(name, value);
                con.Open();
                var value1 = cmd.ExecuteScalar();
                // SQL NULL comes back as null, so tests can use Assert.Null and type patterns such
                // as is int.
                return value1 == DBNull.Value ? null : value1;
            }
        }

        /// <summary>
        /// UnitPrice2 is twice the price, so 3.5 gives 7 and the order page offers a second price.
        /// </summary>
        public static int Product(string barcode, string name, double price, int perUnit = 1) =>
            Convert.ToInt32(Exec("insert into Products (BarCode, UserCode, ProductName, UnitPrice, UnitPrice2, QuantityPerUnit, Discount) values (@b, @b, @n, @p, @p2, @q, 0) select scope_identity()",
                ("@b", barcode), ("@n", name), ("@p", price), ("@p2", price * 2), ("@q", perUnit)));

        public static int Client(string name, string phone) =>
            Convert.ToInt32(Exec("insert into Customers (CompanyName, Phone) values (@n, @p) select scope_identity()", ("@n", name), ("@p", phone)));

        /// <summary>The text of the receipt printer's job (since that time) that holds the marker, or "".</summary>
        public static string Printed(string marker, DateTime since = default)
        {
            string folder = Environment.GetEnvironmentVariable("PRINTER_OUT") ?? "/tmp/printer-out";
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            string found = "";
            // Jobs written before since are skipped; the default takes them all. The assignment
            // inside the condition keeps the first matching text, and found stays empty if
            // Phone.WaitFor gives up.
            Phone.WaitFor(() => (found = Directory.GetFiles(folder, "job-*").Where(f => File.GetLastWriteTime(f) >= since)
                .Select(f => Encoding.GetEncoding("GB18030").GetString(File.ReadAllBytes(f))).FirstOrDefault(t => t.Contains(marker)) ?? "") != "");
            return found;
        }
    }
}
