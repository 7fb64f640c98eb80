/*
 * Exercises the tools page and the pages it leads to. Device input is faked through environment
 * variables and a queue of prompt answers, and results are checked in labels, the log and the
 * printed output. Row taps a table cell by its text through the table's controller. Back pops the
 * top page and expects the tools page underneath. Open pushes a page by type the same way the
 * tools page does. Gesture checks send pinch, pan and swipe events straight to the recognizers and
 * compare the resulting scale, anchor and translation.
 */
using renvaRio.Container;
using renvaRio.ViewModels;
using renvaRio.Views;
using renvaRio.Views.Functions;
using System;
using System.IO;
using System.Linq;
using Xamarin.Forms;
using Xunit;
using static renvaRio.Tests.Shop;

namespace renvaRio.Tests
{
    public class ToolsTests
    {
        /// <summary>Taps the table's row with that text.</summary>
        static void Row(Page page, string text)
        {
            // Only the first TableView on the page is searched, and First throws if no TextCell
            // carries the text.
            var table = All(page).OfType<TableView>().First();
            // RowSelected takes the section index and the cell's index inside that section. Both
            // indexes count every cell, so other cell types in the section still give the right
            // row.
            var section = table.Root.First(s => s.OfType<TextCell>().Any(c => c.Text == text));
            ((ITableViewController)table).Model.RowSelected(table.Root.IndexOf(section), section.IndexOf(section.OfType<TextCell>().First(c => c.Text == text)));
        }

        static Page2 Back()
        {
            // The pop is not awaited. Shown is relied on to find the tools page once it is on top
            // again.
            Top.Navigation.PopAsync();
            return Shown<Page2>();
        }

        [Fact]
        public void A13_tools_locate_calculate_type_scan_print_a_test_and_test_the_connection()
        {
            Start();
            var tools = Menu<Page2>("工具");
            // The variable gives latitude, longitude and altitude separated by commas, which the
            // dialog shows as 41.39, 2.17 and 12.
            Environment.SetEnvironmentVariable("RENVARIO_LOCATION", "41.39,2.17,12");
            tools.Click("GPS");
            Assert.Equal("LastKnownLocation GPS: Latitude: 41.39, Longitude: 2.17, Altitude: 12 [|OK]", Dialog("LastKnownLocation"));
            // The start time is taken one second early so that output written within the same
            // second still counts for Printed.
            var since = DateTime.Now.AddSeconds(-1);
            tools.Click("打印");
            Assert.Contains("打印机连接成功", Log);
            // The test print must begin with ESC @, the ESC/POS printer reset, followed by its
            // title and today's date.
            Assert.StartsWith("\u001b@测试打印\n" + DateTime.Now.ToString("yyyy-MM-dd"), Printed("测试打印", since));

            tools.Click("计算器");
            Assert.Contains("数据连接成功", Log);
            var calc = Shown<CalculatorGridXAML>();
            // The keys are worked left to right: 12+3 gives 15, and ×2 then gives 30, not the 18
            // that operator precedence would produce.
            foreach (char key in "12+3×2=") Key(calc, key.ToString()).Click();
            Assert.Equal("30", calc.Find<Label>("resultText").Text);

            Back();
            Row(tools, "键盘");
            var keypad = Shown<KeypadPage>();
            // The left arrow deletes the last digit, so 1, 2, arrow and # leave 1#.
            foreach (string key in new[] { "1", "2", "\u21E6", "#" }) Key(keypad, key).Click();
            Assert.Equal("1#", keypad.Find<Label>("displayLabel").Text);

            Back();
            // Tools buttons carry their target page type as CommandParameter, and exactly one of
            // them leads to Page1.
            All(tools).OfType<Button>().Single(b => b.CommandParameter as Type == typeof(Page1)).Click();
            Shown<Page1>();

            Back();
            Row(tools, "扫码");
            var photo = Shown<TakePhotoPage>();
            Environment.SetEnvironmentVariable("RENVARIO_SCAN_CODE", "ab12 ");
            photo.Click("条码");
            // The scanned text "ab12 " must appear trimmed and upper-cased, and the page title
            // takes the barcode format.
            Wait(() => photo.Find<SearchBar>("searchBarA").Text == "AB12" && photo.Title == "CODE_128", "the scanned code");
            // Any existing file can serve as the photo, so the test assembly itself is used. The
            // queued answer picks Take Photo when the page asks.
            Environment.SetEnvironmentVariable("RENVARIO_CAMERA_FILE", typeof(ToolsTests).Assembly.Location);
            renvaRio.Host.Phone.Answers.Enqueue("Take Photo");
            photo.Find<Button>("CameraButton").Click();
            Wait(() => photo.Find<Image>("PhotoImage").IsVisible, "the photo shown");
        }

