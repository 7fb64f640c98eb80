/*
 * Reports NFC state and events on two labels. lblStatus tells, each time the page appears, whether
 * reading is possible, and lblStatus2 shows the latest tag or message event. The event handlers
 * are attached to the shared CrossNFC.Current once, in the constructor. Listening starts only when
 * the button is clicked and stops when the page disappears, so the user must press the button
 * again after coming back to the page.
 */
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using Plugin.NFC;

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class NfcPage : ContentPage
    {
        public NfcPage()
        {
            InitializeComponent();

            // Every handler overwrites lblStatus2, so only the most recent event stays visible.
            CrossNFC.Current.OnTagConnected += (sender, e) =>
            {//连接发生变化
                lblStatus2.Text = "OnTagConnected." + e.ToString();
            };
            CrossNFC.Current.OnTagDisconnected += (sender, e) =>
            {//断开发生变化
                lblStatus2.Text = "OnTagDisconnected." + e.ToString();
            };
            CrossNFC.Current.OnMessageReceived += (e) =>
            {//收到消息
                // A blank tag, with no records, gives an empty message.
                string message = e.Records?.Length > 0 ? e.Records[0].Message : "";

                lblStatus2.Text = "OnMessageReceived." + message;
            };
            CrossNFC.Current.OnTagDiscovered += (sender, e) =>
            {//在范围内探测到NFC标签时触发
                lblStatus2.Text = "OnTagDiscovered." + e.ToString();
            };

            CrossNFC.Current.OnMessagePublished += (e) =>
            {//当发布没有NDEF负载的NFC标签时触发消息
                // The tag's serial number is shown rather than any record content.
                string message = e.SerialNumber;
                lblStatus2.Text = "OnMessagePublished." + message;
            };

            CrossNFC.Current.OniOSReadingSessionCancelled += (sender, e) =>
            {//读取会话被取消触发
                lblStatus2.Text = "OniOSReadingSessionCancelled." + e.ToString();
            };
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Availability is checked before enabled, so a device without NFC support always gets
            // the not-supported text.
            if (!CrossNFC.Current.IsAvailable)
            {//获取一个布尔值，该值指示是否支持NFC读取。
                lblStatus.Text = "NFC Reading not supported";
            }
            else if (!CrossNFC.Current.IsEnabled)
            {//获取一个布尔值，该值指示NFC阅读器是否启用。true 如果受支持且已启用
                lblStatus.Text = "NFC Reader not enabled. Please turn it on in the settings.";
            }
            else
            {
                lblStatus.Text = "Contact a NFC tag to read it.";
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            CrossNFC.Current.StopListening();//停止侦听NFC标签。完成扫描时应始终调用此方法以重置资源。
        }

        /// <summary>
        /// Handles the Button OnClicked event.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">Event Args.</param>
        private void Button_OnClicked(object sender, EventArgs e)
        {
            CrossNFC.Current.StartListening();//开始监听NFC标签
        }
    }
}