        /// <summary>Opens the page as a "Hi" message with its type does (the tools page pushes it).</summary>
        static T Open<T>() where T : Page
        {
            // testViewModel stands in for the tools page's view model, and its NavigateCommand
            // takes the page type to push.
            new testViewModel().NavigateCommand.Execute(typeof(T));
            return Shown<T>();
        }

        [Fact]
        public void A14_animation_page_animates_and_its_containers_follow_pinch_pan_and_swipe()
        {
            Start();
            Menu<Page2>("工具");
            var page = Open<AnimationPage>();
            var pic = page.Find<Image>("pic0");
            Key(page, "ScaleTo").Click();
            Key(page, "TranslateTo").Click();
            // ScaleTo and TranslateTo run as animations, so the test waits up to 4000 for the
            // scale of 2 and the offset of -100 on both axes.
            Wait(() => pic.Scale == 2 && pic.TranslationX == -100 && pic.TranslationY == -100, "the image scaled and moved", 4000);
            Key(page, "同时运行多个异步方法").Click();
            Wait(() => pic.Rotation > 0, "the image turning");
            Key(page, "取消动画").Click();
            // After cancelling, the rotation must stay unchanged for 100 ms.
            double turned = pic.Rotation;
            System.Threading.Thread.Sleep(100);
            Assert.Equal(turned, pic.Rotation);

            var zoom = All(page).OfType<PinchToZoomContainer>().Single();
            var pinch = (IPinchGestureController)zoom.GestureRecognizers.Single();
            pinch.SendPinchStarted(zoom, new Point(0.2, 0.3));
            pinch.SendPinch(zoom, 1.5, new Point(0.2, 0.3));
            pinch.SendPinchEnded(zoom);
            // A pinch of 1.5 around the origin (0.2, 0.3) scales the content by 1.5 and sets its
            // anchor to that origin.
            Assert.Equal((1.5, 0.2, 0.3), (zoom.Content.Scale, zoom.Content.AnchorX, zoom.Content.AnchorY));
            var root = (StackLayout)page.Content;
            var rootPinch = (IPinchGestureController)root.GestureRecognizers.Single();
            rootPinch.SendPinchStarted(root, Point.Zero);
            rootPinch.SendPinch(root, 1.2, Point.Zero);
            // On the page's root layout a pinch of 1.2 yields a scale of 1.1, checked to three
            // decimals.
            Assert.Equal(1.1, root.Scale, 3);

            var pan = All(page).OfType<PanContainer>().Single();
            var panner = (IPanGestureController)pan.GestureRecognizers.Single();
            // Each completed pan adds to the existing translation, so (30, 40) followed by (10, 0)
            // gives (40, 40).
            foreach (var (x, y) in new[] { (30.0, 40.0), (10.0, 0.0) })
            {
                panner.SendPanStarted(pan, 1);
                panner.SendPan(pan, x, y, 1);
                panner.SendPanCompleted(pan, 1);
            }
            Assert.Equal((40.0, 40.0), (pan.Content.TranslationX, pan.Content.TranslationY));

            var swipe = All(page).OfType<SwipeContainer>().Single();
            foreach (var d in new[] { SwipeDirection.Right, SwipeDirection.Up })
                swipe.GestureRecognizers.OfType<SwipeGestureRecognizer>().Single(r => r.Direction == d).SendSwiped(swipe, d);
            // Each swipe moves the content 100 in its direction, so right then up gives X 100 and
            // Y -100.
            Assert.Equal((100.0, -100.0), (swipe.Content.TranslationX, swipe.Content.TranslationY));
        }

        [Fact]
        public void A14_device_pages_answer_from_the_fingerprint_nfc_signature_chart_and_dialogs()
        {
            Start();
            Menu<Page2>("工具");
            Environment.SetEnvironmentVariable("RENVARIO_FINGERPRINT", "yes");
            // Each poll opens a new fingerprint page until one shows the result from the variable.
            Wait(() => Open<FingerprintPage>().Find<Label>("LabelResult").Text == "验证成功", "the fingerprint");
            Environment.SetEnvironmentVariable("RENVARIO_FINGERPRINT", "no");
            Wait(() => Open<FingerprintPage>().Find<Label>("LabelResult").Text == "验证结果 Failed", "the refused fingerprint");

            Environment.SetEnvironmentVariable("RENVARIO_NFC_TAG", "hola");
            var nfc = Open<NfcPage>();
            Assert.Equal("Contact a NFC tag to read it.", nfc.Find<Label>("lblStatus").Text);
            Key(nfc, "Start Scan").Click();
            Assert.Equal("OnMessageReceived.hola", nfc.Find<Label>("lblStatus2").Text);

            var pad = Open<SignaturePadPage>();
            var signature = pad.Find<SignaturePad.Forms.SignaturePadView>("signatureView");
            // Renders the current strokes as PNG bytes so that drawings can be compared byte for
            // byte.
            byte[] Image() { var png = new MemoryStream(); signature.GetImageStreamAsync(SignaturePad.Forms.SignatureImageFormat.Png, true, true).Result.CopyTo(png); return png.ToArray(); }
            signature.Strokes = new[] { new[] { new Point(10, 10), new Point(60, 30) }, new[] { new Point(20, 40), new Point(70, 45) } };
            var drawn = Image();
            Key(pad, "获取").Click();
            // The get button logs the signature's length, and the wait rejects a logged length of
            // 0.
            Wait(() => Log.Contains("签名长度") && !Log.Contains("签名长度0"), "the signature's image");
            signature.Strokes = new[] { new[] { new Point(5, 80), new Point(90, 5) } };
            Assert.NotEqual(drawn, Image());
            Key(pad, "恢复").Click();
            // The restore button must bring back the earlier strokes exactly, giving the same PNG
            // bytes as the first drawing.
            Assert.Equal(drawn, Image());

            var charts = Open<MicrochartsPage>();
            var chart = charts.Find<Microcharts.Forms.ChartView>("chartView");
            Assert.IsType<Microcharts.LineChart>(chart.Chart);
            // Setting the only stepper to 3 switches the chart from a line chart to a donut chart.
            All(charts).OfType<Stepper>().Single().Value = 3;
            Assert.IsType<Microcharts.DonutChart>(chart.Chart);

            Assert.Contains("Welcome to Xamarin.Forms!", Labels(Open<bluetoothPage>()));
            Assert.Equal("Assets\\666397.jpg", ((FileImageSource)Open<AboutGraphicPage>().Find<Image>("pic0").Source).File);

            Key(Open<AsyncBatchImagesPage>(), "Test").Click();
            // The batch of dialogs can take up to 30000, and the date prompt is the last one
            // logged.
            Wait(() => Log.Contains("[DatePrompt]"), "the dialogs", 30000);
            var shown = new[] { "[Progress] Progress closed at 99%", "[Loading] Loading closed", "[Alert] ShowError (Obselete)", "[Toast] Toast (3000 ms, background DimGray)", "[DatePrompt] DatePrompt" }
                .Select(d => Log.IndexOf(d)).ToList();
            // Every expected entry must be in the log and appear in the listed order. The log
            // itself is the failure message.
            Assert.True(shown.All(i => i >= 0) && shown.SequenceEqual(shown.OrderBy(i => i)), Log);
        }

        [Fact]
        public void A14_search_about_main_functions_and_prototype_pages_do_their_part()
        {
            Start();
            // The search page is reached through the main page's menu navigation, not through the
            // side menu titles.
            Main.NavigateFromMenu((int)DORVOLIO.Models.MenuItemType.Search).Wait();
            var search = Shown<SearchPage>();
            Key(search, "Say Hi").Click();
            search.Find<Entry>("name").Type("Ana");
            Key(search, "Say Hi to name").Click();
            // The first greeting has no name, and the second one uses the typed name.
            Assert.Equal(new[] { "Hi", "Hi Ana" }, ((renvaRio.MsgCenter.MainPageViewModel)search.BindingContext).Greetings);

            var about = Menu<AboutPage>("关于");
            Key(about, "网站").Click();
            Key(about, "应用设置").Click();
            // Launcher and AppInfo calls only log what they would open.
            Assert.Contains("[Launcher] would open https://author-site.example/", Log);
            Assert.Contains("[AppInfo] would open", Log);

            Menu<Page2>("工具");
            Assert.Contains("客户 Some company S.L.", Labels(Open<renvaRio.Views.原型.OrgOrder>()));
            Assert.Equal("备注 全部打包邮寄", Open<renvaRio.Views.原型.OrgOrderFin>().Find<Entry>("Remark").Text);
            Assert.Contains("用户名", Labels(Open<renvaRio.Views.原型.OrgLogin>()));
            Assert.Contains("客户", All(Open<renvaRio.Views.原型.OrgOrderList>()).OfType<Button>().Select(b => b.Text));

            var main = Open<MainFunctions>();
            var scroll = main.Find<ScrollView>("scrollView");
            ((IScrollViewController)scroll).SetScrolledPosition(0, 120);
            // The button text reports the scrolled position, here (0,120).
            Assert.Equal("回到顶部(0,120)", main.Find<Button>("button").Text);
            ScrollToRequestedEventArgs asked = null;
            ((IScrollViewController)scroll).ScrollToRequested += (s, e) => asked = e;
            main.Find<Button>("button").Click();
            // Clicking the button asks the scroll view to go back to (0, 0), which the
            // ScrollToRequested handler captures.
            Assert.Equal((0.0, 0.0), (asked.ScrollX, asked.ScrollY));
            var minus = Key(main, "-");
            ((IButtonController)minus).SendPressed();
            // Pressing the minus button sets its text to "pressed!", and a full click then turns
            // it into "+".
            Assert.Equal("pressed!", minus.Text);
            minus.Click();
            Assert.Equal("+", minus.Text);
        }
    }
}
